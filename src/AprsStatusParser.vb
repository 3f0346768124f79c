Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Parses the initial fields of an APRS (TNC2 format) Status report: an optional date/time, an optional
''' grid square locator (possibly with a beam heading and power) and the remainder of the text.
''' </summary>
Friend NotInheritable Class AprsStatusParser

    ' Upper limits for the fields of a DDHHMM timestamp.
    Private Const MaximumDay As Integer = 31
    Private Const MaximumHour As Integer = 23
    Private Const MaximumMinute As Integer = 59

    ' Beam heading codes are in 10 degree steps; the power is the square of the code times ten watts.
    Private Const DegreesPerHeadingStep As Integer = 10
    ''' <summary>
    ''' Letters start at 10 so that the digits and letters together form one range of codes from 0
    ''' to 35.
    ''' </summary>
    Private Const FirstLetterValue As Integer = 10
    Private Const WattsPerPowerStepSquared As Integer = 10

    ' A DDHHMM timestamp, in UTC, followed by "z".
    Private Shared ReadOnly TimestampPattern As New Regex("^(\d{2})(\d{2})(\d{2})z",
        RegexOptions.CultureInvariant)

    ' A four or six character grid square locator, the symbol table identifier, the symbol code, an
    ' optional beam heading and power after a caret, and the remaining text.
    Private Shared ReadOnly LocatorPattern As New Regex(
        "^([A-Ra-r]{2}\d{2}(?:[A-Xa-x]{2})?)([/\\0-9A-Za-z])([\x21-\x7E])(?:\^([0-9A-Za-z])([0-9A-Za-z]))?(?:\s+(.*))?$",
        RegexOptions.Singleline Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Only shared members are used, so no instance is needed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A parsed Status text: the remaining text after any timestamp or locator was recognised and removed
    ''' (the whole of the original text if nothing was found) and a list of short detail lines describing
    ''' any time and location that was found.
    ''' </summary>
    Friend NotInheritable Class ParsedStatus

        Friend Sub New(text As String, detailLines As List(Of String))
            _Text = text
            _DetailLines = detailLines
        End Sub

        Friend ReadOnly Property Text As String

        Friend ReadOnly Property DetailLines As List(Of String)

    End Class

    Friend Shared Function Parse(statusText As String) As ParsedStatus
        ' A null status becomes empty text, which matches neither pattern and yields an empty Text
        ' with no detail lines.
        Dim text As String = If(statusText, "")
        Dim detailLines As New List(Of String)

        ' The timestamp is checked first; when the text starts with one, the locator pattern is
        ' never tried.
        Dim timestampMatch As Match = TimestampPattern.Match(text)
        If timestampMatch.Success Then
            Dim day As Integer = Integer.Parse(timestampMatch.Groups(1).Value, CultureInfo.InvariantCulture)
            Dim hour As Integer = Integer.Parse(timestampMatch.Groups(2).Value, CultureInfo.InvariantCulture)
            Dim minute As Integer = Integer.Parse(timestampMatch.Groups(3).Value, CultureInfo.InvariantCulture)

            ' The day must be 1 to 31, the hour 0 to 23 and the minute 0 to 59; the day is not
            ' checked against any particular month.
            If day >= 1 AndAlso day <= MaximumDay AndAlso hour <= MaximumHour AndAlso minute <= MaximumMinute Then
                detailLines.Add("Reported: day " & day.ToString(CultureInfo.InvariantCulture) & ", " &
                        hour.ToString("00", CultureInfo.InvariantCulture) & ":" &
                        minute.ToString("00", CultureInfo.InvariantCulture) & " UTC")

                ' Example: "092345z Hello" gives "Reported: day 9, 23:45 UTC" and Text "Hello",
                ' the space after "z" being trimmed.
                Return New ParsedStatus(text.Substring(timestampMatch.Length).TrimStart, detailLines)
            End If

            ' An out-of-range timestamp such as "322345z" leaves the whole text unchanged, with no
            ' detail lines.
            Return New ParsedStatus(text, detailLines)
        End If

        ' The locator pattern is anchored at both ends, so it succeeds only when the whole text
        ' fits it; the symbol table and code characters are consumed but not described.
        Dim locatorMatch As Match = LocatorPattern.Match(text)
        If locatorMatch.Success Then
            ' Example: "fn42ab/-^A5 On air" gives "Grid square: FN42AB", a beam line and Text "On
            ' air".
            detailLines.Add("Grid square: " & locatorMatch.Groups(1).Value.ToUpperInvariant())

            ' Describe the beam heading and power, if present.
            If locatorMatch.Groups(4).Success Then
                ' Groups 4 and 5 sit in the same optional part of the pattern, so when one
                ' succeeds both hold exactly one character.
                detailLines.Add(DescribeBeam(locatorMatch.Groups(4).Value(0), locatorMatch.Groups(5).Value(0)))
            End If

            ' Group 6 is empty when nothing follows the locator, so Text is then the empty string.
            Return New ParsedStatus(locatorMatch.Groups(6).Value, detailLines)
        End If

        Return New ParsedStatus(text, detailLines)
    End Function

    ''' <summary>
    ''' Describes the beam heading and power encoded in the two characters after the caret.
    ''' </summary>
    Private Shared Function DescribeBeam(headingCharacter As Char, powerCharacter As Char) As String
        ' The decimal codes 0 - 9 and the letters A - Z index from 0 to 35.
        Dim heading As Integer = If(Char.IsDigit(headingCharacter), AscW(headingCharacter) - AscW("0"c),
                FirstLetterValue + AscW(Char.ToUpperInvariant(headingCharacter)) - AscW("A"c))

        ' Example: heading "A" is 10, giving 100°; "Z" and "z" both give 350°, since letters are
        ' upper-cased first.
        Dim description As String = "Beam heading: " & (heading * DegreesPerHeadingStep).ToString(CultureInfo.InvariantCulture) & "°"

        ' Only a digit power code adds an ERP, and a letter leaves the power out; "5" gives 5 × 5
        ' × 10 = 250 W.
        If Char.IsDigit(powerCharacter) Then
            Dim power As Integer = AscW(powerCharacter) - AscW("0"c)

            ' A value of 0 means 0 watts.
            description &= " (ERP " & (power * power * WattsPerPowerStepSquared).ToString(CultureInfo.InvariantCulture) & " W)"
        End If

        Return description
    End Function

End Class
