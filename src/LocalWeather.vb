Option Explicit On
Option Strict On

' Turns the weather station's wxnow.txt report into a reading.
Friend NotInheritable Class WxNowParser
    ' Both wind figures are logged in miles per hour
    Private Const MaximumWindMph As Integer = 250

    ''' <summary>
    ''' These bounds apply to the t field, which may carry a leading minus, so "t-05" reads as
    ''' -5.
    ''' </summary>
    Private Const MinimumTemperatureF As Integer = -90
    Private Const MaximumTemperatureF As Integer = 140

    ' Pressure arrives in tenths of a millibar; anything outside these
    ' bounds is a mangled report.
    Private Const MinimumPressureTenths As Integer = 8500
    ''' <summary>
    ''' After the division by ten, these limits span 850.0 to 1100.0 millibars.
    ''' </summary>
    Private Const MaximumPressureTenths As Integer = 11000

    ' Rain arrives in hundredths of an inch
    Private Const HundredthsPerInch As Double = 100.0

    ' Solar radiation of 1000 W/m² and up arrives under the l tag as the
    ' reading less 1000
    Private Const LuminosityHighOffset As Integer = 1000

    ' The tags that may follow the temperature
    Private Const OptionalTags As String = "rpPhbLls#"

    ''' <summary>
    ''' The private constructor stops instances from being made; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ' Turns wxnow.txt into a reading: the date on the first line and the
    ' weather on the next.
    Friend Shared Function TryParse(contents As String,
                                    ByRef reading As LocalWeatherReading,
                                    ByRef problem As String) As Boolean
        ' Both outputs are set before any parsing, so a rejected file always leaves reading as
        ' Nothing, and a good file leaves problem empty.
        reading = Nothing
        problem = String.Empty

        Try
            ' Splitting on both CR and LF and dropping empty entries accepts either line
            ' ending and skips blank lines. The date line is only counted, never read, and any
            ' lines after the weather line are ignored.
            Dim lines = (If(contents, String.Empty)).Split(New Char() {ControlChars.Cr, ControlChars.Lf},
                                                           StringSplitOptions.RemoveEmptyEntries)
            If lines.Length < 2 Then Throw New RejectedException("the file doesn't have both the date line and the weather line")

            ' Trailing blanks are removed so that the width checks measure up to the last
            ' visible character.
            reading = ParseDataLine(lines(1).TrimEnd())
            Return True
        Catch ex As RejectedException
            problem = ex.Message
            Return False
        End Try
    End Function

    ' The weather line: wind direction and speed, the wind gust, the
    ' temperature, then whatever optional readings a station adds --
    ' rain, humidity, pressure and the rest.  Every field after the wind
    ' starts with a letter tag and is read by position, with the width
    ' set for its tag.
    Private Shared Function ParseDataLine(line As String) As LocalWeatherReading
        ' Every reading starts as Nothing and is set only when its field holds a value, so a
        ' missing or blank field stays unset rather than becoming zero.
        Dim result As New LocalWeatherReading()

        ' First the wind direction and speed, either as ddd/sss or as
        ' cddd followed by sss.
        Dim position As Integer
        ' Example: "270/010g015t072" gives direction 270 and speed 10, and leaves position at
        ' 7, on the g.
        If line.Length >= 7 AndAlso line(3) = "/"c Then
            result.WindDirection = ReadValue(line.Substring(0, 3), "wind direction", 0, 360)
            result.WindSpeedMph = ReadValue(line.Substring(4, 3), "wind speed", 0, MaximumWindMph)
            position = 7
        ElseIf line.Length >= 8 AndAlso line(0) = "c"c AndAlso line(4) = "s"c Then
            result.WindDirection = ReadValue(line.Substring(1, 3), "wind direction", 0, 360)
            result.WindSpeedMph = ReadValue(line.Substring(5, 3), "wind speed", 0, MaximumWindMph)
            position = 8
        Else
            Throw New RejectedException("the weather line doesn't start with the wind direction and speed")
        End If

        ' A digit right after a field means it ran past its width, so the
        ' fixed positions can't be trusted.
        RejectExtraDigit(line, position, "wind speed")

        ' The wind gust comes as g, then the temperature as t.
        result.GustMph = ReadValue(ReadRequired(line, position, "g"c, "wind gust"), "wind gust", 0, MaximumWindMph)
        ' ReadRequired has already confirmed the tag plus three characters, so moving four
        ' places lands on the next tag. Example: "g015" gives 15.
        position += 4
        RejectExtraDigit(line, position, "wind gust")

        ' Blank or dotted places, such as "t...", leave the temperature unset without
        ' rejecting the line.
        result.TemperatureF = ReadValue(ReadRequired(line, position, "t"c, "temperature"), "temperature", MinimumTemperatureF, MaximumTemperatureF)
        position += 4
        RejectExtraDigit(line, position, "temperature")

        ' The optional tags follow, read by position alone.  Reading stops
        ' at the first thing that doesn't start a field; a tag appearing
        ' twice rejects the line.
        Dim seen As New HashSet(Of Char)
        Do While position < line.Length
            Dim tag = line(position)
            ' Text after the last field, such as a trailing label, ends the loop and is
            ' ignored rather than rejected.
            If Not IsStartOfField(line, position) Then Exit Do

            Dim width = GetFieldLength(tag)
            Dim name = GetFieldName(tag)
            ' The length is checked before Substring, so a short line gives a readable message
            ' instead of an out-of-range exception.
            If position + 1 + width > line.Length Then Throw New RejectedException("the " & name & " field is cut short")
            ' HashSet.Add returns False for a repeated tag. "L" and "l" are different
            ' characters, so each one is tracked separately.
            If Not seen.Add(tag) Then Throw New RejectedException("the " & name & " field appears twice")

            Dim text = line.Substring(position + 1, width)
            ' Position moves past the field before the Select, so every branch leaves the loop
            ' ready at the next tag.
            position += 1 + width
            RejectExtraDigit(line, position, name)

            Select Case tag
                Case "r"c
                    ' last hour
                    result.RainLastHourInches = ToInches(ReadValue(text, name, 0, 999))
                Case "p"c
                    result.Rain24HoursInches = ToInches(ReadValue(text, name, 0, 999))
                Case "P"c
                    result.RainSinceMidnightInches = ToInches(ReadValue(text, name, 0, 999))
                Case "h"c
                    ' percent, held to ninety-nine; 0 is 100
                    Dim humidity = ReadValue(text, name, 0, 99)
                    ' Example: "h45" gives 45 and "h00" gives 100. A blank "h  " leaves
                    ' humidity unset.
                    If humidity.HasValue Then result.HumidityPercent = If(humidity.Value = 0, 100, humidity.Value)
                Case "b"c
                    ' tenths of a millibar
                    Dim pressure = ReadValue(text, name, MinimumPressureTenths, MaximumPressureTenths)
                    ' Example: "b10132" is 10132 tenths, stored as 1013.2 millibars.
                    If pressure.HasValue Then result.PressureMillibars = pressure.Value / 10.0
                Case "L"c
                    ' direct watts per square metre
                    result.SolarRadiation = ReadValue(text, name, 0, 999)
                Case "l"c
                    ' 1000 W/m² and up, sent as the reading less 1000
                    Dim solar = ReadValue(text, name, 0, 999)
                    ' Example: "l025" gives 1025 W/m².
                    If solar.HasValue Then result.SolarRadiation = solar.Value + LuminosityHighOffset
                Case "s"c
                    ' inches, the decimal point riding in the field
                    result.SnowInches = ReadSnow(text)
                Case Else
                    ' the rain counter -- read only so the field can't hide
                    ' a rubbish value
                    ReadValue(text, name, 0, 999)
            End Select
        Loop

        Return result
    End Function

    ' An optional tag starts a field when a digit, a point or a minus
    ' follows it, or when its whole width holds no reading.
    Private Shared Function IsStartOfField(line As String, position As Integer) As Boolean
        Dim tag = line(position)
        ' The character must be one of OptionalTags and must have at least one character after
        ' it.
        If OptionalTags.IndexOf(tag) < 0 OrElse position + 1 >= line.Length Then Return False

        Dim next_character = line(position + 1)
        If Char.IsDigit(next_character) OrElse next_character = "."c OrElse next_character = "-"c Then Return True

        Dim width = GetFieldLength(tag)
        ' Example: "h  " has blanks across its two places, so it counts as a field with no
        ' reading. In "hello", the "e" that follows stops the loop.
        Return next_character = " "c AndAlso position + 1 + width <= line.Length AndAlso
               IsNoReading(line.Substring(position + 1, width))
    End Function

    ' A field that must appear reports the missing tag, not the number after it.
    Private Shared Function ReadRequired(line As String, position As Integer, tag As Char, name As String) As String
        ' A wrong letter and the end of the line both count as a missing field.
        If position >= line.Length OrElse line(position) <> tag Then Throw New RejectedException("the " & name & " field is missing")
        ' Four places means the tag plus a three-character value.
        If position + 4 > line.Length Then Throw New RejectedException("the " & name & " field is cut short")

        Return line.Substring(position + 1, 3)
    End Function

    ' A digit straight after a field means the field ran past its width.
    Private Shared Sub RejectExtraDigit(line As String, position As Integer, name As String)
        ' Example: in "270/0105g...", the "5" at position 7 rejects the wind speed.
        If position < line.Length AndAlso Char.IsDigit(line(position)) Then Throw New RejectedException("the " & name & " field has too many digits")
    End Sub

    Private Shared Function IsNoReading(text As String) As Boolean
        ' Only points and blanks, or nothing at all, count as no reading, so "..." and "   "
        ' both return True.
        Return text.Trim("."c, " "c).Length = 0
    End Function

    ' Converts one field to a whole number.  Blanks and points mean no
    ' reading, which is different from a value of 0; a plus sign or an
    ' inner blank is rejected.
    Private Shared Function ReadValue(text As String, name As String,
                                      minimum As Integer, maximum As Integer) As Integer?
        ' Returning Nothing here keeps "no reading" apart from a logged 0.
        If IsNoReading(text) Then Return Nothing

        Dim number As Integer
        ' AllowLeadingSign would accept "+", so a plus sign is refused separately. Digits
        ' mixed with a point, such as "1.2", fail TryParse.
        If text.Contains(" ") OrElse
           text.Contains("+") OrElse
           Not Integer.TryParse(text, Globalization.NumberStyles.AllowLeadingSign,
                                Globalization.CultureInfo.InvariantCulture, number) Then
            Throw New RejectedException("the " & name & " field is not a number (""" & text & """)")
        End If

        ' The range is checked only after a successful parse. The message names the field and
        ' quotes the raw text.
        If number < minimum OrElse number > maximum Then Throw New RejectedException("the " & name & " value is not possible (""" & text & """)")

        Return number
    End Function

    ' The snowfall may carry a decimal point inside its three places.
    Private Shared Function ReadSnow(text As String) As Double?
        If IsNoReading(text) Then Return Nothing

        Dim depth As Double
        ' AllowDecimalPoint allows no sign, so a minus is refused. "2.5" reads as 2.5, while
        ' "025" reads as 25.
        If Not Double.TryParse(text, Globalization.NumberStyles.AllowDecimalPoint,
                               Globalization.CultureInfo.InvariantCulture, depth) Then
            Throw New RejectedException("the snowfall field is not a number (""" & text & """)")
        End If

        Return depth
    End Function

    ' Inches, from the hundredths they arrive in
    Private Shared Function ToInches(hundredths As Integer?) As Double?
        ' A missing reading passes through as Nothing instead of being converted.
        If Not hundredths.HasValue Then Return Nothing

        ' Example: 12 hundredths gives 0.12 inches.
        Return hundredths.Value / HundredthsPerInch
    End Function

    ' How many places each tag's field holds: two for humidity, five for
    ' the barometer, three for the rest.
    Private Shared Function GetFieldLength(tag As Char) As Integer
        ' Case Else covers r, p, P, L, l, s and #.
        Select Case tag
            Case "h"c
                Return 2
            Case "b"c
                Return 5
            Case Else
                Return 3
        End Select
    End Function

    ' Names each tag for the messages about a rejected file.
    Private Shared Function GetFieldName(tag As Char) As String
        ' Only the # tag reaches Case Else, because only tags in OptionalTags are ever passed
        ' in.
        Select Case tag
            Case "r"c
                Return "rain last hour"
            Case "p"c
                Return "rain last 24 hours"
            Case "P"c
                Return "rain since midnight"
            Case "h"c
                Return "humidity"
            Case "b"c
                Return "barometer"
            Case "L"c, "l"c
                Return "solar radiation"
            Case "s"c
                Return "snowfall"
            Case Else
                Return "rain counter"
        End Select
    End Function

    ' Marks a file that can't be read as a weather report.
    Private NotInheritable Class RejectedException
        Inherits Exception

        ''' <summary>
        ''' TryParse hands this message back to its caller as the problem text.
        ''' </summary>
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Class

