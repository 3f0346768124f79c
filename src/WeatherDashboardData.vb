Imports System.Globalization

Friend NotInheritable Class WeatherDashboardData
    Private Const GraphPoints As Integer = 300 ' Number of evenly spaced columns used to smooth noisy readings before drawing.
    Private Const PressureTrendHours As Double = 3.0 ' Hours of history used to estimate whether pressure is rising, falling, or steady.
    Private Const SteadyPressureMillibars As Double = 1.0 ' Pressure change below this size is shown as steady.
    Private Const MinimumGapMinutes As Double = 30.0 ' Smallest outage length treated as missing data when drawing the graph.
    Private Const DayFormat As String = "yyyy-MM-dd" ' Format of the date stored with each daily summary.

    Friend Property Range As WeatherDashboardRange
    Friend ReadOnly Property Temperature As New List(Of WeatherPoint)
    Friend ReadOnly Property FeelsLike As New List(Of WeatherPoint)
    Friend ReadOnly Property Humidity As New List(Of WeatherPoint)
    Friend ReadOnly Property Pressure As New List(Of WeatherPoint)
    Friend ReadOnly Property Wind As New List(Of WeatherPoint)
    Friend ReadOnly Property Gust As New List(Of WeatherPoint)
    Friend ReadOnly Property Rain As New List(Of WeatherPoint)
    Friend Property TemperatureHighF As Double?
    Friend Property TemperatureLowF As Double?
    Friend Property HumidityHigh As Double?
    Friend Property HumidityLow As Double?
    Friend Property PressureHighMillibars As Double?
    Friend Property PressureLowMillibars As Double?
    Friend Property WindMaximumMph As Double?
    Friend Property GustMaximumMph As Double?
    Friend Property PressureTrend As String = "Not enough data"
    Friend Property FirstShown As Date?
    Friend Property PartialDayCount As Integer

    ''' <summary>
    ''' Gives the span of history a range covers. That span sets both the start of the window and
    ''' the time width of each graph column. Week is 7 days, and any value not listed, including
    ''' All, falls back to 24 hours.
    ''' </summary>
    Friend Shared Function GetRangeLength(range As WeatherDashboardRange) As TimeSpan
        Select Case range
            Case WeatherDashboardRange.Week
                Return TimeSpan.FromDays(7)
            Case WeatherDashboardRange.Month
                Return TimeSpan.FromDays(MinimumGapMinutes)
            Case Else
                Return TimeSpan.FromHours(24)
        End Select
    End Function

    ''' <summary>
    ''' Builds graph lines and extremes from raw readings inside the range window that ends at
    ''' nowUtc. staleMinutes widens the gap that breaks a line, so normal reporting intervals do not
    ''' split it.
    ''' </summary>
    Friend Shared Function FromReadings(range As WeatherDashboardRange, readings As IList(Of LocalWeatherReading), nowUtc As Date, staleMinutes As Integer) As WeatherDashboardData
        Dim data As New WeatherDashboardData With {.Range = range}
        Dim length = GetRangeLength(range)
        Dim startUtc = nowUtc - length
        ' Keeps readings at or after the window start. shown(0) is taken as the earliest, so
        ' readings are expected in time order.
        Dim shown = readings.Where(Function(r) r.FileModifiedUtc >= startUtc).ToList()
        If shown.Count > 0 Then data.FirstShown = shown(0).FileModifiedUtc.ToLocalTime()
        ' This is the window length in minutes divided by 300 columns. For example, 24 hours gives
        ' 1440 / 300 = 4.8, and a week gives 10080 / 300 = 33.6.
        Dim secondsPerColumn = length.TotalMinutes / GraphPoints
        ' The break threshold is the largest of 30 minutes, three stale intervals and two columns.
        ' With staleMinutes 5, a day range gets max(30, 15, 9.6) = 30 minutes and a week gets
        ' max(30, 15, 67.2) = 67.2 minutes.
        Dim gap = TimeSpan.FromMinutes(Math.Max(Math.Max(MinimumGapMinutes, 3 * staleMinutes), 2 * secondsPerColumn))
        AddLine(data.Temperature, shown, startUtc, length, gap, Function(r) r.TemperatureF)
        AddLine(data.FeelsLike, shown, startUtc, length, gap, Function(r) WeatherCalculations.FeelsLikeF(r.TemperatureF, r.HumidityPercent, r.WindSpeedMph))
        AddLine(data.Humidity, shown, startUtc, length, gap, Function(r) r.HumidityPercent)
        AddLine(data.Pressure, shown, startUtc, length, gap, Function(r) r.PressureMillibars)
        AddLine(data.Wind, shown, startUtc, length, gap, Function(r) r.WindSpeedMph)
        AddLine(data.Gust, shown, startUtc, length, gap, Function(r) r.GustMph)
        AddLine(data.Rain, shown, startUtc, length, gap, Function(r) r.RainLastHourInches)
        ' LINQ Max and Min over nullable values skip missing readings and give Nothing when
        ' nothing is shown, so the extremes stay empty rather than failing.
        data.TemperatureHighF = shown.Max(Function(r) r.TemperatureF)
        data.TemperatureLowF = shown.Min(Function(r) r.TemperatureF)
        data.HumidityHigh = shown.Max(Function(r) r.HumidityPercent)
        data.HumidityLow = shown.Min(Function(r) r.HumidityPercent)
        data.PressureHighMillibars = shown.Max(Function(r) r.PressureMillibars)
        data.PressureLowMillibars = shown.Min(Function(r) r.PressureMillibars)
        data.WindMaximumMph = shown.Max(Function(r) r.WindSpeedMph)
        data.GustMaximumMph = shown.Max(Function(r) r.GustMph)
        ' The trend uses every reading passed in, not only the windowed ones. This lets a 3-hour
        ' lookback reach before a short window.
        data.PressureTrend = GetPressureTrend(readings, nowUtc)
        Return data
    End Function

    ''' <summary>
    ''' Builds one point per daily summary for the All range. X is the fraction of the way from the
    ''' first to the last parsed date, so points spread across 0 to 1.
    ''' </summary>
    Friend Shared Function FromDays(days As IList(Of LocalWeatherDay), readings As IList(Of LocalWeatherReading), nowUtc As Date) As WeatherDashboardData
        Dim data As New WeatherDashboardData With {.Range = WeatherDashboardRange.All, .PressureTrend = GetPressureTrend(readings, nowUtc)}
        Dim withDates As New List(Of KeyValuePair(Of Date, LocalWeatherDay))
        For Each day In days
            Dim parsedDate As Date
            ' Summaries whose date does not parse exactly as yyyy-MM-dd are dropped and affect
            ' neither points, extremes nor partial counts.
            If Date.TryParseExact(day.Date, DayFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                withDates.Add(New KeyValuePair(Of Date, LocalWeatherDay)(parsedDate, day))
            End If
        Next
        If withDates.Count = 0 Then Return data
        Dim firstDate = withDates(0).Key
        ' The floor of 1 avoids division by zero when there is a single day. That day then sits at
        ' X = 0.
        Dim totalDays = Math.Max(1, (withDates(withDates.Count - 1).Key - firstDate).TotalDays)
        data.FirstShown = firstDate
        Dim previousDate As Date = Nothing
        For Each pair In withDates
            Dim day = pair.Value
            Dim x = (pair.Key - firstDate).TotalDays / totalDays
            ' A day is marked as following a gap when more than 1.5 days have passed since the
            ' previous parsed date. The first day is never marked, because previousDate still
            ' holds the default.
            Dim afterGap = previousDate <> Nothing AndAlso (pair.Key - previousDate).TotalDays > 1.5
            previousDate = pair.Key
            Dim averageTemperature As Double? = Nothing
            ' Temperature is the mean of the day's samples, for example 1500 / 24 = 62.5. A day
            ' with no samples adds no temperature point.
            If day.TemperatureCount > 0 Then averageTemperature = day.TemperatureSumF / day.TemperatureCount
            AddPoint(data.Temperature, x, averageTemperature, afterGap)
            AddPoint(data.Humidity, x, Middle(day.HumidityHigh, day.HumidityLow), afterGap)
            AddPoint(data.Pressure, x, Middle(day.PressureHighMillibars, day.PressureLowMillibars), afterGap)
            AddPoint(data.Wind, x, day.WindMaximumMph, afterGap)
            AddPoint(data.Gust, x, day.GustMaximumMph, afterGap)
            AddPoint(data.Rain, x, day.RainInches, afterGap)
            ' Counts as partial any day dated today or later in local time. It also counts a day
            ' whose longest gap exceeds 120 minutes and whose first reading came at 02:00 or
            ' later, or whose last came before 22:00.
            If pair.Key >= nowUtc.ToLocalTime().Date OrElse
                (day.LongestGapMinutes > 120 AndAlso (day.FirstReadingUtc.ToLocalTime().Hour >= 2 OrElse day.LastReadingUtc.ToLocalTime().Hour < 22)) Then
                data.PartialDayCount += 1
            End If
        Next
        Dim sortedDays = withDates.Select(Function(p) p.Value).ToList()
        data.TemperatureHighF = sortedDays.Max(Function(d) d.TemperatureHighF)
        data.TemperatureLowF = sortedDays.Min(Function(d) d.TemperatureLowF)
        data.HumidityHigh = sortedDays.Max(Function(d) d.HumidityHigh)
        data.HumidityLow = sortedDays.Min(Function(d) d.HumidityLow)
        data.PressureHighMillibars = sortedDays.Max(Function(d) d.PressureHighMillibars)
        data.PressureLowMillibars = sortedDays.Min(Function(d) d.PressureLowMillibars)
        data.WindMaximumMph = sortedDays.Max(Function(d) d.WindMaximumMph)
        data.GustMaximumMph = sortedDays.Max(Function(d) d.GustMaximumMph)
        Return data
    End Function

    ''' <summary>
    ''' Compares the newest pressure reading with the one nearest to 3 hours earlier. It reports
    ''' Steady below a 1 mb change, otherwise Rising or Falling.
    ''' </summary>
    Friend Shared Function GetPressureTrend(readings As IList(Of LocalWeatherReading), nowUtc As Date) As String
        Dim pressureReadings = readings.Where(Function(r) r.PressureMillibars.HasValue).ToList()
        If pressureReadings.Count < 2 Then Return "Not enough data"
        ' The newest reading is taken as the last in list order, not by searching timestamps.
        Dim latest = pressureReadings(pressureReadings.Count - 1)
        ' If the newest pressure is more than an hour old, the trend would not describe current
        ' conditions, so none is given.
        If (nowUtc - latest.FileModifiedUtc).TotalHours > 1 Then Return "Not enough data"
        Dim targetUtc = latest.FileModifiedUtc.AddHours(-PressureTrendHours)
        Dim older = pressureReadings.OrderBy(Function(r) Math.Abs((r.FileModifiedUtc - targetUtc).TotalMinutes)).First()
        ' If the nearest reading to the 3-hour mark is more than an hour away from it, the
        ' comparison span would be unreliable. For example, with the latest at 12:00 the target is
        ' 09:00, and readings before 08:00 or after 10:00 are rejected.
        If Math.Abs((older.FileModifiedUtc - targetUtc).TotalHours) > 1 Then Return "Not enough data"
        Dim change = latest.PressureMillibars.Value - older.PressureMillibars.Value
        ' For example, 1013.5 against 1012.8 is a 0.7 change, so Steady. 1014.2 against 1012.8 is
        ' 1.4, so Rising.
        If Math.Abs(change) < SteadyPressureMillibars Then Return "Steady"
        Return If(change > 0, "Rising", "Falling")
    End Function

    Private Shared Function Middle(high As Double?, low As Double?) As Double?
        ' A midpoint needs both ends, so a missing high or low leaves that day without a point.
        If Not high.HasValue OrElse Not low.HasValue Then Return Nothing
        Return (high.Value + low.Value) / 2
    End Function

    Private Shared Sub AddPoint(line As List(Of WeatherPoint), x As Double, value As Double?, isAfterGap As Boolean)
        If value.HasValue Then line.Add(New WeatherPoint With {.X = x, .Value = value.Value, .IsAfterGap = isAfterGap})
    End Sub

    ''' <summary>
    ''' Averages readings that fall in the same one of 300 columns into one point. X is the mean
    ''' position of those readings, not the column centre.
    ''' </summary>
    Private Shared Sub AddLine(line As List(Of WeatherPoint), readings As List(Of LocalWeatherReading), startUtc As Date, length As TimeSpan, gap As TimeSpan, selector As Func(Of LocalWeatherReading, Double?))
        Dim currentColumn As Integer = -1
        Dim totalValue As Double = 0
        Dim totalPosition As Double = 0
        Dim count As Integer = 0
        Dim lastUtc As Date = Nothing
        Dim isAfterGap As Boolean = False
        Dim currentLineIsAfterGap As Boolean = False
        For Each reading In readings
            Dim value = selector(reading)
            ' Readings lacking this value are skipped and do not update lastUtc. Gaps are
            ' therefore judged per line, so missing rain leaves the temperature line unbroken.
            If Not value.HasValue Then Continue For
            Dim proportion = (reading.FileModifiedUtc - startUtc).TotalSeconds / length.TotalSeconds
            ' For example, a reading 6 hours into a 24-hour window has proportion 0.25 and lands
            ' in column 75.
            Dim column = CInt(Math.Floor(proportion * GraphPoints))
            isAfterGap = lastUtc <> Nothing AndAlso (reading.FileModifiedUtc - lastUtc) > gap
            lastUtc = reading.FileModifiedUtc
            ' A time gap forces a new point even within the same column, so the line breaks before
            ' the late reading.
            If column <> currentColumn OrElse isAfterGap Then
                If count > 0 Then line.Add(New WeatherPoint With {.X = totalPosition / count, .Value = totalValue / count, .IsAfterGap = currentLineIsAfterGap})
                currentColumn = column
                totalValue = 0
                totalPosition = 0
                count = 0
                ' The gap flag belongs to the new group being started, not to the group just
                ' flushed.
                currentLineIsAfterGap = isAfterGap
            End If
            totalValue += value.Value
            totalPosition += proportion
            count += 1
        Next
        ' Flushes the last partly filled column, which the loop only emits when a later reading
        ' moves on.
        If count > 0 Then line.Add(New WeatherPoint With {.X = totalPosition / count, .Value = totalValue / count, .IsAfterGap = currentLineIsAfterGap})
    End Sub
End Class
