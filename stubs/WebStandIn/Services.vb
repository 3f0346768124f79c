' Part of the web stand-in (see Program.vb): the work of each web service PinPoint calls, done on the small data set in
' data/ (described in data/README.txt), in the request and reply forms the program's callers use. A time written in
' the data as "now+90m" or "now-2h" is that long after or before the stand-in started, so the warnings, watches and
' alerts have a life span like real ones. The radar pictures are drawn in Radar.vb.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class Services

    Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    Private Shared _folder As String
    Private Shared _startUtc As DateTime
    Private Shared _places, _aircraft, _warnings, _watches, _alerts As JArray
    Private Shared _radarSites, _zones, _fires As JObject
    Private Shared ReadOnly _orbits As New List(Of Orbit)()
    Private Shared ReadOnly _groups As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub Load(folder As String)
        _folder = folder
        _startUtc = DateTime.UtcNow
        _places = CType(ReadJson("places.json"), JArray)
        _aircraft = CType(ReadJson("aircraft.json")("ac"), JArray)
        _radarSites = CType(ReadJson("radar-sites.json"), JObject)
        _warnings = CType(ReadJson("sbw.json")("features"), JArray)
        _watches = CType(ReadJson("spcwatch.json")("features"), JArray)
        _alerts = CType(ReadJson("alerts.json")("features"), JArray)
        _zones = CType(ReadJson("zones.json"), JObject)
        _cells = CType(ReadJson("radar-echoes.json")("cells"), JArray)
        _fires = CType(ReadJson("wildfires.json"), JObject)
        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "tle.txt")).Where(Function(l) l.Trim().Length > 0).ToArray()
        For i As Integer = 0 To lines.Length - 3 Step 3
            _orbits.Add(Orbit.Parse(lines(i), EpochAtStart(lines(i + 1)), lines(i + 2)))
        Next
        For Each line As String In File.ReadAllLines(Path.Combine(folder, "tle-groups.txt"))
            Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length > 1 Then _groups(words(0)) = words.Skip(1).ToArray()
        Next
    End Sub

    Public Shared Function Answer(request As HttpRequest) As Reply
        Dim host As String = request.Host
        Dim pathText As String = request.Path
        Select Case host
            Case "nominatim.openstreetmap.org"
                If pathText = "/search" Then Return SearchPlaces(request)
            Case "opendata.adsb.fi", "api.adsb.lol"
                Return Aircraft(pathText)
            Case "celestrak.org"
                If pathText.Equals("/NORAD/elements/gp.php", StringComparison.OrdinalIgnoreCase) Then Return ElementSets(request)
            Case "api.wheretheiss.at"
                If pathText = "/v1/satellites/25544" Then Return IssPosition(request)
            Case "mesonet.agron.iastate.edu"
                Select Case pathText
                    Case "/json/radar.py" : Return RadarScans(request)
                    Case "/geojson/sbw.py" : Return Reply.Json(Collection(Active(_warnings, "issue", "expire")), "application/vnd.geo+json")
                    Case "/json/spcwatch.py" : Return Reply.Json(Collection(Active(_watches, "issue", "expire")))
                End Select
                If pathText.StartsWith("/cache/tile.py/", StringComparison.Ordinal) Then Return IemRadarTile(pathText)
            Case "opengeo.ncep.noaa.gov"
                If pathText.EndsWith("/ows", StringComparison.Ordinal) AndAlso pathText.Split("/"c).Length = 4 Then Return WmsRadar(request)
            Case "services3.arcgis.com"
                Dim layer As Match = FireLayerPath.Match(pathText)
                If layer.Success Then Return Wildfires(layer.Groups("layer").Value, request)
            Case "api.weather.gov"
                If pathText = "/alerts/active" Then Return ActiveAlerts(request)
                If pathText.StartsWith("/zones/", StringComparison.Ordinal) Then Return Zone(pathText)
            Case "www.notes.example", "www.aprs-updates.example"
                Return StaticFile(request)
        End Select
        Dim tile As Reply = MapTile(host, pathText)
        If tile IsNot Nothing Then Return tile
        Return Reply.Text(404, "The stand-in has nothing at " & host & pathText)
    End Function

