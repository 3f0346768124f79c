Option Explicit On
Option Strict On

Imports System.Globalization

' Holds one parsed wxnow.txt weather reading.  WxNowParser scales rain to
' inches and pressure to millibars before storing them.
Friend NotInheritable Class LocalWeatherReading
    ''' <summary>
    ''' Both factors are exact by definition and are used only when isMetric is true, by
    ''' FormatSpeed and FormatRain.
    ''' </summary>
    Private Const KilometersPerMile As Double = 1.609344
    Private Const MillimetersPerInch As Double = 25.4

    ' Compass degree, 0 to 360
    Public Property WindDirection As Integer?

    ' Miles per hour, the native wxnow scale
    Public Property WindSpeedMph As Integer?
    ''' <summary>
    ''' Filled from the g field, where WxNowParser applies the same upper limit as the sustained
    ''' wind speed.
    ''' </summary>
    Public Property GustMph As Integer?

    ' Degrees Fahrenheit
    Public Property TemperatureF As Integer?

    ' Inches of rain -- held in hundredths on disk
    Public Property RainLastHourInches As Double?
    ''' <summary>
    ''' Rain24HoursInches comes from the p field and RainSinceMidnightInches from the P field,
    ''' both in hundredths of an inch divided by 100.
    ''' </summary>
    Public Property Rain24HoursInches As Double?
    Public Property RainSinceMidnightInches As Double?

    ''' <summary>
    ''' Runs from 1 to 100, because the parser turns a logged 0 into 100.
    ''' </summary>
    Public Property HumidityPercent As Integer?

    ' Millibars -- held in tenths on disk
    Public Property PressureMillibars As Double?

    ' Watts per square metre
    Public Property SolarRadiation As Integer?

    ' Inches of snow over the last 24 hours.
    Public Property SnowInches As Double?

    ' When the file was last written; the parser doesn't fill this in
    Public Property FileModifiedUtc As DateTime

    ' Describes the reading as lines of text, in metric or U.S. units.
    ' Each item carries its own units.
    Public Function Describe(isMetric As Boolean) As List(Of String)
        ' Each group below adds one line only when it has at least one value, so a reading
        ' with nothing set returns an empty list.
        Dim lines As New List(Of String)

        ' temperature first, then humidity and pressure
        Dim climate As New List(Of String)
        If TemperatureF.HasValue Then climate.Add(FormatTemperature(TemperatureF.Value, isMetric))
        If HumidityPercent.HasValue Then climate.Add("humidity " & HumidityPercent.Value & "%")
        ' Pressure is shown in millibars whatever isMetric says, formatted with the user's
        ' culture like every other decimal here.
        If PressureMillibars.HasValue Then climate.Add(PressureMillibars.Value.ToString("0.0", CultureInfo.CurrentCulture) & " mBar")
        If climate.Count > 0 Then lines.Add(String.Join(", ", climate))

        ' wind direction, speed and gusts share a line
        Dim wind As New List(Of String)
        ' The direction text is built once so it can go either after the speed or on its own.
        Dim sector = If(WindDirection.HasValue, " from " & WindDirection.Value & "°", String.Empty)
        If WindSpeedMph.HasValue Then
            wind.Add("wind " & FormatSpeed(WindSpeedMph.Value, isMetric) & sector)
        ElseIf WindDirection.HasValue Then
            ' A direction with no speed gives "wind from 270°". A gust with no speed or
            ' direction still gives a line, "gusts ...".
            wind.Add("wind" & sector)
        End If
        If GustMph.HasValue Then wind.Add("gusts " & FormatSpeed(GustMph.Value, isMetric))
        If wind.Count > 0 Then lines.Add(String.Join(", ", wind))

        ' each rain figure is named for the window it is measured over
        Dim rain As New List(Of String)
        If RainLastHourInches.HasValue Then rain.Add(FormatRain(RainLastHourInches.Value, isMetric) & " last hour")
        If Rain24HoursInches.HasValue Then rain.Add(FormatRain(Rain24HoursInches.Value, isMetric) & " last 24 hours")
        If RainSinceMidnightInches.HasValue Then rain.Add(FormatRain(RainSinceMidnightInches.Value, isMetric) & " since midnight")
        ' Example: 0.12 inches in the last hour on a U.S. site gives "rain 0.12 in last hour".
        If rain.Count > 0 Then lines.Add("rain " & String.Join(", ", rain))

        ' Snow borrows the rain formatter only for its inch and millimetre conversion, so 2.5
        ' inches reads "63.5 mm" on a metric site.
        If SnowInches.HasValue Then lines.Add("snow " & FormatRain(SnowInches.Value, isMetric) & " last 24 hours")
        If SolarRadiation.HasValue Then lines.Add("solar radiation " & SolarRadiation.Value & " W/m²")

        Return lines
    End Function

    ' Fahrenheit is what the station logs; metric sites get Celsius.
    Private Shared Function FormatTemperature(fahrenheit As Integer, isMetric As Boolean) As String
        If isMetric Then
            ' The 5.0 keeps the division in floating point. Example: 72 °F gives 40 * 5.0 /
            ' 9.0 = 22.22, shown as "22.2 °C".
            Return ((fahrenheit - 32) * 5.0 / 9.0).ToString("0.0", CultureInfo.CurrentCulture) & " °C"
        End If

        Return fahrenheit & " °F"
    End Function

    ' The wind is logged in miles per hour; metric sites get kilometres
    ' per hour.
    Private Shared Function FormatSpeed(milesPerHour As Integer, isMetric As Boolean) As String
        If isMetric Then
            ' Example: 10 mph times 1.609344 is 16.09, rounded to "16 km/h".
            Return (milesPerHour * KilometersPerMile).ToString("0", CultureInfo.CurrentCulture) & " km/h"
        End If

        Return milesPerHour & " mph"
    End Function

    ' The station keeps its rain in inches; metric sites get the same figures in
    ' millimetres.
    Private Shared Function FormatRain(inches As Double, isMetric As Boolean) As String
        If isMetric Then
            ' Example: 0.12 inches times 25.4 is 3.048, shown as "3.0 mm".
            Return (inches * MillimetersPerInch).ToString("0.0", CultureInfo.CurrentCulture) & " mm"
        End If

        ' Two places keep the hundredths the station logs, so 0.12 stays "0.12 in".
        Return inches.ToString("0.00", CultureInfo.CurrentCulture) & " in"
    End Function
End Class
