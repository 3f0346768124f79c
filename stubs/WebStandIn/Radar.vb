' Part of the web stand-in (see Program.vb): the radar pictures of the IEM tile cache (mesonet.agron.iastate.edu
' /cache/tile.py, one scan time a tile) and of the NWS GeoServer WMS (opengeo.ncep.noaa.gov, the newest picture), drawn
' from the storm cells of data/radar-echoes.json. A cell moves at its speed and heading; its offset from where the data
' puts it runs from -60 to +60 minutes of motion and starts over, so the frames of an animation differ.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class Services

    Private Const HalfWorld As Double = 20037508.342789244
    Private Const RangeKm As Double = 230.0
    Private Shared _cells As JArray
    Private Shared ReadOnly IemTilePath As New Regex("^/cache/tile\.py/1\.0\.0/ridge::(?<site>[A-Z0-9]+)-(?<product>N0[BQSGU])-(?<time>\d{12})/(?<z>\d+)/(?<x>\d+)/(?<y>\d+)\.png$")

    ''' <summary>One 256-pixel tile of a site (3 letters, or USCOMP) and product at a scan time; 404 for a site, product or time without a scan.</summary>
    Private Shared Function IemRadarTile(pathText As String) As Reply
        Dim m As Match = IemTilePath.Match(pathText)
        If Not m.Success Then Return Reply.Text(404, "not a ridge tile address")
        Dim site As JObject = TryCast(_radarSites(m.Groups("site").Value), JObject)
        Dim product As String = m.Groups("product").Value
        Dim scanUtc As DateTime = DateTime.ParseExact(m.Groups("time").Value, "yyyyMMddHHmm", CultureInfo.InvariantCulture,
                                                      DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
        If site Is Nothing OrElse Not site("products").Any(Function(p) CStr(p) = product) OrElse scanUtc > DateTime.UtcNow OrElse
           (site("until") IsNot Nothing AndAlso scanUtc > ParseTime(CStr(site("until")), scanUtc)) Then
            Return Reply.Text(404, "no such scan")
        End If
        Dim zoom As Integer = CInt(m.Groups("z").Value), n As Long = 1L << zoom
        Dim x As Long = CLng(m.Groups("x").Value), y As Long = CLng(m.Groups("y").Value)
        If zoom > 20 OrElse x >= n OrElse y >= n Then Return Reply.Text(404, "no such tile")
        Dim size As Double = 2 * HalfWorld / n
        Return Reply.Png(DrawRadar(-HalfWorld + x * size, HalfWorld - (y + 1) * size, -HalfWorld + (x + 1) * size, HalfWorld - y * size,
                                   256, 256, If(site("lat") Is Nothing, Nothing, site), product <> "N0B" AndAlso product <> "N0Q", scanUtc))
    End Function

    ''' <summary>WMS GetMap of a site workspace (kftg: kftg_sr_bref, kftg_sr_bvel) or of conus (conus_bref_qcd, conus_cref_qcd).</summary>
    Private Shared Function WmsRadar(request As HttpRequest) As Reply
        Dim workspace As String = request.Path.Split("/"c)(2).ToLowerInvariant()
        Dim product As String = request.Param("layers").ToLowerInvariant().Replace(workspace & "_", "")
        Dim box As Double() = request.Param("bbox").Split(","c).Select(Function(v) Val(v)).ToArray()
        Dim width, height As Integer
        Dim problem As String = Nothing
        If Not request.Param("request").Equals("GetMap", StringComparison.OrdinalIgnoreCase) Then
            problem = "The stand-in answers request=GetMap only"
        ElseIf Not request.Param("layers").ToLowerInvariant().StartsWith(workspace & "_") OrElse
               Not If(workspace = "conus", {"bref_qcd", "cref_qcd"}, {"sr_bref", "sr_bvel"}).Contains(product) Then
            problem = "Could not find layer " & request.Param("layers")
        ElseIf request.Param("srs") <> "EPSG:3857" AndAlso request.Param("srs") <> "EPSG:900913" Then
            problem = "The stand-in answers srs=EPSG:3857 only"
        ElseIf box.Length <> 4 OrElse Not Integer.TryParse(request.Param("width"), width) OrElse Not Integer.TryParse(request.Param("height"), height) OrElse
               width < 1 OrElse height < 1 OrElse width > 2048 OrElse height > 2048 Then
            problem = "Missing or bad bbox, width or height"
        End If
        If problem IsNot Nothing Then
            Return Reply.Text(200, "<?xml version=""1.0"" ?><ServiceExceptionReport version=""1.1.1""><ServiceException>" & problem &
                              "</ServiceException></ServiceExceptionReport>", "application/vnd.ogc.se_xml")
        End If
        Dim site As JObject = Nothing
        If workspace <> "conus" Then
            ' A site without data in the set has no echoes to show: it still answers, with a clear picture.
            site = TryCast(_radarSites(workspace.Substring(1).ToUpperInvariant()), JObject)
            If site Is Nothing OrElse (site("until") IsNot Nothing AndAlso ParseTime(CStr(site("until")), DateTime.UtcNow) < DateTime.UtcNow) Then
                Return Reply.Png(Png.Blank(width, height, 0, 0, 0, 0))
            End If
        End If
        Return Reply.Png(DrawRadar(box(0), box(1), box(2), box(3), width, height, site, product = "sr_bvel", DateTime.UtcNow))
    End Function

    ''' <summary>
    ''' The picture of the web Mercator box (metres): reflectivity in the NWS colours, or the radial velocity of the
    ''' cells' motion as seen from the site (green toward, red away). A site's picture ends at its range.
    ''' </summary>
    Private Shared Function DrawRadar(west As Double, south As Double, east As Double, north As Double, width As Integer, height As Integer,
                                      site As JObject, velocity As Boolean, whenUtc As DateTime) As Byte()
        Dim minutes As Double = (whenUtc - _startUtc).TotalMinutes + 60
        minutes = minutes - 120 * Math.Floor(minutes / 120) - 60
        Dim cells = _cells.Select(Function(c)
                                      Dim heading As Double = CDbl(c("heading")) * Math.PI / 180
                                      Dim km As Double = CDbl(c("kmh")) * minutes / 60
                                      Return New With {.Lat = CDbl(c("lat")) + km * Math.Cos(heading) / 110.57,
                                                       .Lon = CDbl(c("lon")) + km * Math.Sin(heading) / (111.32 * Math.Cos(CDbl(c("lat")) * Math.PI / 180)),
                                                       .Km = CDbl(c("km")), .Dbz = CDbl(c("dbz")), .Kmh = CDbl(c("kmh")), .Heading = heading}
                                  End Function).ToList()
        Dim pixels(width * height * 4 - 1) As Byte
        For py As Integer = 0 To height - 1
            Dim lat As Double = Math.Atan(Math.Sinh((north - (py + 0.5) * (north - south) / height) / HalfWorld * Math.PI)) * 180 / Math.PI
            For px As Integer = 0 To width - 1
                Dim lon As Double = (west + (px + 0.5) * (east - west) / width) / HalfWorld * 180
                Dim siteEast, siteNorth As Double
                If site IsNot Nothing Then
                    siteEast = (lon - CDbl(site("lon"))) * 111.32 * Math.Cos(lat * Math.PI / 180)
                    siteNorth = (lat - CDbl(site("lat"))) * 110.57
                    If siteEast * siteEast + siteNorth * siteNorth > RangeKm * RangeKm Then Continue For
                End If
                Dim dbz As Double = 0, motion As Double = 0
                For Each c In cells
                    Dim dx As Double = (lon - c.Lon) * 111.32 * Math.Cos(lat * Math.PI / 180), dy As Double = (lat - c.Lat) * 110.57
                    Dim value As Double = c.Dbz - 45 * (dx * dx + dy * dy) / (c.Km * c.Km)
                    If value > dbz Then
                        dbz = value
                        ' Knots along the line from the site: positive away from it.
                        Dim range As Double = Math.Sqrt(siteEast * siteEast + siteNorth * siteNorth) + 0.001
                        motion = c.Kmh / 1.852 * (Math.Sin(c.Heading) * siteEast + Math.Cos(c.Heading) * siteNorth) / range
                    End If
                Next
                Dim colour As Byte() = If(velocity, VelocityColour(dbz, motion), ReflectivityColour(dbz))
                If colour IsNot Nothing Then Array.Copy(colour, 0, pixels, (py * width + px) * 4, 4)
            Next
        Next
        Return Png.Encode(width, height, pixels)
    End Function

    Private Shared ReadOnly Reflectivity As Byte()() = {
        New Byte() {4, 233, 231}, New Byte() {1, 159, 244}, New Byte() {3, 0, 244}, New Byte() {2, 253, 2}, New Byte() {1, 197, 1},
        New Byte() {0, 142, 0}, New Byte() {253, 248, 2}, New Byte() {229, 188, 0}, New Byte() {253, 149, 0}, New Byte() {253, 0, 0},
        New Byte() {212, 0, 0}, New Byte() {188, 0, 0}, New Byte() {248, 0, 253}, New Byte() {152, 84, 198}}

    ''' <summary>The NWS colour of each 5 dBZ step from 5 dBZ up; clear below.</summary>
    Private Shared Function ReflectivityColour(dbz As Double) As Byte()
        If dbz < 5 Then Return Nothing
        Dim c As Byte() = Reflectivity(Math.Min(Reflectivity.Length - 1, CInt(Math.Floor((dbz - 5) / 5))))
        Return {c(0), c(1), c(2), 255}
    End Function

    Private Shared Function VelocityColour(dbz As Double, knots As Double) As Byte()
        If dbz < 10 Then Return Nothing
        Dim strength As Integer = CInt(Math.Min(255, 90 + Math.Abs(knots) * 4))
        If Math.Abs(knots) < 3 Then Return {120, 120, 120, 255}
        Return If(knots < 0, New Byte() {0, CByte(strength), 0, 255}, New Byte() {CByte(strength), 0, 0, 255})
    End Function

End Class