#Region "Address search (nominatim.openstreetmap.org/search)"

    ''' <summary>The places of places.json whose name holds every word of q, most important first, as a flat JSON array.</summary>
    Private Shared Function SearchPlaces(request As HttpRequest) As Reply
        Dim format As String = request.Param("format")
        ' Nominatim also serves format=xml, geojson and geocodejson, but this stub answers those
        ' with 400. It finds a place only when each query word occurs in its display_name, with no
        ' real geocoding, and its place_id comes from the importance ranking rather than from
        ' Nominatim.
        If format <> "json" AndAlso format <> "jsonv2" Then Return Reply.Text(400, "The stand-in answers format=json only.")
        Dim words As String() = request.Param("q").ToLowerInvariant().Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim limit As Integer
        If Not Integer.TryParse(request.Param("limit"), limit) Then limit = 10
        Dim found As New JArray()
        If words.Length > 0 Then
            Dim index As Integer = 0
            For Each place As JObject In _places.OrderByDescending(Function(p) CDbl(p("importance")))
                index += 1
                Dim name As String = CStr(place("display_name")).ToLowerInvariant()
                If found.Count >= Math.Max(1, Math.Min(limit, 40)) OrElse Not words.All(Function(w) name.Contains(w)) Then Continue For
                Dim answer As New JObject(New JProperty("place_id", 100000 + index), New JProperty("licence", "Stand-in data"))
                For Each field As JProperty In place.Properties()
                    answer.Add(field.Name, field.Value)
                Next
                found.Add(answer)
            Next
        End If
        Return Reply.Json(found)
    End Function

#End Region

#Region "ADS-B (opendata.adsb.fi/api/v2, api.adsb.lol/v2)"

    Private Shared ReadOnly AreaPath As New Regex("^(/api/v2/lat/(?<lat>[-0-9.]+)/lon/(?<lon>[-0-9.]+)/dist/|/v2/point/(?<lat>[-0-9.]+)/(?<lon>[-0-9.]+)/)(?<nm>[0-9.]+)$")
    Private Shared ReadOnly SquawkPath As New Regex("^(/api)?/v2/sqk/(?<sqk>[0-7]{4})$")

    ''' <summary>The aircraft of aircraft.json within the radius of the point, or showing the squawk, in the API v2 form.</summary>
    Private Shared Function Aircraft(pathText As String) As Reply
        Dim list As New JArray()
        Dim area As Match = AreaPath.Match(pathText)
        Dim squawk As Match = SquawkPath.Match(pathText)
        If area.Success Then
            Dim lat As Double = Double.Parse(area.Groups("lat").Value, Invariant)
            Dim lon As Double = Double.Parse(area.Groups("lon").Value, Invariant)
            Dim radius As Double = Math.Min(250.0, Double.Parse(area.Groups("nm").Value, Invariant))
            If Math.Abs(lat) > 90 OrElse Math.Abs(lon) > 180 Then Return Reply.Text(400, "position out of range")
            For Each plane As JObject In _aircraft
                Dim distance As Double = DistanceNm(lat, lon, CDbl(plane("lat")), CDbl(plane("lon")))
                If distance > radius Then Continue For
                Dim copy As JObject = CType(plane.DeepClone(), JObject)
                copy("dst") = Math.Round(distance, 3)
                copy("dir") = Math.Round(Bearing(lat, lon, CDbl(plane("lat")), CDbl(plane("lon"))), 1)
                list.Add(copy)
            Next
        ElseIf squawk.Success Then
            For Each plane As JObject In _aircraft.Where(Function(p) CStr(p("squawk")) = squawk.Groups("sqk").Value)
                list.Add(plane.DeepClone())
            Next
        Else
            Return Reply.Text(404, "unknown API path " & pathText)
        End If
        Dim nowMs As Long = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
        Return Reply.Json(New JObject(New JProperty("ac", list), New JProperty("msg", "No error"), New JProperty("now", nowMs),
                                      New JProperty("total", list.Count), New JProperty("ctime", nowMs), New JProperty("ptime", 1)))
    End Function

    Private Shared Function DistanceNm(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim p1 As Double = lat1 * Math.PI / 180, p2 As Double = lat2 * Math.PI / 180, dl As Double = (lon2 - lon1) * Math.PI / 180
        Dim h As Double = Math.Sin((p2 - p1) / 2) ^ 2 + Math.Cos(p1) * Math.Cos(p2) * Math.Sin(dl / 2) ^ 2
        Return 2 * 3440.065 * Math.Asin(Math.Min(1.0, Math.Sqrt(h)))
    End Function

    Private Shared Function Bearing(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim p1 As Double = lat1 * Math.PI / 180, p2 As Double = lat2 * Math.PI / 180, dl As Double = (lon2 - lon1) * Math.PI / 180
        Dim angle As Double = Math.Atan2(Math.Sin(dl) * Math.Cos(p2), Math.Cos(p1) * Math.Sin(p2) - Math.Sin(p1) * Math.Cos(p2) * Math.Cos(dl))
        Return (angle * 180 / Math.PI + 360) Mod 360
    End Function

#End Region

#Region "Satellites (celestrak.org gp.php, api.wheretheiss.at)"

    ''' <summary>The element sets of tle.txt asked for by CATNR (one or more numbers) or GROUP (tle-groups.txt).</summary>
    Private Shared Function ElementSets(request As HttpRequest) As Reply
        Dim format As String = request.Param("FORMAT").ToUpperInvariant()
        If format = "" Then format = "TLE"
        ' CelesTrak also serves FORMAT values such as XML, JSON, CSV and KVN, and takes queries by
        ' NAME or INTDES; this stub answers other formats with 400, and a query with neither CATNR
        ' nor GROUP gets the "Invalid query" reply.
        If format <> "TLE" AndAlso format <> "3LE" AndAlso format <> "2LE" Then Return Reply.Text(400, "The stand-in answers FORMAT=TLE, 3LE or 2LE only.")
        Dim wanted As String() = {}
        If request.Param("CATNR") <> "" Then
            wanted = request.Param("CATNR").Split(","c)
        ElseIf request.Param("GROUP") <> "" Then
            If Not _groups.TryGetValue(request.Param("GROUP"), wanted) Then wanted = {}
        Else
            Return Reply.Text(400, "Invalid query: give CATNR or GROUP.")
        End If
        Dim text As New StringBuilder()
        For Each orbit As Orbit In _orbits.Where(Function(o) wanted.Any(Function(w) CInt(Val(w)) = o.CatalogNumber))
            If format <> "2LE" Then text.Append(If(format = "3LE", "0 ", "")).Append(orbit.Name.PadRight(24)).Append(vbCrLf)
            text.Append(orbit.Line1).Append(vbCrLf).Append(orbit.Line2).Append(vbCrLf)
        Next
        Return Reply.Text(200, If(text.Length = 0, "No GP data found", text.ToString()))
    End Function

    ''' <summary>
    ''' Line 1 of an element set with its epoch moved to the stand-in's start and its checksum made anew: the program
    ''' uses no set more than 14 days from its epoch, so the data's fixed epochs would go stale.
    ''' </summary>
    Private Shared Function EpochAtStart(line1 As String) As String
        Dim epoch As String = _startUtc.ToString("yy", Invariant) & (_startUtc.DayOfYear + _startUtc.TimeOfDay.TotalDays).ToString("000.00000000", Invariant)
        Dim body As String = line1.Substring(0, 18) & epoch & line1.Substring(32, 36)
        Dim sum As Integer = body.Sum(Function(c) If(Char.IsDigit(c), AscW(c) - 48, If(c = "-"c, 1, 0)))
        Return body & (sum Mod 10).ToString(Invariant)
    End Function

    ''' <summary>Where the ISS of tle.txt is now, in the reply form of wheretheiss.at (units=kilometers or miles).</summary>
    Private Shared Function IssPosition(request As HttpRequest) As Reply
        Dim iss As Orbit = _orbits.FirstOrDefault(Function(o) o.CatalogNumber = 25544)
        If iss Is Nothing Then Return Reply.Text(404, "no ISS element set in the data")
        Dim miles As Boolean = request.Param("units") = "miles"
        Dim nowUtc As DateTime = DateTime.UtcNow
        Dim lat, lon, altitude, speed As Double, eci As Double() = Nothing
        iss.PositionAt(nowUtc, lat, lon, altitude, speed, eci)
        Dim sun As Double() = Orbit.SunDirection(nowUtc)
        ' In the Earth's shadow when behind the Earth from the Sun and within one Earth radius of the Sun line.
        Dim along As Double = eci(0) * sun(0) + eci(1) * sun(1) + eci(2) * sun(2)
        Dim across As Double = Math.Sqrt(Math.Max(0, eci(0) ^ 2 + eci(1) ^ 2 + eci(2) ^ 2 - along * along))
        Dim factor As Double = If(miles, 0.621371, 1.0)
        Dim footprint As Double = 2 * 6378.137 * Math.Acos(6378.137 / (6378.137 + altitude))
        Return Reply.Json(New JObject(
            New JProperty("name", "iss"), New JProperty("id", 25544),
            New JProperty("latitude", lat), New JProperty("longitude", lon),
            New JProperty("altitude", altitude * factor), New JProperty("velocity", speed * 3600 * factor),
            New JProperty("visibility", If(along < 0 AndAlso across < 6378.137, "eclipsed", "daylight")),
            New JProperty("footprint", footprint * factor),
            New JProperty("timestamp", DateTimeOffset.UtcNow.ToUnixTimeSeconds()),
            New JProperty("daynum", nowUtc.ToOADate() + 2415018.5),
            New JProperty("solar_lat", Math.Asin(sun(2)) * 180 / Math.PI),
            New JProperty("solar_lon", Orbit.Wrap180(Math.Atan2(sun(1), sun(0)) * 180 / Math.PI - Orbit.SiderealDegrees(nowUtc))),
            New JProperty("units", If(miles, "miles", "kilometers"))))
    End Function

#End Region

#Region "Radar scans, storm-based warnings and watches (mesonet.agron.iastate.edu)"

    ''' <summary>
    ''' operation=list: the scans of the radar and product between start and end, at the site's scan interval of
    ''' radar-sites.json, none after now (nor after the site's "until", a site that stopped sending).
    ''' </summary>
    Private Shared Function RadarScans(request As HttpRequest) As Reply
        ' IEM's radar.py also has operation=available and operation=products, which this stub
        ' answers with 400. Its scan times form a fixed grid at the site's interval, not the times
        ' of scans that really arrived.
        If request.Param("operation") <> "list" Then Return Reply.Text(400, "The stand-in answers operation=list only.")
        Dim radar As String = request.Param("radar").ToUpperInvariant()
        Dim product As String = request.Param("product").ToUpperInvariant()
        Dim nowUtc As DateTime = DateTime.UtcNow
        Dim startUtc As DateTime = ParseTime(request.Param("start"), nowUtc.AddHours(-1))
        Dim endUtc As DateTime = ParseTime(request.Param("end"), nowUtc)
        Dim scans As New JArray()
        Dim site As JObject = TryCast(_radarSites(radar), JObject)
        If site IsNot Nothing AndAlso site("products").Any(Function(p) CStr(p) = product) Then
            Dim lastUtc As DateTime = If(endUtc < nowUtc, endUtc, nowUtc)
            If site("until") IsNot Nothing Then lastUtc = New DateTime(Math.Min(lastUtc.Ticks, ParseTime(CStr(site("until")), lastUtc).Ticks), DateTimeKind.Utc)
            Dim stepTicks As Long = CLng(CDbl(site("minutes")) * TimeSpan.TicksPerMinute)
            ' At most a day of scans, the first on a whole multiple of the interval.
            Dim firstTicks As Long = Math.Max(startUtc.Ticks, lastUtc.AddDays(-1).Ticks)
            Dim scan As New DateTime(((firstTicks + stepTicks - 1) \ stepTicks) * stepTicks, DateTimeKind.Utc)
            Do While scan <= lastUtc
                scans.Add(New JObject(New JProperty("ts", scan.ToString("yyyy-MM-dd'T'HH:mm'Z'", Invariant))))
                scan = scan.AddTicks(stepTicks)
            Loop
        End If
        Return Reply.Json(New JObject(New JProperty("scans", scans)))
    End Function

#End Region

#Region "Alerts and zones (api.weather.gov)"

    ''' <summary>The alerts of alerts.json in force now, filtered by event (a comma list), status, message_type and area (state).</summary>
    Private Shared Function ActiveAlerts(request As HttpRequest) As Reply
        ' api.weather.gov also filters by point, zone, urgency, severity, certainty and limit, and
        ' this stub ignores all of those. It tests area only as a prefix of each alert's UGC
        ' codes, not through the service's own area lookup.
        Dim events As String() = request.Param("event").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(e) e.Trim()).ToArray()
        Dim found As New JArray()
        For Each alert As JObject In Active(_alerts, "sent", "expires")
            Dim p As JToken = alert("properties")
            If events.Length > 0 AndAlso Not events.Contains(CStr(p("event")), StringComparer.OrdinalIgnoreCase) Then Continue For
            If Not Matches(request.Param("status"), CStr(p("status"))) OrElse Not Matches(request.Param("message_type"), CStr(p("messageType"))) Then Continue For
            If request.Param("area") <> "" AndAlso Not p("geocode")("UGC").Any(Function(z) CStr(z).StartsWith(request.Param("area").ToUpperInvariant())) Then Continue For
            found.Add(alert)
        Next
        Dim answer As JObject = Collection(found)
        answer("title") = "Current watches, warnings, and advisories"
        answer("updated") = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'+00:00'", Invariant)
        Return Reply.Json(answer, "application/geo+json")
    End Function

    ''' <summary>A zone of zones.json by its URL path /zones/{type}/{id}, as a GeoJSON feature.</summary>
    Private Shared Function Zone(pathText As String) As Reply
        Dim parts As String() = pathText.Trim("/"c).Split("/"c)
        Dim data As JObject = If(parts.Length = 3, TryCast(_zones(parts(2).ToUpperInvariant()), JObject), Nothing)
        If data Is Nothing OrElse CStr(data("type")) <> parts(1) Then
            Return Reply.Text(404, "{""title"":""Not Found"",""status"":404,""detail"":""Zone " & pathText & " not found""}", "application/problem+json")
        End If
        Dim url As String = "https://api.weather.gov" & pathText
        Return Reply.Json(New JObject(New JProperty("id", url), New JProperty("type", "Feature"), New JProperty("geometry", data("geometry")),
                                      New JProperty("properties", New JObject(New JProperty("@id", url), New JProperty("id", parts(2).ToUpperInvariant()),
                                          New JProperty("type", parts(1)), New JProperty("name", data("name")), New JProperty("state", data("state"))))),
                          "application/geo+json")
    End Function

    Private Shared Function Matches(wanted As String, value As String) As Boolean
        Return wanted = "" OrElse String.Equals(wanted, value, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

#Region "Files of the author's notes and the update check, map tiles"

    ''' <summary>files/HOST/PATH of the data, with Last-Modified, 304 for an unchanged file and 404 for a missing one.</summary>
    Private Shared Function StaticFile(request As HttpRequest) As Reply
        Dim name As String = Path.Combine(_folder, "files", request.Host, request.Path.TrimStart("/"c))
        If request.Path.Contains("..") OrElse Not File.Exists(name) Then Return Reply.Text(404, "Not Found")
        Dim changed As DateTime = File.GetLastWriteTimeUtc(name)
        changed = changed.AddTicks(-(changed.Ticks Mod TimeSpan.TicksPerSecond))
        Dim since As String = Nothing, sinceUtc As DateTime
        If request.Headers.TryGetValue("If-Modified-Since", since) AndAlso
           DateTime.TryParse(since, Invariant, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, sinceUtc) AndAlso changed <= sinceUtc Then
            Return New Reply With {.Status = 304}
        End If
        Dim answer As Reply = Reply.Text(200, File.ReadAllText(name), If(name.EndsWith(".json"), "application/json", "text/plain; charset=utf-8"))
        answer.Headers("Last-Modified") = changed.ToString("R")
        Return answer
    End Function

    Private Shared ReadOnly TilePath As New Regex("/(?<a>\d+)/(?<b>\d+)/(?<c>\d+)(?<big>@2x)?(\.png|\.jpg)?$")

    ''' <summary>A blank tile of the tile servers ({z}/{x}/{y}, ArcGIS: tile/{z}/{y}/{x}), 256 pixels (512 for @2x), Nothing for other hosts.</summary>
    Private Shared Function MapTile(host As String, pathText As String) As Reply
        Dim isTileHost As Boolean = host.EndsWith(".basemaps.cartocdn.com") OrElse host = "tiles.stadiamaps.com" OrElse
            host.EndsWith(".api.tiles.openaip.net") OrElse host.EndsWith(".tile.opentopomap.org") OrElse
            host = "server.arcgisonline.com" OrElse host = "basemap.nationalmap.gov"
        If Not isTileHost Then Return Nothing
        Dim m As Match = TilePath.Match(pathText)
        If Not m.Success Then Return Reply.Text(404, "not a tile address")
        Dim zoom As Integer = CInt(m.Groups("a").Value)
        Dim x As Long = CLng(m.Groups(If(pathText.Contains("/MapServer/tile/"), "c", "b")).Value)
        Dim y As Long = CLng(m.Groups(If(pathText.Contains("/MapServer/tile/"), "b", "c")).Value)
        If zoom > 22 OrElse x >= (1L << zoom) OrElse y >= (1L << zoom) Then Return Reply.Text(404, "no such tile")
        ' Each tile here is one flat colour fill, where the real servers send drawn map or
        ' imagery; only the address checks and the pixel size follow them.
        Dim size As Integer = If(m.Groups("big").Success, 512, 256)
        ' Overlay layers are clear; dark styles dark; imagery green-brown; the others the light paper colour of a street map.
        If host.Contains("openaip") Then Return Reply.Png(Png.Blank(size, size, 0, 0, 0, 0))
        If pathText.Contains("dark") OrElse pathText.Contains("toner/") Then Return Reply.Png(Png.Blank(size, size, 38, 38, 40, 255))
        If pathText.Contains("Imagery") Then Return Reply.Png(Png.Blank(size, size, 74, 84, 60, 255))
        Return Reply.Png(Png.Blank(size, size, 242, 239, 233, 255))
    End Function

#End Region

#Region "Wildfires (services3.arcgis.com WFIGS feature services)"

    Private Shared ReadOnly FireLayerPath As New Regex("^/T4QMspbfLg3qTGWY/arcgis/rest/services/(?<layer>WFIGS_Incident_Locations_Current|WFIGS_Interagency_Perimeters_Current)/FeatureServer/0/query$")
    Private Shared ReadOnly IsoTime As New Regex("^\d{4}-\d\d-\d\dT\d\d:\d\d:\d\dZ$")
    ''' <summary>The record limit of one reply (kept small so that the data set needs more than one page).</summary>
    Private Const FirePageSize As Integer = 3

    ''' <summary>
    ''' An ArcGIS query of wildfires.json (where=1=1, outSR=4326, f=json): the page from resultOffset, the fields of
    ''' outFields, coordinates rounded to geometryPrecision, times as milliseconds since 1970.
    ''' </summary>
    Private Shared Function Wildfires(layer As String, request As HttpRequest) As Reply
        Dim problem As String = Nothing
        ' ArcGIS accepts other f values such as pjson and geojson and any SQL where clause; this
        ' stub turns them away with its error object.
        If request.Param("f") <> "json" Then
            problem = "The stand-in answers f=json only"
        ElseIf request.Param("where").Replace(" ", "") <> "1=1" Then
            problem = "The stand-in answers where=1=1 only"
        ElseIf request.Param("outSR") <> "" AndAlso request.Param("outSR") <> "4326" Then
            problem = "The stand-in answers outSR=4326 only"
        End If
        If problem IsNot Nothing Then
            Return Reply.Json(New JObject(New JProperty("error", New JObject(New JProperty("code", 400),
                New JProperty("message", "Unable to complete operation."), New JProperty("details", New JArray(problem))))))
        End If
        Dim features As JArray = CType(_fires(If(layer.Contains("Perimeters"), "perimeters", "incidents")), JArray)
        Dim offset, digits As Integer
        Integer.TryParse(request.Param("resultOffset"), offset)
        If Not Integer.TryParse(request.Param("geometryPrecision"), digits) Then digits = 8
        Dim fields As String() = request.Param("outFields").Split(","c).Select(Function(f) f.Trim()).ToArray()
        Dim page As New JArray()
        ' resultRecordCount is never read, so a page holds at most FirePageSize records whatever
        ' the caller asks. ArcGIS honours that argument up to the layer's own record limit.
        For Each feature As JObject In features.Skip(offset).Take(FirePageSize)
            Dim attributes As New JObject()
            For Each field As JProperty In CType(feature("attributes"), JObject).Properties()
                If Not fields.Contains("*") AndAlso Not fields.Contains(field.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
                Dim text As String = If(field.Value.Type = JTokenType.String, CStr(field.Value), "")
                attributes.Add(field.Name, If(IsoTime.IsMatch(text),
                    New JValue(CLng((ParseTime(text, DateTime.UtcNow) - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds)), field.Value))
            Next
            Dim geometry As JToken = feature("geometry").DeepClone()
            For Each number As JValue In CType(geometry, JContainer).DescendantsAndSelf().OfType(Of JValue)().Where(Function(v) v.Type = JTokenType.Float).ToList()
                number.Value = Math.Round(CDbl(number.Value), Math.Min(15, Math.Max(0, digits)))
            Next
            page.Add(New JObject(New JProperty("attributes", attributes), New JProperty("geometry", geometry)))
        Next
        Return Reply.Json(New JObject(
            New JProperty("objectIdFieldName", "OBJECTID"),
            New JProperty("geometryType", If(layer.Contains("Perimeters"), "esriGeometryPolygon", "esriGeometryPoint")),
            New JProperty("spatialReference", New JObject(New JProperty("wkid", 4326), New JProperty("latestWkid", 4326))),
            New JProperty("exceededTransferLimit", offset + page.Count < features.Count),
            New JProperty("features", page)))
    End Function

#End Region

#Region "Data"

    Private Shared ReadOnly RelativeTime As New Regex("^now(?<n>[-+]\d+)(?<unit>[mh])$")

    ''' <summary>A JSON file of the data, its "now+90m" times turned into ISO UTC times.</summary>
    Private Shared Function ReadJson(name As String) As JToken
        Dim root As JContainer
        Using reader As New Newtonsoft.Json.JsonTextReader(New StringReader(File.ReadAllText(Path.Combine(_folder, name)))) With {
            .DateParseHandling = Newtonsoft.Json.DateParseHandling.None}
            root = CType(JToken.ReadFrom(reader), JContainer)
        End Using
        For Each value As JValue In root.DescendantsAndSelf().OfType(Of JValue)().Where(Function(v) v.Type = JTokenType.String).ToList()
            Dim m As Match = RelativeTime.Match(CStr(value.Value))
            If m.Success Then
                Dim minutes As Integer = CInt(m.Groups("n").Value) * If(m.Groups("unit").Value = "h", 60, 1)
                value.Value = _startUtc.AddMinutes(minutes).ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", Invariant)
            End If
        Next
        Return root
    End Function

    ''' <summary>The features whose properties say they began and have not yet ended ("ends" taken before "expires").</summary>
    Private Shared Function Active(features As JArray, beginName As String, endName As String) As JArray
        Dim nowUtc As DateTime = DateTime.UtcNow
        Return New JArray(features.Where(Function(f)
                                             Dim p As JToken = f("properties")
                                             Dim endText As String = If(CStr(p("ends")), CStr(p(endName)))
                                             Return ParseTime(CStr(p(beginName)), nowUtc) <= nowUtc AndAlso ParseTime(endText, DateTime.MaxValue) > nowUtc
                                         End Function))
    End Function

    Private Shared Function Collection(features As JArray) As JObject
        Return New JObject(New JProperty("type", "FeatureCollection"), New JProperty("features", features))
    End Function

    Private Shared Function ParseTime(text As String, fallback As DateTime) As DateTime
        Dim value As DateTime
        If String.IsNullOrEmpty(text) OrElse Not DateTime.TryParse(text, Invariant, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, value) Then Return fallback
        Return DateTime.SpecifyKind(value, DateTimeKind.Utc)
    End Function

#End Region

End Class
