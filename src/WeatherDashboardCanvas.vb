Option Infer Off
Option Strict On

Imports System.Globalization

''' <summary>A grid of weather tiles, each with the current reading and a graph of its history.</summary>
Public Class WeatherDashboardCanvas
    Inherits Control

    ''' <summary>
    ''' The margin and gap figures in OnPaint (8 px outer margin, 8 px TileGap) add up to the 32
    ''' px and 24 px that are taken off the client size before it is split into three columns
    ''' and two rows.
    ''' </summary>
    Private Const Columns As Integer = 3
    Private Const Rows As Integer = 2
    Private Const TileGap As Integer = 8
    Private Const TickLength As Single = 4.0F
    ''' <summary>
    ''' The graph area always reserves room for this many detail rows, even when a tile has
    ''' fewer details, so graphs in the same row start at the same height; any details past this
    ''' count are not drawn.
    ''' </summary>
    Private Const DetailLines As Integer = 2
    ''' <summary>
    ''' Every graph measures this fixed text instead of its own labels, so all graphs get the
    ''' same left margin for their value labels.
    ''' </summary>
    Private Const WidestScaleLabel As String = "100 km/h"
    Private Const NoValue As String = "--"
    Private Const KilometersPerMile As Double = 1.609344
    Private Const MillimetersPerInch As Double = 25.4

    Private Shared ReadOnly ClrBack As Color = Color.FromArgb(26, 30, 36)
    Private Shared ReadOnly ClrTile As Color = Color.FromArgb(45, 62, 80)
    Private Shared ReadOnly ClrText As Color = Color.FromArgb(232, 244, 253)
    Private Shared ReadOnly ClrMuted As Color = Color.FromArgb(122, 154, 181)
    Private Shared ReadOnly ClrAccent As Color = Color.FromArgb(56, 188, 212)
    Private Shared ReadOnly ClrHumidity As Color = Color.FromArgb(66, 165, 245)
    Private Shared ReadOnly ClrPressure As Color = Color.FromArgb(102, 187, 106)
    Private Shared ReadOnly ClrFeels As Color = Color.FromArgb(255, 160, 0)

    ''' <summary>The newest reading, for the current figure on each tile.</summary>
    Friend Property Reading As LocalWeatherReading

    ''' <summary>The history each tile's graph shows.</summary>
    Friend Property Data As WeatherDashboardData

    ''' <summary>Works in metric units instead of imperial.</summary>
    Friend Property IsMetric As Boolean

    ''' <summary>Shows the readings as out of date.</summary>
    Friend Property IsStale As Boolean

    ''' <summary>
    ''' User painting with optimized double buffering avoids flicker, and ResizeRedraw repaints
    ''' the whole control on every resize, since the tile sizes depend on the client size.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        BackColor = ClrBack
    End Sub

    ''' <summary>
    ''' Lays out the six tiles in a 3 by 2 grid, builds fonts scaled to the tile size, and hands
    ''' each tile to DrawTile inside its own clip.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Try
            Dim g As Graphics = e.Graphics
            g.Clear(ClrBack)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            ' For example, an 800 by 400 client gives tiles of (800 - 32) / 3 = 256 by (400 -
            ' 24) / 2 = 188 px.
            Dim tileWidth As Single = (ClientSize.Width - 32.0F) / Columns
            Dim tileHeight As Single = (ClientSize.Height - 24.0F) / Rows
            ' Below 40 px in either direction nothing but the cleared background is drawn.
            If tileWidth < 40.0F Or tileHeight < 40.0F Then Return

            ' One shared size unit keeps the text within both dimensions; for a 256 by 188
            ' tile, 256 / 17 ≈ 15.1 and 188 / 15 ≈ 12.5, so unit is 12.5 and the value font is
            ' about 28.8 px.
            Dim unit As Single = Math.Min(tileWidth / 17.0F, tileHeight / 15.0F)
            Using titleFont As New Font("Segoe UI", unit * 1.1F, FontStyle.Bold, GraphicsUnit.Pixel)
                Using valueFont As New Font("Segoe UI", unit * 2.3F, FontStyle.Bold, GraphicsUnit.Pixel)
                    Using detailFont As New Font("Segoe UI", unit, FontStyle.Regular, GraphicsUnit.Pixel)
                        Using smallFont As New Font("Segoe UI", unit * 0.8F, FontStyle.Regular, GraphicsUnit.Pixel)
                            For index As Integer = 0 To 5
                                ' Column is index Mod 3 and row is index \ 3, so index 4 lands
                                ' in the middle column of the second row.
                                Dim tile As New RectangleF(8.0F + (index Mod Columns) * (tileWidth + TileGap),
                                                           8.0F + (index \ Columns) * (tileHeight + TileGap),
                                                           tileWidth, tileHeight)

                                Using tileBrush As New SolidBrush(ClrTile)
                                    g.FillRectangle(tileBrush, tile)
                                End Using

                                ' Clipping to the tile keeps long text and graph lines inside
                                ' it, and restoring the saved state removes the clip before
                                ' the next tile is drawn.
                                Dim saved As Drawing2D.GraphicsState = g.Save()
                                g.SetClip(tile)
                                DrawTile(g, index, tile, unit, titleFont, valueFont, detailFont, smallFont)
                                g.Restore(saved)
                            Next
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure while painting is passed to Log and the rest of that frame is
            ' skipped; the next paint tries again.
            Log("!!WeatherDashboardCanvas.OnPaint: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the title, icon, value, details, graph series and axis settings by tile index,
    ''' then draws them in one shared layout: title beside the icon, value below, up to
    ''' DetailLines details, and the graph filling the rest.
    ''' </summary>
    Private Sub DrawTile(ByVal g As Graphics, ByVal index As Integer, ByVal tile As RectangleF, ByVal unit As Single, ByVal titleFont As Font, ByVal valueFont As Font, ByVal detailFont As Font, ByVal smallFont As Font)
        Dim inset As Single = unit * 0.7F
        Dim icon As New RectangleF(tile.X + inset, tile.Y + inset * 0.7F, unit * 2.0F, unit * 2.0F)

        Dim title As String = ""
        ' Tiles keep this placeholder as their value whenever the current reading, or the
        ' field they need from it, is missing.
        Dim value As String = NoValue
        Dim valueColor As Color = ClrText
        Dim details As New List(Of String)
        Dim graphs As New List(Of Series)
        ' Each tile replaces this default axis formatter so its labels match the units of its
        ' value text.
        Dim formatYAxis As Func(Of Double, String) = Function(v) v.ToString("0", CultureInfo.CurrentCulture)
        Dim isBars As Boolean = False
        ' Smallest y-range the graph may show, in the stored units of the data (°F, mph,
        ' millibars, percent or inches), so nearly flat data is not stretched into noise.
        Dim minimumSpan As Double = 1
        Dim caption As String = ""

        Dim current As LocalWeatherReading = Me.Reading
        Dim history As WeatherDashboardData = Me.Data
        ' The All range switches some captions, and rain changes from hourly to daily totals.
        Dim isAllRange As Boolean = (history IsNot Nothing AndAlso history.Range = WeatherDashboardRange.All)

        Select Case index
            Case 0
                title = "Temperature"
                Dim currentTemperature As Double? = If(current IsNot Nothing, current.TemperatureF, CType(Nothing, Double?))
                ' With no temperature the icon is drawn muted; otherwise the icon and value
                ' share the colour of the temperature band.
                Dim tileColor As Color = TemperatureColor(currentTemperature)
                WeatherDashboardIcons.Thermometer(g, icon, tileColor)
                If currentTemperature.HasValue Then
                    value = Temperature(currentTemperature)
                    valueColor = tileColor
                End If
                If history IsNot Nothing Then
                    details.Add("High " & Temperature(history.TemperatureHighF) & "   Low " & Temperature(history.TemperatureLowF))
                    If isAllRange Then caption = "daily average"
                    graphs.Add(New Series() With {.Points = history.Temperature, .LineColor = ClrFeels})
                End If
                ' Graph values are stored in °F, so the axis labels go through the same metric
                ' conversion as the value text.
                formatYAxis = Function(v) Temperature(v)
                minimumSpan = 4

            Case 1
                title = "Wind"
                WeatherDashboardIcons.WindStreams(g, icon)
                If current IsNot Nothing AndAlso current.WindSpeedMph IsNot Nothing Then value = Speed(current.WindSpeedMph)
                If current IsNot Nothing Then
                    ' Gust is always listed, as the placeholder when missing, while the
                    ' direction part is only added when a direction is known, as a cardinal
                    ' point plus degrees.
                    details.Add("Gust " & Speed(current.GustMph) & If(current.WindDirection Is Nothing, "", "   from " & Cardinal(current.WindDirection.Value) & " " & current.WindDirection.Value & "°"))
                End If
                If history IsNot Nothing Then
                    details.Add("Max " & Speed(history.WindMaximumMph) & "   Max gust " & Speed(history.GustMaximumMph))
                    ' Gust is added before wind, so the wind line is drawn last and sits on
                    ' top where the two overlap.
                    graphs.Add(New Series() With {.Points = history.Gust, .LineColor = ClrMuted})
                    graphs.Add(New Series() With {.Points = history.Wind, .LineColor = ClrAccent})
                End If
                formatYAxis = Function(v) Speed(v)
                minimumSpan = 5
                ' The compass fills a square of 3.9 units in the tile's top-right corner and
                ' is drawn even with no reading, as an empty ring with its N mark.
                DrawCompass(g, New RectangleF(tile.Right - inset - unit * 3.9F, tile.Y + inset * 0.7F, unit * 3.9F, unit * 3.9F),
                            If(current IsNot Nothing, current.WindDirection, CType(Nothing, Integer?)), smallFont)

            Case 2
                title = "Pressure"
                WeatherDashboardIcons.Gauge(g, icon)
                If current IsNot Nothing AndAlso current.PressureMillibars IsNot Nothing Then
                    ' Pressure is never converted by IsMetric and is always shown in
                    ' millibars.
                    value = Pressure(current.PressureMillibars) & " mBar"
                End If
                If history IsNot Nothing Then
                    ' Only the three known trend strings get an arrow symbol; any other text
                    ' is shown lowercased after "Trend:" instead.
                    Dim trendSymbol As String = If(history.PressureTrend = "Rising", "▲ ", If(history.PressureTrend = "Falling", "▼ ", If(history.PressureTrend = "Steady", "► ", "")))
                    details.Add(If(trendSymbol = "", "Trend: " & history.PressureTrend.ToLowerInvariant, trendSymbol & history.PressureTrend & " (3 hours)"))
                    details.Add("High " & Pressure(history.PressureHighMillibars) & "   Low " & Pressure(history.PressureLowMillibars))
                    graphs.Add(New Series() With {.Points = history.Pressure, .LineColor = ClrPressure})
                End If
                formatYAxis = Function(v) v.ToString("0", CultureInfo.CurrentCulture)
                minimumSpan = 4

            Case 3
                title = "Humidity"
                WeatherDashboardIcons.Droplet(g, icon)
                If current IsNot Nothing AndAlso current.HumidityPercent IsNot Nothing Then value = current.HumidityPercent.Value & "%"
                If current IsNot Nothing Then
                    ' Both inputs are widened to Double?, with Nothing kept as Nothing, and
                    ' the dew point comes back in °F so Temperature can convert it.
                    Dim dewPoint As Double? = WeatherCalculations.DewPointF(
                        If(current.TemperatureF Is Nothing, CType(Nothing, Double?), CDbl(current.TemperatureF.Value)),
                        If(current.HumidityPercent Is Nothing, CType(Nothing, Double?), CDbl(current.HumidityPercent.Value)))
                    details.Add("Dew point " & Temperature(dewPoint) & " (calculated)")
                End If
                If history IsNot Nothing Then
                    details.Add("High " & Percent(history.HumidityHigh) & "   Low " & Percent(history.HumidityLow))
                    graphs.Add(New Series() With {.Points = history.Humidity, .LineColor = ClrHumidity})
                End If
                formatYAxis = Function(v) v.ToString("0", CultureInfo.CurrentCulture) & "%"
                minimumSpan = 10

            Case 4
                title = "Rain"
                WeatherDashboardIcons.RainCloud(g, icon)
                If current IsNot Nothing AndAlso current.RainSinceMidnightInches IsNot Nothing Then
                    value = Rain(current.RainSinceMidnightInches)
                End If
                ' The first detail names the period of the value above it, so it is added even
                ' when there is no reading; the 24-hour total is appended only when present.
                details.Add("Since midnight" & If(current Is Nothing OrElse current.Rain24HoursInches Is Nothing, "", "   24 h " & Rain(current.Rain24HoursInches)))
                If current IsNot Nothing Then details.Add("Last hour " & Rain(current.RainLastHourInches) & If(current.SnowInches Is Nothing, "", "   Snow " & Rain(current.SnowInches)))
                If history IsNot Nothing Then
                    graphs.Add(New Series() With {.Points = history.Rain, .LineColor = ClrHumidity})
                    caption = If(isAllRange, "daily totals", "hourly rain")
                End If
                formatYAxis = Function(v) Rain(v)
                ' Bars fix the bottom of the scale at zero, so a light shower is not drawn as
                ' a tall bar.
                isBars = True
                ' 0.1 inch is the smallest top of the rain scale, so a dry period still shows
                ' a usable axis.
                minimumSpan = 0.1

            Case Else
                title = "Feels like"
                WeatherDashboardIcons.Sun(g, icon)
                If current IsNot Nothing Then
                    ' The feels-like figure comes back in °F; when it is missing the value
                    ' stays as the placeholder but the explanation detail is still listed.
                    Dim feelsLike As Double? = WeatherCalculations.FeelsLikeF(
                        If(current.TemperatureF Is Nothing, CType(Nothing, Double?), CDbl(current.TemperatureF.Value)),
                        If(current.HumidityPercent Is Nothing, CType(Nothing, Double?), CDbl(current.HumidityPercent.Value)),
                        If(current.WindSpeedMph Is Nothing, CType(Nothing, Double?), CDbl(current.WindSpeedMph.Value)))
                    If feelsLike.HasValue Then
                        value = Temperature(feelsLike)
                        valueColor = TemperatureColor(feelsLike)
                    End If
                    details.Add("Calculated, with wind and humidity")
                    If current.SolarRadiation IsNot Nothing Then details.Add("Solar radiation " & current.SolarRadiation.Value & " W/m²")
                End If
                If history IsNot Nothing Then
                    ' This exact caption also makes DrawGraph show it as the empty-graph
                    ' message instead of the usual "no history" text.
                    If isAllRange Then caption = "30 days or less"
                    graphs.Add(New Series() With {.Points = history.FeelsLike, .LineColor = ClrFeels})
                End If
                formatYAxis = Function(v) Temperature(v)
                minimumSpan = 4
        End Select

        ' Out-of-date readings override any band colour chosen above, so the main figure of
        ' every tile is greyed.
        If IsStale Then valueColor = ClrMuted

        Using titleBrush As New SolidBrush(ClrText)
            Using mutedBrush As New SolidBrush(ClrMuted)
                Using valueBrush As New SolidBrush(valueColor)
                    ' The title is centred vertically against the icon and starts just to its
                    ' right.
                    g.DrawString(title, titleFont, titleBrush, icon.Right + inset * 0.6F, icon.Y + (icon.Height - titleFont.Height) / 2.0F)

                    Dim detailTop As Single = icon.Bottom + inset * 0.2F
                    g.DrawString(value, valueFont, valueBrush, tile.X + inset * 0.5F, detailTop)
                    ' Details start right below the value text, one detail-font line each.
                    detailTop += valueFont.Height
                    For line As Integer = 0 To Math.Min(details.Count, DetailLines) - 1
                        g.DrawString(details(line), detailFont, mutedBrush, tile.X + inset * 0.7F, detailTop + line * detailFont.Height)
                    Next

                    ' The top skips DetailLines full rows of details whether or not they were
                    ' drawn, and the bottom leaves one small-font line below the graph for the
                    ' time labels.
                    Dim graphArea As RectangleF = RectangleF.FromLTRB(tile.X + inset, detailTop + DetailLines * detailFont.Height + inset * 1.1F, tile.Right - inset, tile.Bottom - inset * 0.5F - smallFont.Height)

                    ' Graphs are left out when there is no history, no series, or less than
                    ' two units of height to draw in.
                    If history IsNot Nothing AndAlso graphs.Count > 0 AndAlso graphArea.Height > unit * 2.0F Then
                        DrawGraph(g, graphArea, graphs, isBars, minimumSpan, formatYAxis, caption, history, smallFont, mutedBrush)
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' All series of a tile share one y-scale taken from their combined values, and their
    ''' points are drawn in order, with a time grid that depends on the history's range.
    ''' </summary>
    Private Sub DrawGraph(ByVal g As Graphics, ByVal area As RectangleF, ByVal graphs As List(Of Series), ByVal isBars As Boolean, ByVal minimumSpan As Double, ByVal axis As Func(Of Double, String), ByVal caption As String, ByVal d As WeatherDashboardData, ByVal labelFont As Font, ByVal mutedBrush As Brush)
        Dim plot As RectangleF
        Dim minimum, maximum As Double
        Dim values As List(Of Double) = graphs.SelectMany(Function(s) s.Points).Select(Function(p) p.Value).ToList()
        Dim empty As Boolean = (values.Count = 0)

        ' An empty graph starts as the range 0 to 0, which the minimum-span step below widens,
        ' so the later division by maximum - minimum never divides by zero.
        minimum = If(isBars OrElse empty, 0, values.Min())
        maximum = If(empty, 0, values.Max())

        ' Example for lines: values from 70 to 71 with a minimum span of 4 are centred at 70.5
        ' and widened to 68.5 to 72.5. Bars keep zero at the bottom and only raise the top, so
        ' a peak of 0.05 inch gives a scale of 0 to 0.1.
        If maximum - minimum < minimumSpan Then
            If isBars Then
                maximum = minimum + minimumSpan
            Else
                Dim centre As Double = (maximum + minimum) / 2.0
                minimum = centre - minimumSpan / 2.0
                maximum = centre + minimumSpan / 2.0
            End If
        End If

        Dim average As Double = (minimum + maximum) / 2.0

        Dim labelWidth As Single = g.MeasureString(WidestScaleLabel, labelFont).Width + TickLength

        ' The plot leaves the label column on the left and TickLength at the bottom for the
        ' time ticks.
        plot = RectangleF.FromLTRB(area.Left + labelWidth, area.Top + 2, area.Right - 1, area.Bottom - TickLength)

        ' The grid is drawn before the empty check, so an empty graph still shows its frame
        ' behind the message.
        DrawGridAndTicks(g, plot, GetTimeDivisions(d.Range))

        If empty Then
            Dim message As String = If(caption = "30 days or less", "Shown for " & caption, "No history in this range yet")
            Dim messageSize As SizeF = g.MeasureString(message, labelFont)
            g.DrawString(message, labelFont, mutedBrush, plot.Left + (plot.Width - messageSize.Width) / 2.0F, plot.Top + (plot.Height - messageSize.Height) / 2.0F)
            Return
        End If

        For Each plotSeries As Series In graphs
            ' X is a fraction of the width, clamped to 0..1; Y maps the value linearly, so
            ' with a scale of 68.5 to 72.5 a value of 70.5 sits halfway up.
            Dim points As PointF() = plotSeries.Points.Select(Function(p) New PointF(
                    plot.Left + CSng(Math.Max(0.0, Math.Min(1.0, p.X))) * plot.Width,
                    plot.Bottom - CSng((p.Value - minimum) / (maximum - minimum)) * plot.Height)).ToArray()

            If isBars Then
                ' Bars are at least 2 px wide, or 1/150 of the plot width when that is larger.
                Dim barWidth As Single = Math.Max(2.0F, plot.Width / 150.0F)
                Using barBrush As New SolidBrush(plotSeries.LineColor)
                    For i As Integer = 0 To points.Length - 1
                        ' Points at zero or below get no bar; each bar runs from its point
                        ' down to the plot's bottom edge.
                        If plotSeries.Points(i).Value > 0 Then g.FillRectangle(barBrush, points(i).X - barWidth / 2.0F, points(i).Y, barWidth, plot.Bottom - points(i).Y)
                    Next
                End Using
            Else
                Using linePen As New Pen(plotSeries.LineColor, 1.8F)
                    linePen.LineJoin = Drawing2D.LineJoin.Round
                    ' Splits the line wherever a point is marked as following a gap; for
                    ' example, five points with the flag on the fourth draw points 0 to 2 as
                    ' one line and points 3 to 4 as another.
                    Dim start As Integer = 0
                    ' The loop runs one step past the last point so the final open segment is
                    ' drawn too.
                    For i As Integer = 1 To points.Length
                        If i = points.Length OrElse plotSeries.Points(i).IsAfterGap Then
                            If i - start > 1 Then
                                Dim segment(i - start - 1) As PointF
                                Array.Copy(points, start, segment, 0, i - start)
                                g.DrawLines(linePen, segment)
                            ElseIf i - start = 1 Then
                                Using dot As New SolidBrush(plotSeries.LineColor)
                                    g.FillEllipse(dot, points(start).X - 1.5F, points(start).Y - 1.5F, 3.0F, 3.0F)
                                End Using
                            End If
                            start = i
                        End If
                    Next
                End Using
            End If
        Next

        Dim ticks As New List(Of Double) From {maximum, minimum}
        ' The middle value label is added only when the plot is taller than three label
        ' heights, so the three labels cannot overlap.
        If plot.Height > labelFont.Height * 3 Then ticks.Add(average)
        For Each value As Double In ticks
            Dim label As String = axis(value)
            Dim y As Single = plot.Bottom - CSng((value - minimum) / (maximum - minimum)) * plot.Height
            ' Each label is right-aligned 4 px left of the plot and centred vertically on its
            ' value.
            g.DrawString(label, labelFont, mutedBrush, plot.Left - 4 - g.MeasureString(label, labelFont).Width, y - labelFont.Height / 2.0F)
        Next

        Dim early As String
        Dim latest As String = "now"
        Select Case d.Range
            Case WeatherDashboardRange.Day : early = "24 hours ago"
            Case WeatherDashboardRange.Week : early = "7 days ago"
            Case WeatherDashboardRange.Month : early = "30 days ago"
            ' For All, the left label is the first day shown in the short date format, or
            ' empty when that date is unknown.
            Case Else : early = If(d.FirstShown Is Nothing, "", d.FirstShown.Value.ToString("d", CultureInfo.CurrentCulture)) : latest = "latest day"
        End Select
        ' The time labels go into the strip below the graph area that DrawTile left free.
        g.DrawString(early, labelFont, mutedBrush, plot.Left, area.Bottom + 1)
        Dim latestX As Single = area.Right - g.MeasureString(latest, labelFont).Width
        g.DrawString(latest, labelFont, mutedBrush, latestX, area.Bottom + 1)

        If caption <> "" Then
            Dim captionWidth As Single = g.MeasureString(caption, labelFont).Width
            Dim captionX As Single = plot.Left + (plot.Width - captionWidth) / 2.0F
            ' The caption is centred under the plot and drawn only when it clears both the
            ' left and right time labels.
            If captionX > plot.Left + g.MeasureString(early, labelFont).Width AndAlso captionX + captionWidth < latestX Then g.DrawString(caption, labelFont, mutedBrush, captionX, area.Bottom + 1)
        End If
    End Sub

    ''' <summary>
    ''' Number of vertical grid columns: seven for a week, six for a month, and four for a day
    ''' and for All.
    ''' </summary>
    Private Shared Function GetTimeDivisions(ByVal range As WeatherDashboardRange) As Integer
        Select Case range
            Case WeatherDashboardRange.Week : Return 7
            Case WeatherDashboardRange.Month : Return 6
            Case Else : Return 4
        End Select
    End Function

    ''' <summary>
    ''' Antialiasing is turned off for these thin lines and restored afterwards, so the graph
    ''' lines drawn after them are still smoothed.
    ''' </summary>
    Private Shared Sub DrawGridAndTicks(ByVal g As Graphics, ByVal plot As RectangleF, ByVal timeDivisions As Integer)
        Dim mode As Drawing2D.SmoothingMode = g.SmoothingMode
        g.SmoothingMode = Drawing2D.SmoothingMode.None
        Using gridPen As New Pen(Color.FromArgb(40, ClrMuted))
            Using tickPen As New Pen(Color.FromArgb(120, ClrMuted))
                For i As Integer = 0 To 4
                    Dim y As Single = plot.Bottom - plot.Height * i / 4.0F
                    ' The lowest row and the leftmost column get no grid line because the axis
                    ' lines drawn below cover them; each still gets its tick.
                    If i > 0 Then g.DrawLine(gridPen, plot.Left, y, plot.Right, y)
                    g.DrawLine(tickPen, plot.Left - TickLength, y, plot.Left, y)
                Next

                For i As Integer = 0 To timeDivisions
                    Dim x As Single = plot.Left + plot.Width * i / timeDivisions
                    If i > 0 Then g.DrawLine(gridPen, x, plot.Top, x, plot.Bottom)
                    g.DrawLine(tickPen, x, plot.Bottom, x, plot.Bottom + TickLength)
                Next

                g.DrawLine(tickPen, plot.Left, plot.Top, plot.Left, plot.Bottom)
                g.DrawLine(tickPen, plot.Left, plot.Bottom, plot.Right, plot.Bottom)
            End Using
        End Using
        g.SmoothingMode = mode
    End Sub

    ''' <summary>
    ''' Draws a ring with an N mark and, when a direction is known, an arrow pointing the way
    ''' the wind blows to, which is the opposite of the direction it comes from.
    ''' </summary>
    Private Sub DrawCompass(ByVal g As Graphics, ByVal area As RectangleF, ByVal direction As Integer?, ByVal labelFont As Font)
        Dim centreX As Single = area.X + area.Width / 2.0F
        Dim centreY As Single = area.Y + area.Height / 2.0F
        Dim radius As Single = area.Width / 2.0F - 1

        Using ringPen As New Pen(ClrMuted, 1.5F)
            Using northBrush As New SolidBrush(ClrMuted)
                g.DrawEllipse(ringPen, centreX - radius, centreY - radius, radius * 2, radius * 2)
                Dim northSize As SizeF = g.MeasureString("N", labelFont)
                g.DrawString("N", labelFont, northBrush, centreX - northSize.Width / 2.0F, centreY - radius + 1)
            End Using
        End Using

        If direction Is Nothing Then Return

        ' Adding 180° turns the arrow downwind; sine gives the x step and the negated cosine
        ' gives the y step, because screen y grows downward.
        Dim angle As Double = (direction.Value + 180) * Math.PI / 180.0
        Dim sine As Single = CSng(Math.Sin(angle))
        ' Example: wind from 0° gives an angle of 180°, so sine is 0 and cosine is 1, and the
        ' tip sits below the centre, pointing south.
        Dim cosine As Single = CSng(-Math.Cos(angle))

        Dim tip As New PointF(centreX + sine * radius * 0.7F, centreY + cosine * radius * 0.7F)
        Dim tail As New PointF(centreX - sine * radius * 0.45F, centreY - cosine * radius * 0.45F)
        ' The wings sit at the tail, offset at right angles to the arrow's axis by 0.28 radius
        ' on either side.
        Dim leftWing As New PointF(tail.X - cosine * radius * 0.28F, tail.Y + sine * radius * 0.28F)
        Dim rightWing As New PointF(tail.X + cosine * radius * 0.28F, tail.Y - sine * radius * 0.28F)
        ' The notch lies between the centre and the tail, so the polygon tip, wing, notch,
        ' wing draws an arrowhead with a cut-in back.
        Dim notch As New PointF(centreX - sine * radius * 0.2F, centreY - cosine * radius * 0.2F)

        Using arrowBrush As New SolidBrush(If(IsStale, ClrMuted, ClrAccent))
            g.FillPolygon(arrowBrush, {tip, leftWing, notch, rightWing})
        End Using
    End Sub

    Private Function Temperature(ByVal fahrenheit As Double?) As String
        If fahrenheit Is Nothing Then Return NoValue
        ' Example: 50 °F shown as metric is (50 - 32) × 5 / 9 = 10, shown as "10 °C".
        Dim value As Double = If(IsMetric, (fahrenheit.Value - 32.0) * 5.0 / 9.0, fahrenheit.Value)
        Return Math.Round(value).ToString("0", CultureInfo.CurrentCulture) & If(IsMetric, " °C", " °F")
    End Function

    Private Function Speed(ByVal milesPerHour As Double?) As String
        If milesPerHour Is Nothing Then Return NoValue
        ' Example: 10 mph shown as metric is 16.09, which the whole-number format shows as "16
        ' km/h".
        Dim value As Double = If(IsMetric, milesPerHour.Value * KilometersPerMile, milesPerHour.Value)
        Return value.ToString("0", CultureInfo.CurrentCulture) & If(IsMetric, " km/h", " mph")
    End Function

    Private Function Rain(ByVal inches As Double?) As String
        If inches Is Nothing Then Return NoValue
        ' Metric rain has one decimal in millimetres, imperial two decimals in inches; 0.5
        ' inch shows as "12.7 mm" or "0.50 in".
        If IsMetric Then Return (inches.Value * MillimetersPerInch).ToString("0.0", CultureInfo.CurrentCulture) & " mm"
        Return inches.Value.ToString("0.00", CultureInfo.CurrentCulture) & " in"
    End Function

    Private Shared Function Pressure(ByVal millibars As Double?) As String
        If millibars Is Nothing Then Return NoValue
        Return millibars.Value.ToString("0.0", CultureInfo.CurrentCulture)
    End Function

    Private Shared Function Percent(ByVal value As Double?) As String
        If value Is Nothing Then Return NoValue
        Return value.Value.ToString("0", CultureInfo.CurrentCulture) & "%"
    End Function

    Private Shared Function Cardinal(ByVal degrees As Integer) As String
        Dim compass As String() = {"N", "NNE", "NE", "ENE", "E", "ESE", "SE", "SSE", "S", "SSW", "SW", "WSW", "W", "WNW", "NW", "NNW"}
        ' Sixteen 22.5° sectors, with +0.5 rounding to the nearest one for degrees of 0 and
        ' above; 350° gives 15.56 + 0.5 = 16.06, floored to 16, Mod 16 = 0, so "N", and 200°
        ' gives 9, so "SSW".
        Return compass(CInt(Math.Floor((degrees Mod 360) / 22.5 + 0.5)) Mod 16)
    End Function

    ''' <summary>
    ''' The bands are always in °F whatever IsMetric says, and the first matching case wins, so
    ''' exactly 72 °F falls in the green band.
    ''' </summary>
    Private Shared Function TemperatureColor(ByVal fahrenheit As Double?) As Color
        If fahrenheit Is Nothing Then Return ClrMuted

        Select Case fahrenheit.Value
            Case Is <= 32 : Return Color.FromArgb(100, 181, 246)
            Case Is <= 55 : Return Color.FromArgb(77, 208, 225)
            Case Is <= 72 : Return Color.FromArgb(129, 199, 132)
            Case Is <= 85 : Return Color.FromArgb(255, 202, 40)
            Case Is <= 95 : Return Color.FromArgb(255, 138, 51)
            Case Else : Return Color.FromArgb(239, 83, 80)
        End Select
    End Function

    ''' <summary>
    ''' One plotted set of points and its colour; DrawGraph reads Points both for positions and
    ''' for each point's value and gap flag.
    ''' </summary>
    Private NotInheritable Class Series
        Public Points As List(Of WeatherPoint)
        Public LineColor As Color
    End Class
End Class
