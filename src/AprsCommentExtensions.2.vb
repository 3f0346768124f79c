Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Helpers for APRS comment text: applies DAO datum extensions to a position
''' and pulls Base91 compressed telemetry off the end of the comment.
''' </summary>
Friend NotInheritable Class AprsCommentExtensions

    ''' <summary>
    ''' Base91 digit range: character code 33 through 123. It must match the [!-{] class in
    ''' TelemetryPattern, so keep the two in step.
    ''' </summary>
    Private Const Base91FirstCharacter As Integer = 33
    Private Const Base91LastCharacter As Integer = 123
    Private Const Base91Radix As Integer = 91
    ' The telemetry block holds a sequence number, up to five analog
    ' channels and, in the seventh slot, one digital byte.
    Private Const MaximumAnalogChannels As Integer = 5

    Private Shared ReadOnly DaoPattern As New Regex("!([wW])(.)(.)!", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Anchored at the end, allowing trailing whitespace. Characters come in pairs, one to seven of
    ''' them, so the captured block always has an even length of 2 to 14.
    ''' </summary>
    Private Shared ReadOnly TelemetryPattern As New Regex("\|((?:[!-{]{2}){1,7})\|\s*$", RegexOptions.CultureInvariant)

    Private Sub New()
        ' Static helper; no instances.
    End Sub

    ''' <summary>
    ''' Scans <paramref name="comment"/> for a DAO extension (<c>!wXY!</c>
    ''' with Base91 characters or <c>!WXY!</c> with digits) and, when present,
    ''' applies the decoded minute offsets to the numeric
    ''' <paramref name="latitude"/> / <paramref name="longitude"/> values
    ''' and removes the extension from the comment. Offsets are applied in
    ''' the direction the underlying lat/long track, so a south-going
    ''' latitude is pushed further south while a negative longitude is
    ''' pushed further west.
    ''' </summary>
    ''' <returns>
    ''' True when the extension was recognised and applied; False when no
    ''' DAO extension was present or one of the characters was outside the
    ''' allowed range.
    ''' </returns>
    Friend Shared Function ApplyDao(ByRef comment As String,
                                    ByRef latitude As Double,
                                    ByRef longitude As Double) As Boolean
        If String.IsNullOrEmpty(comment) Then Return False
        Dim daoMatch As Match = DaoPattern.Match(comment)
        If Not daoMatch.Success Then Return False

        ' Each group matches exactly one character, so Value(0) always exists.
        Dim daoChar1 As Char = daoMatch.Groups(2).Value(0)
        Dim daoChar2 As Char = daoMatch.Groups(3).Value(0)
        Dim datumLatOffset As Double
        Dim datumLonOffset As Double
        ' The pattern admits only w or W, so the Else branch is the digit form.
        If daoMatch.Groups(1).Value(0) = "w"c Then
            If Not IsBase91(daoChar1) OrElse Not IsBase91(daoChar2) Then Return False
            ' Each character gives a fraction of 0.01 minute. For example, 'S' (83) gives
            ' (83-33)/91*0.01 ≈ 0.0055 minutes; '{' gives the largest value, ≈ 0.0099.
            datumLatOffset = (AscW(daoChar1) - Base91FirstCharacter) / CDbl(Base91Radix) * 0.01
            datumLonOffset = (AscW(daoChar2) - Base91FirstCharacter) / CDbl(Base91Radix) * 0.01
        Else
            If daoChar1 < "0"c OrElse daoChar1 > "9"c OrElse daoChar2 < "0"c OrElse daoChar2 > "9"c Then Return False
            ' One thousandth of a minute per digit, so '5' gives 0.005 minutes.
            datumLatOffset = (AscW(daoChar1) - AscW("0"c)) * 0.001
            datumLonOffset = (AscW(daoChar2) - AscW("0"c)) * 0.001
        End If
        ' Dividing by 60 turns minutes into degrees: 0.005 minutes is about 0.0000833 degrees. A
        ' value of exactly zero counts as positive and is moved north or east.
        latitude += If(latitude < 0, -datumLatOffset, datumLatOffset) / 60.0
        longitude += If(longitude < 0, -datumLonOffset, datumLonOffset) / 60.0
        ' This runs only after validation. On a False return, the comment and coordinates are left
        ' unchanged.
        comment = comment.Remove(daoMatch.Index, daoMatch.Length)
        Return True
    End Function

    ''' <summary>
    ''' Scans the end of <paramref name="comment"/> for a trailing
    ''' <c>|XXXXXXXXXXXXXX|</c> Base91 compressed telemetry block (one to
    ''' seven logical slots, sequence/analog×5/digital byte) and, when
    ''' present, returns a human-readable form of the decoded values and
    ''' removes the block from the main comment. The description is
    ''' <c>#NNNNNN: A, A, A, A, A, bits DDDDDDDD</c>, where the bit pattern
    ''' is only appended when the block carries all seven slots.
    ''' </summary>
    Friend Shared Function ExtractTelemetry(ByRef comment As String) As String
        If String.IsNullOrEmpty(comment) Then Return String.Empty
        Dim telemetryMatch As Match = TelemetryPattern.Match(comment)
        If Not telemetryMatch.Success Then Return String.Empty

        Dim telemetryBlock As String = telemetryMatch.Groups(1).Value
        Dim pairCount As Integer = telemetryBlock.Length \ 2
        Dim description As New StringBuilder()
        description.Append("#"c).Append(DecodeBase91Pair(telemetryBlock, 0).ToString(CultureInfo.InvariantCulture))
        ' With 1 pair there are no analog values, only the sequence number. With 2–6 pairs there
        ' are pairCount-1 analog values. With 7 pairs there are 5 analog values plus the digital
        ' byte.
        Dim analogPairs As Integer = If(pairCount > 6, MaximumAnalogChannels, pairCount - 1)
        For pair As Integer = 1 To analogPairs
            description.Append(If(pair = 1, ": ", ", ")).Append(DecodeBase91Pair(telemetryBlock, pair).ToString(CultureInfo.InvariantCulture))
        Next
        If pairCount > 6 Then
            Dim digitalByte As Integer = DecodeBase91Pair(telemetryBlock, 6)
            description.Append(", bits ")
            ' Bits are written least-significant first.
            For bit As Integer = 0 To 7
                description.Append(If(((digitalByte >> bit) And 1) = 1, "1"c, "0"c))
            Next
        End If

        ' The match includes both pipes and any trailing whitespace, so all of it is removed.
        comment = comment.Remove(telemetryMatch.Index, telemetryMatch.Length)
        Return description.ToString()
    End Function

    Private Shared Function IsBase91(character As Char) As Boolean
        Dim code As Integer = AscW(character)
        Return code >= Base91FirstCharacter AndAlso code <= Base91LastCharacter
    End Function

    Private Shared Function DecodeBase91Pair(block As String, pairIndex As Integer) As Integer
        Dim highDigit As Integer = AscW(block(pairIndex * 2)) - Base91FirstCharacter
        Dim lowDigit As Integer = AscW(block(pairIndex * 2 + 1)) - Base91FirstCharacter
        ' Two Base91 digits, high first: "!!" is 0 and "{{" is 90*91+90 = 8280.
        Return highDigit * Base91Radix + lowDigit
    End Function

End Class
