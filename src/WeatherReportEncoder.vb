Imports System.Globalization
Imports System.Text

''' <summary>
'''   Encodes a weather reading into APRS weather-station reports: the
'''   compact positionless form and the standard positioned form.
''' </summary>
Friend NotInheritable Class WeatherReportEncoder
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ' The longest comment a report carries after its measurements.
    Friend Const MaximumCommentLength As Integer = 43

    ' The symbol table and symbol that put an APRS station on the map as a weather
    ' station: the primary table with the weather symbol.
    Private Const PrimaryTable As Char = "/"c
    ''' <summary>
    ''' Used in every positioned report with either the primary table "/" or the chosen overlay
    ''' character in front of it.
    ''' </summary>
    Private Const WeatherSymbol As Char = "_"c

    ' Luminosity above 999 W/m2 (up to the 1999 ceiling) is sent with a lowercase
    ' code as the measurement minus this offset.
    Private Const LuminosityHighOffset As Integer = 1000
    ''' <summary>
    ''' A reading above this is left out of the report entirely, because the lowercase code's three
    ''' digits only reach 1999.
    ''' </summary>
    Private Const MaximumLuminosity As Integer = 1999

    ''' <summary>
    '''   Builds a report of the compact positionless form: the underscore
    '''   marker with the time and the wind, then each measurement with the
    '''   single-character weather code that names it.
    ''' </summary>
    Friend Shared Function BuildPositionless(ByVal reading As LocalWeatherReading, ByVal comment As String) As String
        ' Both report forms share the same tail: the measurements from AppendMeasurements, then
        ' the comment. Only the header and the layout of the wind differ between them.
        Dim report As New StringBuilder("_")

        ' The underscore says the report has no position of its own. The time
        ' stamp is month, day, hours and minutes in Universal Time.
        report.Append(reading.FileModifiedUtc.ToString("MMddHHmm", CultureInfo.InvariantCulture))

        ' The weather station's code for wind: direction in full degrees (c) and speed
        ' in whole miles per hour (s).
        report.Append("c"c).Append(Field(reading.WindDirection, 3))
        ' Field pads each value to three characters, so a missing speed goes out as "..." and 7
        ' mph goes out as "007". When the wind fits, the positionless header is always 1 + 8 + 4 +
        ' 4 = 17 characters long.
        report.Append("s"c).Append(Field(reading.WindSpeedMph, 3))

        AppendMeasurements(report, reading)
        ' The comment is appended last so that it never splits the fixed-width measurement fields.
        AppendComment(report, comment)

        Return report.ToString()
    End Function

    ''' <summary>
    '''   Builds a report of the positioned form: the station's timestamped
    '''   position with the weather symbol, then the wind as the course and
    '''   speed data extension, then the weather report fields.
    ''' </summary>
    Friend Shared Function BuildPositionReport(
            ByVal reading As LocalWeatherReading,
            ByVal latitude As Double,
            ByVal longitude As Double,
            ByVal overlay As String,
            ByVal comment As String) As String

        ' Use the map overlay the user picked for the weather station when it is a
        ' valid overlay; otherwise the plain weather symbol of the primary table.
        Dim symbolTable As Char = PrimaryTable
        ' Only the overlay's first character is used, and it takes the place of the symbol table.
        ' An invalid or empty choice keeps "/".
        If LocalWeatherMarker.IsValidOverlay(overlay) Then
            symbolTable = overlay(0)
        End If

        Dim data As New PositionReportData() With {
            .Latitude = latitude,
            .Longitude = longitude,
            .SymbolTable = symbolTable,
            .SymbolCode = WeatherSymbol
        }

        Dim position As EncodedPosition = PositionEncoder.Encode(
            data, BeaconPositionFormat.Uncompressed, MicEStatus.OffDuty)
        ' When the position cannot be encoded, the caller gets Nothing rather than a report
        ' without a position, so callers must check for Nothing.
        If position Is Nothing Then
            Return Nothing
        End If

        ' The "@" starts a timestamped position. It takes the place of the encoder's own first
        ' character, which Substring drops below.
        Dim report As New StringBuilder("@")

        ' The time stamp of the reading: two-digit day, hours, and minutes in
        ' Universal Time, followed by "z". The position itself follows.
        report.Append(reading.FileModifiedUtc.ToString("ddHHmm", CultureInfo.InvariantCulture))
        ' For example, a reading stamped 14:05 UTC on the 7th gives "@071405z".
        report.Append("z"c)
        ' The encoded field begins with its own one-character type. Dropping it lets the "@" and
        ' the time stamp stand directly before the encoded position and symbol.
        report.Append(position.InfoField.Substring(1))

        ' Wind as the data extension that follows the symbol: course and speed
        ' in whole degrees and miles per hour, then the weather report fields.
        report.Append(Field(reading.WindDirection, 3)).Append("/"c)
        ' For example, wind from 225 degrees at 8 mph appends "225/008". A missing reading appends
        ' ".../...".
        report.Append(Field(reading.WindSpeedMph, 3))

        AppendMeasurements(report, reading)
        AppendComment(report, comment)

        Return report.ToString()
    End Function

    ''' <summary>
    '''   Returns the text as a clean report comment, limited to what one report
    '''   can carry and stripped of any character that would break the report.
    ''' </summary>
    Friend Shared Function CleanComment(ByVal comment As String) As String
        ' Nothing, empty and whitespace-only comments all become the empty string, so
        ' AppendComment then adds nothing to the report.
        If String.IsNullOrWhiteSpace(comment) Then
            Return String.Empty
        End If

        ' Control characters, including the carriage return that starts a fresh
        ' report line, would scramble the report, so they never reach the
        ' information field.
        Dim clean As String = New String(comment.Where(Function(c) Not Char.IsControl(c)).ToArray()).Trim()
        ' The cut happens after the control characters are removed, so "hi" CR LF "there" becomes
        ' "hithere". A 50-character comment keeps its first 43 characters, and trailing spaces are
        ' then trimmed, so the result may be shorter than 43 characters but never longer.
        If clean.Length > MaximumCommentLength Then
            clean = clean.Substring(0, MaximumCommentLength).TrimEnd()
        End If
        Return clean
    End Function

    ''' <summary>
    '''   Appends the measurements that come after the wind in both report
    '''   forms, using the station's weather codes: gust and temperature for
    '''   certain, the rest only when reported. Values that do not fit their
    '''   fields are left out rather than sent wrong.
    ''' </summary>
    Private Shared Sub AppendMeasurements(ByVal report As StringBuilder, ByVal reading As LocalWeatherReading)
        ' Gust and temperature are always written, as "..." when missing. A temperature of 72°F
        ' gives "t072" and -5°F gives "t-05".
        report.Append("g"c).Append(Field(reading.GustMph, 3))
        report.Append("t"c).Append(Field(reading.TemperatureF, 3))
        If reading.RainLastHourInches.HasValue Then
            ' Rain goes out in hundredths of an inch: 0.25 in gives "r025", and 12.5 in is held at
            ' "r999" by Hundredths.
            report.Append("r"c).Append(Hundredths(reading.RainLastHourInches.Value))
        End If
        If reading.Rain24HoursInches.HasValue Then
            report.Append("p"c).Append(Hundredths(reading.Rain24HoursInches.Value))
        End If
        If reading.RainSinceMidnightInches.HasValue Then
            report.Append("P"c).Append(Hundredths(reading.RainSinceMidnightInches.Value))
        End If
        If reading.HumidityPercent.HasValue Then
            ' Humidity of 45 gives "h45". A reading of 100 wraps to 0 and goes out as "h00", the
            ' APRS way of writing 100 percent.
            Dim humidity As Integer = reading.HumidityPercent.Value Mod 100
            report.Append("h"c).Append(humidity.ToString("00", CultureInfo.InvariantCulture))
        End If
        If reading.PressureMillibars.HasValue Then
            ' Pressure goes out in tenths of a millibar: 1013.2 gives "b10132" and 987.6 gives
            ' "b09876". CInt rounds to the nearest whole number, with ties going to even.
            Dim tenths As Integer = CInt(reading.PressureMillibars.Value * 10)
            report.Append("b"c).Append(tenths.ToString("00000", CultureInfo.InvariantCulture))
        End If
        If reading.SolarRadiation.HasValue AndAlso reading.SolarRadiation.Value <= MaximumLuminosity Then
            Dim luminosity As Integer = reading.SolarRadiation.Value
            If luminosity < LuminosityHighOffset Then
                ' For example, 850 W/m2 gives "L850".
                report.Append("L"c).Append(luminosity.ToString("000", CultureInfo.InvariantCulture))
            Else
                ' For example, 1234 W/m2 gives "l234".
                report.Append("l"c).Append((luminosity - LuminosityHighOffset).ToString("000", CultureInfo.InvariantCulture))
            End If
        End If
        ' Zero snow and any value of 999 or more are left out.
        If reading.SnowInches.HasValue AndAlso reading.SnowInches.Value > 0 AndAlso reading.SnowInches.Value < 999 Then
            ' One decimal place to 9.9 inches, then rounded whole inches.
            Dim snow As Double = reading.SnowInches.Value
            ' Below 9.95 the "0.0" format gives at most "9.9". From 9.95 up it would round to
            ' "10.0", which is four characters, so whole inches are used instead: 9.97 gives "010"
            ' and 12.6 gives "013", while 4.3 gives "4.3".
            report.Append("s"c).Append(If(snow < 9.95, snow.ToString("0.0", CultureInfo.InvariantCulture), Math.Round(snow).ToString("000", CultureInfo.InvariantCulture)))
        End If
    End Sub

    ''' <summary>
    '''   Appends the cleaned comment to the report after a single space, or
    '''   nothing at all when there is no comment.
    ''' </summary>
    Private Shared Sub AppendComment(ByVal report As StringBuilder, ByVal comment As String)
        ' A comment passed in raw gets the same limits as a saved one, and cleaning text that is
        ' already clean leaves it unchanged.
        Dim text As String = CleanComment(comment)
        If text <> String.Empty Then
            report.Append(" "c).Append(text)
        End If
    End Sub

    ''' <summary>
    '''   Formats a whole measurement right-justified with zeros to a fixed
    '''   width, or with periods when empty. A negative value carries its
    '''   minus sign followed by zeros to the same width.
    ''' </summary>
    Private Shared Function Field(ByVal value As Integer?, ByVal width As Integer) As String
        If Not value.HasValue Then
            ' For example, width 3 gives "...".
            Return New String("."c, width)
        End If
        If value.Value < 0 Then
            ' One place goes to the sign, so -7 at width 3 gives "-07".
            Return "-" & Math.Abs(value.Value).ToString(New String("0"c, width - 1), CultureInfo.InvariantCulture)
        End If
        ' For example, 72 gives "072". Values with more digits than the width are not cut, so 1234
        ' gives four characters.
        Return value.Value.ToString(New String("0"c, width), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    '''   Formats a measurement in inches as hundredths of an inch in three
    '''   digits. Anything too large to fit goes out as the largest value
    '''   three digits can carry.
    ''' </summary>
    Private Shared Function Hundredths(ByVal inches As Double) As String
        ' CInt rounds to the nearest hundredth: 0.256 in gives 26, shown as "026", and 0.004 in
        ' gives "000".
        Return Math.Min(999, CInt(inches * 100)).ToString("000", CultureInfo.InvariantCulture)
    End Function

End Class
