Imports System.Drawing.Drawing2D

''' <summary>GDI+ icons for the Dashboard cards.</summary>
Friend NotInheritable Class WeatherDashboardIcons

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so every icon is drawn
    ''' through a Shared method that takes the target Graphics.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <param name="mercury">Fill color for the thermometer bulb and column
    ''' (the feels-like color); the glass stays a fixed pale blue.</param>
    Friend Shared Sub Thermometer(g As Graphics, area As RectangleF, mercury As Color)
        ' Only the area's width is read, so the icon is laid out as a w-by-w square from the
        ' top-left corner; for example, the bulb's bottom lands at Y + 0.52w + 0.48w = Y + w,
        ' whatever the area's height.
        Dim w = area.Width
        Dim thermometerX = area.X + w * 0.38F  ' stem left edge
        Dim glass = Color.FromArgb(232, 244, 253)
        Using glassBrush As New SolidBrush(glass), mercuryBrush As New SolidBrush(mercury)
            ' Glass outline only (no black stroke); the fill blends with the pale
            ' card icon tile to read as a clean outline.
            g.FillEllipse(glassBrush, thermometerX, area.Y, w * 0.24F, w * 0.24F)          ' stem top
            ' The body starts at the cap's centre line (0.12w), so only the top half of the cap
            ' ellipse shows as a rounded end; the body runs down to 0.70w and overlaps the bulb,
            ' which starts at 0.52w.
            g.FillRectangle(glassBrush, thermometerX, area.Y + w * 0.12F, w * 0.24F, w * 0.58F) ' stem body
            g.FillEllipse(glassBrush, area.X + w * 0.26F, area.Y + w * 0.52F, w * 0.48F, w * 0.48F) ' bulb
            ' Mercury inside, colored by the feels-like temperature.
            g.FillEllipse(mercuryBrush, area.X + w * 0.33F, area.Y + w * 0.59F, w * 0.34F, w * 0.34F) ' bulb fill
            ' The mercury is filled after the glass so it paints over it; the column spans 0.45w
            ' to 0.55w, centred in the 0.38w to 0.62w stem, and runs into the bulb fill.
            g.FillRectangle(mercuryBrush, area.X + w * 0.45F, area.Y + w * 0.3F, w * 0.1F, w * 0.4F)  ' stem fill
        End Using
    End Sub

    Friend Shared Sub WindStreams(g As Graphics, area As RectangleF)
        Dim w = area.Width
        ' The stroke width never drops below 1.5; at w = 10, w * 0.09 is 0.9, so 1.5 is used.
        Using p As New Pen(Color.FromArgb(56, 188, 212), Math.Max(1.5F, w * 0.09F))
            p.StartCap = LineCap.Round
            p.EndCap = LineCap.Round
            ' Three flowing wind streams, each with a trailing gust swirl.
            g.DrawLine(p, area.X, area.Y + w * 0.3F, area.X + w * 0.62F, area.Y + w * 0.3F)
            ' GDI+ measures angles clockwise from the right because y points down. Starting at 180
            ' and sweeping 270 curls over the top and ends at the ellipse's bottom point (0.63w,
            ' 0.30w), next to the line end at 0.62w.
            g.DrawArc(p, area.X + w * 0.5F, area.Y + w * 0.06F, w * 0.26F, w * 0.24F, 180, 270)
            g.DrawLine(p, area.X, area.Y + w * 0.55F, area.X + w * 0.85F, area.Y + w * 0.55F)
            g.DrawArc(p, area.X + w * 0.72F, area.Y + w * 0.31F, w * 0.26F, w * 0.24F, 180, 270)
            g.DrawLine(p, area.X + w * 0.1F, area.Y + w * 0.8F, area.X + w * 0.55F, area.Y + w * 0.8F)
            ' Starting at 270 (the top point, 0.55w, 0.8w, exactly where the third line ends), the
            ' swirl curls downward and ends on the ellipse's left side.
            g.DrawArc(p, area.X + w * 0.43F, area.Y + w * 0.8F, w * 0.24F, w * 0.18F, 270, 270)
        End Using
    End Sub

    Friend Shared Sub Gauge(g As Graphics, area As RectangleF)
        Dim w = area.Width
        Dim arcRect = New RectangleF(area.X + w * 0.06F, area.Y + w * 0.12F, w * 0.88F, w * 0.88F)
        ' Air-quality gauge: a thick three-zone band (poor / moderate / good) with
        ' the reading needle pointing up and to the right.
        Using bad As New Pen(Color.FromArgb(205, 100, 88), w * 0.13F),
              warn As New Pen(Color.FromArgb(255, 193, 7), w * 0.13F),
              calm As New Pen(Color.FromArgb(102, 187, 106), w * 0.13F),
              needle As New Pen(Color.White, Math.Max(1.5F, w * 0.07F))
            ' The three bands cover 160° to 380° (that is, 20°), a 220° sweep centred on 270°,
            ' which points straight up. Each pen is centred on the ellipse, so half its width lies
            ' outside arcRect.
            g.DrawArc(bad, arcRect, 160, 73)    ' poor   (left, red)
            g.DrawArc(warn, arcRect, 233, 74)   ' moderate (top, amber)
            g.DrawArc(calm, arcRect, 307, 73)   ' good   (right, green)
            ' The centre lands at X + 0.5w and Y + 0.56w, because arcRect starts 0.12w below the
            ' top.
            Dim cx = arcRect.X + arcRect.Width / 2
            Dim cy = arcRect.Y + arcRect.Height / 2
            needle.EndCap = LineCap.Round
            ' An offset of (+0.22w, -0.22w) points the needle at 315°, inside the green band from
            ' 307° to 380°; its length is about 0.31w.
            g.DrawLine(needle, cx, cy, cx + w * 0.22F, cy - w * 0.22F)
            ' The hub is drawn after the needle so it covers the needle's flat starting end;
            ' Brushes.White is a shared system brush and is not disposed here.
            g.FillEllipse(Brushes.White, cx - w * 0.08F, cy - w * 0.08F, w * 0.16F, w * 0.16F)
        End Using
    End Sub

    Friend Shared Sub Droplet(g As Graphics, area As RectangleF)
        Dim w = area.Width
        Using path As New GraphicsPath()
            Using fill As New SolidBrush(Color.FromArgb(66, 165, 245)),
                  sheen As New SolidBrush(Color.FromArgb(190, 227, 250))
                ' Teardrop outline, no stroke (the fill blends with the pale card
                ' icon tile); a small highlight crescent adds the liquid sheen.
                path.AddBezier(area.X + w * 0.5F, area.Y, area.X + w * 0.62F, area.Y + w * 0.28F,
                               area.X + w * 0.84F, area.Y + w * 0.44F, area.X + w * 0.84F, area.Y + w * 0.66F)
                ' This arc has its centre at (0.5w, 0.66w) with radius 0.34w. It runs from its
                ' right point, where the first curve ends, through the bottom at Y + w, to its
                ' left point, where the next curve starts.
                path.AddArc(area.X + w * 0.16F, area.Y + w * 0.32F, w * 0.68F, w * 0.68F, 0, 180)
                path.AddBezier(area.X + w * 0.16F, area.Y + w * 0.66F, area.X + w * 0.16F, area.Y + w * 0.44F,
                               area.X + w * 0.38F, area.Y + w * 0.28F, area.X + w * 0.5F, area.Y)
                ' CloseFigure joins the last curve's end back to the tip at (0.5w, 0), so the fill
                ' has no gap.
                path.CloseFigure()
                g.FillPath(fill, path)
                g.FillEllipse(sheen, area.X + w * 0.3F, area.Y + w * 0.56F, w * 0.13F, w * 0.2F)
            End Using
        End Using
    End Sub

    Friend Shared Sub RainCloud(g As Graphics, area As RectangleF)
        Dim w = area.Width
        Using cloud As New SolidBrush(Color.FromArgb(176, 196, 214)), drop As New Pen(Color.FromArgb(66, 165, 245), Math.Max(1.5F, w * 0.09F))
            ' Fluffy three-lobe cloud base.
            g.FillEllipse(cloud, area.X + w * 0.04F, area.Y + w * 0.26F, w * 0.4F, w * 0.38F)
            g.FillEllipse(cloud, area.X + w * 0.24F, area.Y + w * 0.06F, w * 0.5F, w * 0.54F)
            g.FillEllipse(cloud, area.X + w * 0.56F, area.Y + w * 0.26F, w * 0.4F, w * 0.38F)
            ' The rectangle fills the gap between the lobes and ends at 0.64w, the same depth as
            ' the side lobes' bottoms, which gives the cloud a flat base.
            g.FillRectangle(cloud, area.X + w * 0.24F, area.Y + w * 0.4F, w * 0.54F, w * 0.24F)
            ' Short angled rain drops beneath, suggesting live precipitation.
            drop.StartCap = LineCap.Round
            drop.EndCap = LineCap.Round
            For Each dx As Single In {0.26F, 0.5F, 0.74F}
                ' Each drop slants down-left; for dx = 0.26 it runs from (0.26w, 0.74w) to (0.18w,
                ' 0.94w).
                g.DrawLine(drop, area.X + w * dx, area.Y + w * 0.74F, area.X + w * (dx - 0.08F), area.Y + w * 0.94F)
            Next
        End Using
    End Sub

    Friend Shared Sub Sun(g As Graphics, area As RectangleF)
        Dim w = area.Width
        Dim cx = area.X + w / 2
        Dim cy = area.Y + w / 2
        Using body As New SolidBrush(Color.FromArgb(255, 193, 7)),
              ray As New Pen(Color.FromArgb(255, 160, 0), Math.Max(1.5F, w * 0.08F))
            ray.StartCap = LineCap.Round
            ray.EndCap = LineCap.Round
            ' Eight rays then a solid body on top.
            For i As Integer = 0 To 7
                ' The angles step by 45°, giving eight rays. At i = 2 the angle is π/2, so the ray
                ' points straight down, because screen y grows downward.
                Dim angle = i * Math.PI / 4
                g.DrawLine(ray, cx + CSng(Math.Cos(angle)) * w * 0.34F, cy + CSng(Math.Sin(angle)) * w * 0.34F,
                           cx + CSng(Math.Cos(angle)) * w * 0.48F, cy + CSng(Math.Sin(angle)) * w * 0.48F)
            Next
            ' The body's radius of 0.24w leaves a gap of about 0.1w before the rays, which start
            ' at radius 0.34w.
            g.FillEllipse(body, cx - w * 0.24F, cy - w * 0.24F, w * 0.48F, w * 0.48F)
        End Using
    End Sub

End Class
