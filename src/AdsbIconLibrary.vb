Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' Vector icon library for ADS-B aircraft markers. Every icon is a top-down,
''' heading-up silhouette pointing toward -Y (north when rendered at track zero).
''' Paths are built once in a normalized coordinate space and scaled per draw call,
''' so centre the icon on the aircraft's projected point and rotate by its track.
''' </summary>
Public NotInheritable Class AdsbIconLibrary
    Implements IDisposable

    ''' <summary>
    ''' Multiplies the normalized path coordinates at draw time, so the Airliner path, which
    ''' runs from y -11 to 11.8, ends up about 29.6 px tall, and the pen widths scale with it
    ''' (0.9 becomes about 1.17 px).
    ''' </summary>
    Private Const IconScale As Single = 1.3F

    'Altitude color ramp boundaries (feet) and hue stops (degrees). Low/mid/high
    'correspond to "<2,000 ft", "2,000-10,000 ft", ">10,000 ft" buckets.
    Private Const LowAltitudeFeet As Double = 2000.0
    ''' <summary>
    ''' GetAltitudeHsl hard-codes the spans between these stops (8000 = 10000 - 2000, 30000 =
    ''' 40000 - 10000) and the hue spans (120 = 140 - 20, 160 = 300 - 140), so changing any
    ''' boundary or hue here also means changing those literals, or the gradient will jump at
    ''' the boundaries.
    ''' </summary>
    Private Const MidAltitudeFeet As Double = 10000.0
    ''' <summary>
    ''' Any altitude above this gets the final hue of 300.
    ''' </summary>
    Private Const HighAltitudeFeet As Double = 40000.0
    Private Const LowAltitudeHue As Double = 20.0
    Private Const MidAltitudeHue As Double = 140.0
    Private Const HighAltitudeHue As Double = 300.0
    ''' <summary>
    ''' Applies to every airborne marker with a known altitude. The stale and MLAT adjustments
    ''' in GetFillColor are offsets from these values.
    ''' </summary>
    Private Const AirborneSaturation As Double = 85.0
    Private Const AirborneLightness As Double = 50.0
    ''' <summary>
    ''' GetFillColor compares against this with a strict greater-than, so a position exactly 15
    ''' seconds old still counts as fresh.
    ''' </summary>
    Private Const StaleAfterSeconds As Double = 15.0

    'Colors snap to this bin width and are clamped into a mild range so markers
    'stay consistent, muted, and avoid harsh pure-white / pure-black fills.
    Private Const ColorStep As Double = 5.0

    ''' <summary>
    ''' ICAO designators of rotor-wing aircraft, recognized through the reported
    ''' aircraft type before the emitter category is consulted.
    ''' </summary>
    Private Shared ReadOnly HelicopterTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "R22", "R44", "R66", "B06", "B407", "B412", "B429", "B212", "B214", "B222", "B230", "B427", "B505",
        "EC20", "EC30", "EC35", "EC45", "EC55",
        "AS50", "AS55", "AS32", "AS65",
        "S76", "S92", "S61", "S64", "S70",
        "H60", "H47", "H64", "UH1", "A109", "A119", "A139", "A149", "A169",
        "B105", "BK17", "MD52", "MD60", "H500", "H269", "EH10",
        "H125", "H135", "H145", "H160", "KMAX", "HUEY", "S58", "SK58"
    }

    ''' <summary>ICAO designators of aircraft drawn with the Heavy icon.</summary>
    Private Shared ReadOnly HeavyTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "C130", "C30J", "L100", "P3", "DC10", "MD11",
        "B742", "B744", "B748", "A388", "A343", "A346",
        "C17", "C5M", "B462", "B463", "B52", "KC10", "K35R", "B703", "E3TF", "E6"
    }

    ''' <summary>
    ''' Lazily filled by GetPath, with one path per icon class. The paths stay in normalized
    ''' coordinates and are reused on every draw, and Dispose disposes and clears them.
    ''' </summary>
    Private ReadOnly _paths As New Dictionary(Of AdsbIconClass, GraphicsPath)
    ''' <summary>
    ''' Keyed by ToArgb. HslToColor snaps every hue, saturation and lightness to 5-unit bins, so
    ''' the number of distinct marker colours, and therefore brushes, stays bounded.
    ''' </summary>
    Private ReadOnly _brushes As New Dictionary(Of Integer, SolidBrush)
    ''' <summary>
    ''' Round joins keep sharp vertices, such as the arrow tip and wing tips, from producing
    ''' long mitre spikes once the path is scaled.
    ''' </summary>
    Private ReadOnly _outlinePen As New Pen(Color.FromArgb(220, 15, 15, 15), 0.9F) With {
        .LineJoin = LineJoin.Round
    }
    ''' <summary>
    ''' Twice the normal width because DrawAircraft strokes this before filling, so the fill
    ''' hides the inner half and only the outer half shows.
    ''' </summary>
    Private ReadOnly _wideOutlinePen As New Pen(Color.FromArgb(220, 15, 15, 15), 1.8F) With {
        .LineJoin = LineJoin.Round
    }

    'Label rendering state, created once and reused for every label.
    Private ReadOnly _labelFont As New Font("Segoe UI", 8.0F, FontStyle.Bold)
    Private ReadOnly _labelBrush As New SolidBrush(Color.Black)
    Private ReadOnly _labelTagBrush As New SolidBrush(Color.FromArgb(235, 255, 255, 255))
    Private ReadOnly _labelTagPen As New Pen(Color.FromArgb(170, 70, 70, 70), 1.0F)
    ''' <summary>
    ''' The same format is used for both MeasureString and DrawString, so the measured size
    ''' matches the drawn text. GenericTypographic drops the default padding, and trailing
    ''' spaces are counted in the width.
    ''' </summary>
    Private ReadOnly _labelFormat As New StringFormat(StringFormat.GenericTypographic) With {
        .FormatFlags = StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap
    }
    ''' <summary>
    ''' Set once by Dispose. DrawAircraft and DrawLabel check it so that calls arriving after
    ''' disposal draw nothing.
    ''' </summary>
    Private _isDisposed As Boolean

    ''' <summary>
    ''' Determine the icon class from the aircraft type code first, then the
    ''' reported category. Unknown yields the plain arrow.
    ''' </summary>
    Public Shared Function Classify(aircraft As AdsbAircraft) As AdsbIconClass
        ' Discards the reason text produced by the full overload.
        Dim reason As String = Nothing
        Return Classify(aircraft, reason)
    End Function

    ''' <summary>
    ''' Determine the icon class, and a short human readable reason describing
    ''' the decision.
    ''' </summary>
    Public Shared Function Classify(aircraft As AdsbAircraft, ByRef reason As String) As AdsbIconClass
        ' A matching type code always wins over the emitter category, and helicopter types are
        ' tested before heavy types. When the type is empty or matches neither set, control
        ' falls through to the category.
        If aircraft.AircraftType.Length > 0 Then
            If HelicopterTypes.Contains(aircraft.AircraftType) Then
                reason = "from aircraft type " & aircraft.AircraftType
                Return AdsbIconClass.Helicopter
            End If
            If HeavyTypes.Contains(aircraft.AircraftType) Then
                reason = "from aircraft type " & aircraft.AircraftType
                Return AdsbIconClass.Heavy
            End If
        End If

        ' Uppercasing lets lowercase input match. For example "a3" becomes "A3", which returns
        ' Airliner with reason "from category A3".
        Dim category = aircraft.Category.ToUpperInvariant()
        ' Sets a default reason before the Select. Only the Case Else branch replaces it.
        reason = If(category.Length > 0, "from category " & category, "no category reported")
        Select Case category
            ' B4 (ultralight or hang-glider) shares the small single-engine silhouette with A1
            ' light aircraft.
            Case "A1", "B4"
                Return AdsbIconClass.SingleProp
            Case "A2"
                Return AdsbIconClass.BusinessJet
            Case "A3"
                Return AdsbIconClass.Airliner
            Case "A4", "A5"
                Return AdsbIconClass.Heavy
            ' B7 (space or trans-atmospheric) reuses the delta-wing shape of A6
            ' high-performance aircraft.
            Case "A6", "B7"
                Return AdsbIconClass.HighPerformance
            Case "A7"
                Return AdsbIconClass.Helicopter
            Case "B1"
                Return AdsbIconClass.Glider
            Case "B2"
                Return AdsbIconClass.Balloon
            ' Every C code maps to the ground rectangle, including C0 and the obstacle codes
            ' C3 to C5.
            Case "C0", "C1", "C2", "C3", "C4", "C5", "C6", "C7"
                Return AdsbIconClass.GroundVehicle
            Case Else
                'Unknown category or reserved code. Draw the plain arrow.
                If category.Length > 0 Then reason = "category " & category & " has no matching shape"
                Return AdsbIconClass.Unknown
        End Select
    End Function

    ''' <summary>Friendly name for an icon class, used for the map legend.</summary>
    Public Shared Function GetIconName(iconClass As AdsbIconClass) As String
        Select Case iconClass
            Case AdsbIconClass.Airliner
                Return "Airliner"
            Case AdsbIconClass.Heavy
                Return "Heavy jet"
            Case AdsbIconClass.BusinessJet
                Return "Business jet"
            Case AdsbIconClass.SingleProp
                Return "Light prop"
            Case AdsbIconClass.TwinProp
                Return "Twin prop"
            Case AdsbIconClass.HighPerformance
                Return "High-performance"
            Case AdsbIconClass.Glider
                Return "Glider"
            Case AdsbIconClass.Helicopter
                Return "Helicopter"
            Case AdsbIconClass.Balloon
                Return "Balloon"
            Case AdsbIconClass.GroundVehicle
                Return "Ground vehicle"
            Case Else
                Return "Unknown (arrow)"
        End Select
    End Function

    ''' <summary>Describes the given ADS-B emitter category for tooltips.</summary>
    Public Shared Function DescribeCategory(category As String) As String
        ' A null category is treated as empty, so the branches below that call
        ' category.ToUpperInvariant() are only reached with a non-empty string.
        Select Case (If(category, String.Empty)).ToUpperInvariant()
            Case ""
                Return "not reported"
            Case "A0"
                Return "A0 - no category information"
            Case "A1"
                Return "A1 - Light (under 15,500 lb)"
            Case "A2"
                Return "A2 - Small (15,500 to 75,000 lb)"
            Case "A3"
                Return "A3 - Large (75,000 to 300,000 lb)"
            Case "A4"
                Return "A4 - High vortex large (e.g. Boeing 757)"
            Case "A5"
                Return "A5 - Heavy (over 300,000 lb)"
            Case "A6"
                Return "A6 - High performance (over 400 kt)"
            Case "A7"
                Return "A7 - Rotorcraft"
            Case "B1"
                Return "B1 - Glider / sailplane"
            Case "B2"
                Return "B2 - Lighter than air"
            Case "B3"
                Return "B3 - Parachutist / skydiver"
            Case "B4"
                Return "B4 - Ultralight / hang-glider / paraglider"
            Case "B6"
                Return "B6 - Unmanned aerial vehicle"
            Case "B7"
                Return "B7 - Space / trans-atmospheric vehicle"
            Case "C1"
                Return "C1 - Surface emergency vehicle"
            Case "C2"
                Return "C2 - Surface service vehicle"
            Case "C3", "C4", "C5"
                Return category.ToUpperInvariant() & " - Obstacle"
            ' Codes without a description, such as "C0" or "B5", come back as the bare
            ' uppercased code.
            Case Else
                Return category.ToUpperInvariant()
        End Select
    End Function

    ''' <summary>False for classes drawn as non-directional silhouettes.</summary>
    Public Shared Function IsRotated(iconClass As AdsbIconClass) As Boolean
        ' Helicopters still rotate with their track because their tail boom shows the
        ' direction. Only the balloon stays upright.
        Return iconClass <> AdsbIconClass.Balloon
    End Function

    ''' <summary>
    ''' Pick the fill color. Emergency squawks 7500/7600/7700 render red (hue 0,
    ''' lightness 50). Otherwise on-ground aircraft get a dark fixed shade, airborne
    ''' altitude maps onto a hue gradient (20 up to 2,000 ft, 140 at 10,000 ft,
    ''' 300 from 40,000 ft), stale positions lose saturation and lighten
    ''' (-10S / +30L), and MLAT fixes lose saturation and darken (-10S / -10L).
    ''' </summary>
    Public Shared Function GetFillColor(aircraft As AdsbAircraft, nowUtc As DateTime) As Color
        'Emergency squawks take priority over altitude and position age.
        Select Case aircraft.Squawk
            ' Returns before the altitude, stale and MLAT rules run, so an emergency marker is
            ' never washed out. Saturation 100 is clamped to 95 in HslToColor, which gives
            ' approximately RGB (249, 6, 6).
            Case "7500", "7600", "7700"
                Return HslToColor(0, 100, AirborneLightness)
        End Select

        Dim hue As Double, saturation As Double, lightness As Double
        ' Fills hue, saturation and lightness by reference. The adjustments below are offsets
        ' applied to these values.
        GetAltitudeHsl(aircraft.AltitudeFeet, aircraft.IsOnGround, hue, saturation, lightness)

        'Wash out the color of a stale position.
        If aircraft.GetPositionAgeSeconds(nowUtc) > StaleAfterSeconds Then
            ' For an airborne marker, HSL 85/50 becomes 75/80. HslToColor clamps the result,
            ' so a ground marker at lightness 20 simply moves to 50.
            saturation -= 10.0
            lightness += 30.0
        End If

        'Show a multilateration position with a different intensity.
        If aircraft.IsMlat Then
            ' This stacks with the stale rule. A stale MLAT airborne fix ends at saturation 65
            ' and lightness 70.
            saturation -= 10.0
            lightness -= 10.0
        End If

        Return HslToColor(hue, saturation, lightness)
    End Function

    ''' <summary>
    ''' The altitude gradient color used for the marker fill, also drawn in the
    ''' config panel legend. Airborne, so stale/MLat adjustments are not applied.
    ''' </summary>
    Public Shared Function GetAltitudeColor(altitudeFeet As Integer) As Color
        Dim hue As Double, saturation As Double, lightness As Double
        ' Passing False for isOnGround and a non-null altitude means this always follows the
        ' airborne gradient, with no grey or ground shade.
        GetAltitudeHsl(altitudeFeet, False, hue, saturation, lightness)
        Return HslToColor(hue, saturation, lightness)
    End Function

    ''' <summary>Unbinned HSL for the altitude gradient, before any stale rule runs.</summary>
    Private Shared Sub GetAltitudeHsl(altitudeFeet As Integer?, isOnGround As Boolean,
                                      ByRef hue As Double, ByRef saturation As Double, ByRef lightness As Double)
        ' On-ground wins over altitude, so a ground aircraft that still reports an altitude
        ' gets this dark shade.
        If isOnGround Then
            hue = 15.0
            saturation = 80.0
            lightness = 20.0
            Return
        End If

        ' A missing altitude gives neutral grey. Saturation 0 is later clamped up to 5, so a
        ' very faint tint remains.
        If Not altitudeFeet.HasValue Then
            hue = 0
            saturation = 0
            lightness = 40.0
            Return
        End If

        saturation = AirborneSaturation
        lightness = AirborneLightness
        Dim feet = CDbl(altitudeFeet.Value)
        If feet <= LowAltitudeFeet Then
            hue = LowAltitudeHue
        ElseIf feet <= MidAltitudeFeet Then
            ' Linear from hue 20 at 2,000 ft to hue 140 at 10,000 ft. For example, 6,000 ft
            ' gives 20 + 120 × 4000 / 8000 = 80.
            hue = LowAltitudeHue + 120.0 * (feet - LowAltitudeFeet) / 8000.0
        ElseIf feet <= HighAltitudeFeet Then
            ' Linear from 140 at 10,000 ft to 300 at 40,000 ft. For example, 25,000 ft gives
            ' 140 + 160 × 15000 / 30000 = 220.
            hue = MidAltitudeHue + 160.0 * (feet - MidAltitudeFeet) / 30000.0
        Else
            hue = HighAltitudeHue
        End If
    End Sub

    ''' <summary>
    ''' Convert HSL (hue 0-359, saturation and lightness 0-100) to an ARGB color.
    ''' Binned to a 5-unit step and clamped to 5..95 so no value is ever pure white
    ''' or pure black and every marker lands on a clean, muted shade.
    ''' </summary>
    Public Shared Function HslToColor(hue As Double, saturation As Double, lightness As Double) As Color
        ' Wraps any hue, including negative values, into the range 0 up to but not including
        ' 360. For example, -30 becomes 330.
        hue = (hue Mod 360.0 + 360.0) Mod 360.0
        saturation = Math.Min(95.0, Math.Max(5.0, saturation))
        lightness = Math.Min(95.0, Math.Max(5.0, lightness))
        ' Multiplication binds tighter than Mod, so the snapped value is wrapped again. For
        ' example, 357.5 divided by 5 is 71.5, which Math.Round's default to-even rounding
        ' takes to 72, giving 360, which wraps to 0 and keeps the later sextant index below 6.
        hue = Math.Round(hue / ColorStep) * ColorStep Mod 360.0
        ' Clamping happens before snapping, so the binned result always stays between 5 and
        ' 95.
        saturation = Math.Round(saturation / ColorStep) * ColorStep
        lightness = Math.Round(lightness / ColorStep) * ColorStep

        Dim s = saturation / 100.0
        Dim l = lightness / 100.0
        ' This is the standard HSL-to-RGB conversion. c is the chroma, which is largest at
        ' lightness 50 and shrinks toward both ends. For example, saturation 85 at lightness
        ' 50 gives c = 0.85.
        Dim c = (1 - Math.Abs(2 * l - 1)) * s
        Dim h = hue / 60.0
        ' x is the secondary component within the current 60-degree sextant. For example, hue
        ' 80 gives h = 1.333 and x = c × (1 - |1.333 - 1|), which is about 0.667c.
        Dim x = c * (1 - Math.Abs(h Mod 2 - 1))
        Dim red As Double, green As Double, blue As Double
        ' Because hue is already wrapped below 360, the floor is 0 to 5. Case Else therefore
        ' only covers sextant 5 (magenta to red).
        Select Case CInt(Math.Floor(h))
            Case 0
                red = c
                green = x
                blue = 0
            Case 1
                red = x
                green = c
                blue = 0
            Case 2
                red = 0
                green = c
                blue = x
            Case 3
                red = 0
                green = x
                blue = c
            Case 4
                red = x
                green = 0
                blue = c
            Case Else
                red = c
                green = 0
                blue = x
        End Select

        ' Adds the same offset to all three channels to lift them to the requested lightness.
        ' For example, the emergency red gets match = 0.5 - 0.475 = 0.025.
        Dim match = l - c / 2
        Return Color.FromArgb(255, ToByte(red + match), ToByte(green + match), ToByte(blue + match))
    End Function

    Private Shared Function ToByte(value As Double) As Integer
        ' Scales a 0 to 1 channel to 0 to 255, rounding and clamping so that floating-point
        ' drift can never leave the byte range.
        Return CInt(Math.Min(255.0, Math.Max(0.0, Math.Round(value * 255.0))))
    End Function

    ''' <summary>
    ''' Draw an icon of the given class centered on the projected screen point,
    ''' rotated to the reported track (rotation skipped when trackDegrees is null).
    ''' </summary>
    Public Sub DrawAircraft(g As Graphics, centerX As Single, centerY As Single,
                            iconClass As AdsbIconClass, trackDegrees As Double?, fillColor As Color)
        If _isDisposed Then Return

        ' Builds the path on first use, then returns the cached path. The path itself is never
        ' transformed; only the Graphics transform changes.
        Dim path = GetPath(iconClass)
        ' Saving the graphics state lets Restore in the Finally block undo the transform and
        ' the smoothing mode, even if drawing throws, so the caller's map transform is left
        ' untouched.
        Dim state = g.Save()
        Try
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' Transforms prepend, so each point is first scaled, then rotated about the icon
            ' origin, then moved to the screen point. Reordering these calls would rotate or
            ' scale around the wrong centre.
            g.TranslateTransform(centerX, centerY)
            If trackDegrees.HasValue AndAlso IsRotated(iconClass) Then
                ' Track degrees are clockwise from north, which matches GDI+'s clockwise
                ' rotation in y-down screen space. This is why the paths point toward -Y.
                g.RotateTransform(CSng(trackDegrees.Value))
            End If
            g.ScaleTransform(IconScale, IconScale)

            If iconClass = AdsbIconClass.Helicopter OrElse iconClass = AdsbIconClass.Balloon Then
                'Multi-part silhouettes get a wide outline first, then the fill on
                'top, so the separate parts read as one solid shape.
                g.DrawPath(_wideOutlinePen, path)
                g.FillPath(GetBrush(fillColor), path)
            Else
                ' For single-polygon shapes, the outline is drawn after the fill so the full
                ' stroke sits on top of the edge.
                g.FillPath(GetBrush(fillColor), path)
                g.DrawPath(_outlinePen, path)
            End If
        Finally
            g.Restore(state)
        End Try
    End Sub


    ''' <summary>
    ''' Draws the label next to the icon: bold black text on a subtle white
    ''' tag, with text anchored so x = left edge, y = top edge.
    ''' </summary>
    Public Sub DrawLabel(g As Graphics, text As String, x As Single, y As Single)
        ' Null or empty text draws nothing, including no empty tag.
        If _isDisposed OrElse String.IsNullOrEmpty(text) Then Return

        ' These two settings are saved and restored by hand, rather than with Save/Restore,
        ' because no transform is changed here.
        Dim previousHint = g.TextRenderingHint
        Dim previousSmoothing = g.SmoothingMode
        Try
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' Measured at the origin with the typographic format, so the size is the tight
            ' bounds of the text alone, without GDI+'s default padding.
            Dim size = g.MeasureString(text, _labelFont, PointF.Empty, _labelFormat)
            ' Pads the tag 4 px on the left and right and 1.5 px on the top and bottom around
            ' the text, which starts exactly at (x, y).
            Dim tagRect = New RectangleF(x - 4.0F, y - 1.5F, size.Width + 8.0F, size.Height + 3.0F)
            Using path As New GraphicsPath()
                ' This is the arc's bounding square, so the corner radius is half of it, 4 px.
                ' Each AddArc call turns one 90-degree corner clockwise from the top-left, and
                ' the path joins the arcs with straight edges.
                Dim r = 8.0F
                path.AddArc(tagRect.X, tagRect.Y, r, r, 180.0F, 90.0F)
                path.AddArc(tagRect.Right - r, tagRect.Y, r, r, 270.0F, 90.0F)
                path.AddArc(tagRect.Right - r, tagRect.Bottom - r, r, r, 0.0F, 90.0F)
                path.AddArc(tagRect.X, tagRect.Bottom - r, r, r, 90.0F, 90.0F)
                ' Closes the figure so the left edge is joined back to the starting arc before
                ' the tag is filled and stroked.
                path.CloseFigure()
                g.FillPath(_labelTagBrush, path)
                g.DrawPath(_labelTagPen, path)
            End Using
            g.DrawString(text, _labelFont, _labelBrush, x, y, _labelFormat)
        Finally
            g.TextRenderingHint = previousHint
            g.SmoothingMode = previousSmoothing
        End Try
    End Sub

    ''' <summary>Px line height of the fixed tag label font, for vertical nudge spacing.</summary>
    Public ReadOnly Property LabelLineHeight As Integer
        Get
            ' This is Font.Height, the line spacing in pixels, not the point size of 8.
            Return _labelFont.Height
        End Get
    End Property

    Public Function GetBrush(color As Color) As SolidBrush
        ' Equal colours share a brush regardless of how the Color was constructed, because the
        ' key is the ARGB value.
        Dim key = color.ToArgb()
        Dim brush As SolidBrush = Nothing
        If Not _brushes.TryGetValue(key, brush) Then
            ' The cache owns the new brush, so callers must not dispose what GetBrush returns.
            ' Dispose releases it.
            brush = New SolidBrush(color)
            _brushes(key) = brush
        End If
        Return brush
    End Function

    Private Function GetPath(iconClass As AdsbIconClass) As GraphicsPath
        Dim path As GraphicsPath = Nothing
        If Not _paths.TryGetValue(iconClass, path) Then
            path = BuildPath(iconClass)
            _paths(iconClass) = path
        End If
        Return path
    End Function

    Private Shared Function BuildPath(iconClass As AdsbIconClass) As GraphicsPath
        ' With winding fill, overlapping sub-figures that share a direction, such as the
        ' helicopter body and rotor blades, fill as one solid shape instead of cancelling out.
        Dim path As New GraphicsPath(FillMode.Winding)

        Select Case iconClass
            Case AdsbIconClass.Airliner
                'Long body with long swept wings.
                AddSymmetric(path, {
                    P(0, -11), P(1.3, -9), P(1.5, -4), P(1.5, -1.5), P(10.5, 3),
                    P(10.5, 5.2), P(1.5, 3.5), P(1.5, 7.5), P(4.5, 10), P(4.5, 11.8), P(0, 10.8)})

            Case AdsbIconClass.Heavy
                'Very wide body and wide swept wings.
                AddSymmetric(path, {
                    P(0, -12), P(1.9, -10), P(2.1, -4), P(2.1, -2), P(12, 2.5),
                    P(12, 5), P(2.1, 4.2), P(2.1, 8.5), P(5.2, 11), P(5.2, 13), P(0, 12)})

            Case AdsbIconClass.BusinessJet
                'Short body and swept wings.
                AddSymmetric(path, {
                    P(0, -9), P(1.1, -7), P(1.2, -1), P(7.5, 3.5),
                    P(7.5, 5), P(1.2, 3.8), P(1.1, 6.5), P(3.8, 8.6), P(3.8, 10), P(0, 9.2)})

            Case AdsbIconClass.SingleProp
                'Small single engine with short, straight wings.
                AddSymmetric(path, {
                    P(0, -8), P(1.2, -6.6), P(1.3, -2.8), P(9.0, -2.8), P(9.0, 0.4),
                    P(1.3, 0.4), P(1.2, 5.4), P(3.8, 6), P(3.8, 8), P(0, 7.4)})

            Case AdsbIconClass.TwinProp
                'Broad straight wing.
                AddSymmetric(path, {
                    P(0, -9.5), P(1.4, -7.5), P(1.4, -2.2), P(11, -1.8), P(11, 1.4),
                    P(1.4, 1.2), P(1.3, 6), P(4.2, 6.8), P(4.2, 8.8), P(0, 8.2)})

            Case AdsbIconClass.HighPerformance
                'Delta wings that reach wider than the fuselage.
                AddSymmetric(path, {
                    P(0, -11), P(1, -7), P(1.1, 0), P(6.5, 7), P(6.5, 9), P(1.6, 7.5),
                    P(1.6, 9.5), P(3.2, 11), P(0, 10.2)})

            Case AdsbIconClass.Glider
                'Exaggerated extremely long straight wingspan.
                AddSymmetric(path, {
                    P(0, -6.5), P(0.9, -5.3), P(1, -1), P(12, -0.4), P(12, 1.3),
                    P(1, 1.5), P(0.9, 6), P(3.2, 7), P(3.2, 8.3), P(0, 7.8)})

            Case AdsbIconClass.GroundVehicle
                'Small upright rectangle.
                AddSymmetric(path, {
                    P(0, -4), P(2, -4), P(2, 4), P(0, 4)})

            Case AdsbIconClass.Helicopter
                'Body, tail boom and tail rotor, with two crossed main rotor blades.
                path.AddEllipse(-2.9F, -4.6F, 5.8F, 7.2F)
                ' The tail boom starts inside the body ellipse, which ends at y 2.6, so the
                ' two overlap and fill together.
                path.AddRectangle(New RectangleF(-0.7F, 1.8F, 1.4F, 8.7F))
                path.AddRectangle(New RectangleF(-2.4F, 9.6F, 4.8F, 1.3F))
                ' The two blades cross at 45 and -45 degrees through (0, -1), forming an X
                ' over the body. Each is 21 units long, about 27 px after scaling.
                AddRotatedCapsule(path, 0.0F, -1.0F, 21.0F, 1.3F, 45.0F)
                AddRotatedCapsule(path, 0.0F, -1.0F, 21.0F, 1.3F, -45.0F)

            Case AdsbIconClass.Balloon
                'Round envelope over a rectangular basket.
                path.AddEllipse(-4.8F, -6.3F, 9.6F, 9.6F)
                path.AddRectangle(New RectangleF(-1.2F, 2.2F, 2.4F, 3.6F))

            Case Else
                'Plain arrow for unknown or reserved types.
                AddSymmetric(path, {
                    P(0, -8), P(5.5, 7), P(0, 3.5)})
        End Select

        Return path
    End Function

    ''' <summary>
    ''' Add a rotor blade as a closed rounded capsule of length by width,
    ''' centered on the given point and rotated by the given angle.
    ''' </summary>
    Private Shared Sub AddRotatedCapsule(path As GraphicsPath, centerX As Single, centerY As Single,
                                         length As Single, width As Single, angleDegrees As Single)
        ' The angle is measured in screen space with y downward, so a positive angle turns the
        ' capsule clockwise.
        Dim radians = angleDegrees * Math.PI / 180.0
        Dim cos = CSng(Math.Cos(radians))
        Dim sin = CSng(Math.Sin(radians))
        Dim radius = width / 2.0F
        ' This is half the length of the flat section between the two round ends. For a 21 by
        ' 1.3 blade it is 10.5 - 0.65 = 9.85.
        Dim straight = length / 2.0F - radius
        Dim local As New List(Of PointF)
        ' Nine points sweep -90 to 90 degrees around the right end cap, centred at +straight
        ' on the local x axis.
        For i = 0 To 8
            Dim angle = (-90.0 + 180.0 * i / 8.0) * Math.PI / 180.0
            local.Add(New PointF(straight + radius * CSng(Math.Cos(angle)), radius * CSng(Math.Sin(angle))))
        Next
        ' Nine more points sweep 90 to 270 degrees around the left end cap, continuing in the
        ' same direction, so the 18 points form one closed outline.
        For i = 0 To 8
            Dim angle = (90.0 + 180.0 * i / 8.0) * Math.PI / 180.0
            local.Add(New PointF(-straight + radius * CSng(Math.Cos(angle)), radius * CSng(Math.Sin(angle))))
        Next

        Dim points(local.Count - 1) As PointF
        For i = 0 To local.Count - 1
            Dim x = local(i).X
            Dim y = local(i).Y
            ' Applies the standard 2D rotation to each local point and then offsets it to the
            ' capsule centre.
            points(i) = New PointF(centerX + x * cos - y * sin, centerY + x * sin + y * cos)
        Next
        path.AddPolygon(points)
    End Sub

    Private Shared Function P(x As Single, y As Single) As PointF
        Return New PointF(x, y)
    End Function

    ''' <summary>
    ''' Build a left/right mirrored silhouette from the right half points,
    ''' traversed clockwise around the right side of the aircraft.
    ''' </summary>
    Private Shared Sub AddSymmetric(path As GraphicsPath, rightHalf As PointF())
        Dim points As New List(Of PointF)(rightHalf)
        ' Starting at Length - 2 and stopping at 1 skips the first and last points, which lie
        ' on the centreline, so they are not duplicated. For example, Airliner's 11 points
        ' become a 20-point polygon.
        For i = rightHalf.Length - 2 To 1 Step -1
            points.Add(New PointF(-rightHalf(i).X, rightHalf(i).Y))
        Next
        path.AddPolygon(points.ToArray())
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Returns early on a second call, so Dispose can safely be called more than once.
        If _isDisposed Then Return
        _isDisposed = True
        For Each path In _paths.Values
            path.Dispose()
        Next
        ' Clearing the caches means no disposed path or brush remains reachable through
        ' GetPath or GetBrush afterwards.
        _paths.Clear()
        For Each brush In _brushes.Values
            brush.Dispose()
        Next
        _brushes.Clear()
        _outlinePen.Dispose()
        _wideOutlinePen.Dispose()
        _labelFont.Dispose()
        _labelBrush.Dispose()
        _labelTagBrush.Dispose()
        _labelTagPen.Dispose()
        _labelFormat.Dispose()
    End Sub
End Class
