Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Two extensions that some stations put into the comment of a position report: the DAO marker,
''' which adds precision to the position, and a compressed telemetry block at the end of the comment.
''' </summary>
''' <remarks>
''' The DAO marker appears in the comment as "!wab!" (one Base91 character each for latitude and
''' longitude) or as "!Wab!" (one readable digit each, in thousandths of a minute).
'''
''' The compressed telemetry block appears at the end of the comment as "|ss1122334455bb|": Base91
''' pairs, where the first pair is the sequence number, the next up to five are the analog channel
''' values, and an optional seventh pair holds the bits. It is shown as
''' "#sequence: 122, 80, 53, 90, 0, bits 11100000".
''' </remarks>
Friend NotInheritable Class AprsCommentExtensions

    ''' <summary>
    ''' The 91 characters from '!' (33) to '{' (123) are the digits. A digit's value is its code
    ''' minus 33, so it lies between 0 and 90.
    ''' </summary>
    Private Const Base91FirstCharacter As Integer = 33I ' '!'
    Private Const Base91LastCharacter As Integer = 123I ' '{'
    Private Const Base91Radix As Integer = 91I
    Private Const MaximumAnalogChannels As Integer = 5I

    ''' <summary>
    ''' Only the first match in the comment is used, and the two middle characters may be anything.
    ''' ApplyDao checks them against the Base91 or digit rules afterwards, depending on the case of
    ''' the letter.
    ''' </summary>
    Private Shared ReadOnly DaoPattern As New Regex("!([wW])(.)(.)!", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' The block must end the comment, apart from trailing whitespace, and hold 1 to 7 pairs of
    ''' characters from the '!'..'{' range. This means it has an even length from 2 to 14
    ''' characters.
    ''' </summary>
    Private Shared ReadOnly TelemetryPattern As New Regex("\|((?:[!-{]{2}){1,7})\|\s*$", RegexOptions.CultureInvariant)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Applies the DAO marker in the comment to the position, for greater precision, and removes
    '''  the marker from the comment.
    ''' </summary>
    ''' <param name="comment">The APRS comment. If a valid marker is found, it comes out without it.</param>
    ''' <param name="latitude">The latitude to be refined, in decimal degrees.</param>
    ''' <param name="longitude">The longitude to be refined, in decimal degrees.</param>
    ''' <returns><c>True</c> if a DAO marker was found and latitude and longitude were adjusted.</returns>
    Friend Shared Function ApplyDao(ByRef comment As String, ByRef latitude As Double, ByRef longitude As Double) As Boolean
        If String.IsNullOrEmpty(comment) Then Return False
        Dim match As Match = DaoPattern.Match(comment)
        ' When there is no match, or (below) an invalid character, the function returns before
        ' changing anything. The comment and the coordinates are left as they were, and a later
        ' marker is not tried.
        If Not match.Success Then Return False
        Dim latitudeEncoded As Char = match.Groups(2).Value(0)
        Dim longitudeEncoded As Char = match.Groups(3).Value(0)
        Dim latitudeOffset, longitudeOffset As Double
        If match.Groups(1).Value(0) = "w"c Then
            ' Base91 DAO: each character stands for a value from 0 to 90, a fraction of one
            '	hundredth of a minute.
            If Not IsBase91(latitudeEncoded) OrElse Not IsBase91(longitudeEncoded) Then Return False
            ' Example: 'S' is code 83, so 83 - 33 = 50, and 50 / 91 * 0.01 is about 0.0055 minute.
            latitudeOffset = (AscW(latitudeEncoded) - Base91FirstCharacter) / CDbl(Base91Radix) * 0.01
            longitudeOffset = (AscW(longitudeEncoded) - Base91FirstCharacter) / CDbl(Base91Radix) * 0.01
        Else
            ' Readable DAO: each character is a digit, in thousandths of a minute.
            If latitudeEncoded < "0"c OrElse latitudeEncoded > "9"c OrElse longitudeEncoded < "0"c OrElse longitudeEncoded > "9"c Then Return False
            ' Example: '7' gives 7 * 0.001 = 0.007 minute.
            latitudeOffset = (AscW(latitudeEncoded) - AscW("0"c)) * 0.001
            longitudeOffset = (AscW(longitudeEncoded) - AscW("0"c)) * 0.001
        End If
        ' Convert the offset from minutes to degrees and apply it away from zero, in the hemisphere
        '	of the original value.
        latitude += If(latitude < 0.0R, -latitudeOffset, latitudeOffset) / 60.0R
        longitude += If(longitude < 0.0R, -longitudeOffset, longitudeOffset) / 60.0R
        ' The marker has been used, so it is removed from the comment.
        comment = comment.Remove(match.Index, match.Length)
        Return True
    End Function

    ''' <summary>
    ''' Reads the compressed telemetry block at the end of a comment and removes it from the comment.
    ''' </summary>
    ''' <returns>The telemetry as "#sequence: values, bits ...", or an empty string if there is none.</returns>
    Friend Shared Function ExtractTelemetry(ByRef comment As String) As String
        If String.IsNullOrEmpty(comment) Then Return String.Empty
        Dim result As Match = TelemetryPattern.Match(comment)
        If Not result.Success Then Return String.Empty
        Dim block As String = result.Groups(1).Value
        ' The regex guarantees an even length, so pairsCount is between 1 and 7.
        Dim pairsCount As Integer = block.Length \ 2
        Dim telemetry As New StringBuilder()
        ' The telemetry sequence number.
        telemetry.Append("#"c).Append(DecodeBase91Pair(block, 0).ToString(CultureInfo.InvariantCulture))
        ' Each pair after the first is an analog channel value, in channel order.
        For index As Integer = 1 To If(pairsCount > 6, MaximumAnalogChannels, pairsCount - 1)
            telemetry.Append(If(index = 1, ": ", ", ")).Append(DecodeBase91Pair(block, index).ToString(CultureInfo.InvariantCulture))
        Next
        ' A seventh pair, if present, holds the bits.
        If pairsCount > MaximumAnalogChannels + 1 Then
            Dim bits As Integer = DecodeBase91Pair(block, MaximumAnalogChannels + 1)
            telemetry.Append(", bits ")
            For bit As Integer = 0 To 7
                ' Bits are written from the least significant up. A value of 7 gives "11100000".
                ' Only the low 8 bits are shown, even though a pair can hold up to 8280.
                telemetry.Append(If(((bits >> bit) And 1) = 1, "1"c, "0"c))
            Next
        End If
        ' The telemetry is removed from the comment text.
        comment = comment.Remove(result.Index, result.Length)
        Return telemetry.ToString()
    End Function

    ''' <summary>
    ''' Tests whether a character is a Base91 digit, from '!' to '{' inclusive.
    ''' </summary>
    ''' <param name="character">The character to check.</param>
    ''' <returns><c>true</c> if the character is a valid Base91 digit, otherwise <c>false</c>.</returns>
    Private Shared Function IsBase91(character As Char) As Boolean
        Dim value As Integer = AscW(character)
        Return value >= Base91FirstCharacter AndAlso value <= Base91LastCharacter
    End Function

    Private Shared Function DecodeBase91Pair(block As String, pairIndex As Integer) As Integer
        Dim high = AscW(block(pairIndex * 2)) - Base91FirstCharacter
        Dim low = AscW(block(pairIndex * 2 + 1)) - Base91FirstCharacter
        ' Example: '"' and '#' give 1 and 2, so the pair is worth 1 * 91 + 2 = 93. The range runs
        ' from 0 ("!!") to 90 * 91 + 90 = 8280.
        Return high * Base91Radix + low
    End Function

End Class