' Holds a day's weather summary.  The temperature is kept as a sum and a
' count of readings so the day's average can be worked out.
Public Class LocalWeatherDay
    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Public Property [Date] As String = ""

    ' How many readings the summary covers
    Public Property ReadingCount As Integer

    ' The UTC moments the first and last reading was logged, and the longest
    ' stretch between readings
    Public Property FirstReadingUtc As DateTime
    Public Property LastReadingUtc As DateTime
    ''' <summary>
    ''' The longest gap is kept in whole minutes.
    ''' </summary>
    Public Property LongestGapMinutes As Integer

    ' Degrees Fahrenheit
    Public Property TemperatureHighF As Integer?
    Public Property TemperatureLowF As Integer?
    ''' <summary>
    ''' Long leaves room for summing many readings. The average is TemperatureSumF /
    ''' TemperatureCount; for example, 70 and 74 give 144 / 2 = 72. A zero count has no average.
    ''' </summary>
    Public Property TemperatureSumF As Long
    Public Property TemperatureCount As Integer

    Public Property HumidityHigh As Integer?
    Public Property HumidityLow As Integer?

    ' Millibars
    Public Property PressureHighMillibars As Double?
    Public Property PressureLowMillibars As Double?

    ' Miles per hour, the native wxnow scale
    Public Property WindMaximumMph As Integer?
    ''' <summary>
    ''' Kept apart from WindMaximumMph so the highest gust and the highest sustained speed are
    ''' held separately.
    ''' </summary>
    Public Property GustMaximumMph As Integer?

    ' Inches
    Public Property RainInches As Double?
    ''' <summary>
    ''' In inches like RainInches, in the same units LocalWeatherReading uses.
    ''' </summary>
    Public Property SnowInches As Double?

    ' Watts per square metre
    Public Property SolarRadiationMaximum As Integer?
End Class
