Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    ' The ADS-B and ISS jobs below drive Main, whose APRS-IS session is Shared.
    <Collection("Main window")>
    Public Class AdsbTests
        ''' <summary>
        ''' Non-public instance members. Reflection uses these flags to reach Main's private
        ''' handlers and fields, and the grid inside AdsbListForm.
        ''' </summary>
        Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance


        ''' <summary>
        ''' An HTTP server on 127.0.0.1 (a free port) that answers each request with the next
        ''' canned reply and keeps the request heads.
        ''' </summary>
        Private NotInheritable Class CannedHttpServer
            Implements IDisposable
            ''' <summary>
            ''' Port 0 lets the operating system pick a free port. The real port is read back from
            ''' LocalEndpoint once Start has bound the listener.
            ''' </summary>
            Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
            ''' <summary>
            ''' Serve appends the request heads from a pool thread in the order the connections were
            ''' accepted. Tests index them the same way: Requests(0) is the first request and
            ''' Requests(1) the second.
            ''' </summary>
            Public ReadOnly Requests As New List(Of String)()
            ''' <summary>
            ''' BaseUrl ends in a slash so tests can append relative paths such as "v2/sqk/7700".
            ''' </summary>
            Public ReadOnly BaseUrl As String

            Public Sub New(ParamArray replies As String())
                ' The listener starts here rather than in Serve. A client that connects before the
                ' background task reaches AcceptTcpClient then waits in the backlog instead of
                ' being refused.
                _listener.Start()
                BaseUrl = "http://127.0.0.1:" & CType(_listener.LocalEndpoint, IPEndPoint).Port & "/"
                Task.Run(Sub() Serve(replies))
            End Sub

            ''' <summary>
            ''' Reply builds a whole response. Content-Length counts UTF-8 bytes, not characters:
            ''' "{}" gives 2. "Connection: close" matches the server, which closes each connection
            ''' after one reply.
            ''' </summary>
            Public Shared Function Reply(status As String, body As String) As String
                Return "HTTP/1.1 " & status & vbCrLf & "Content-Type: application/json" & vbCrLf &
                       "Content-Length: " & Encoding.UTF8.GetByteCount(body) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body
            End Function

            ''' <summary>
            ''' Serve answers one connection per canned reply, in order, then stops accepting. A
            ''' request beyond the number of replies is never answered.
            ''' </summary>
            Private Sub Serve(replies As String())
                Try
                    For Each text As String In replies
                        Using client As TcpClient = _listener.AcceptTcpClient()
                            Dim stream As NetworkStream = client.GetStream()
                            ' Only the head is read, up to the blank line that ends it. No request
                            ' body is consumed, which suits the GET requests these tests make.
                            Dim reader As New StreamReader(stream, Encoding.ASCII)
                            Dim head As New StringBuilder()
                            Dim line As String = reader.ReadLine()
                            ' ReadLine gives an empty string at the blank line after the headers
                            ' and Nothing when the client closes early. Either one ends the head.
                            While Not String.IsNullOrEmpty(line)
                                head.AppendLine(line)
                                line = reader.ReadLine()
                            End While
                            SyncLock Requests
                                Requests.Add(head.ToString())
                            End SyncLock
                            ' The reply goes out as UTF-8, matching the byte count Reply put in
                            ' Content-Length.
                            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
                            stream.Write(bytes, 0, bytes.Length)
                        End Using
                    Next
                Catch ex As SocketException
                    ' Dispose stopped the listener while it waited.
                Catch ex As ObjectDisposedException
                End Try
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Stopping the listener makes a pending AcceptTcpClient throw. Serve's catches
                ' turn that into a quiet end of the background task.
                _listener.Stop()
            End Sub
        End Class

        <Fact>
        Public Sub ReadsbReplyGivesTheAircraftWithAPosition()
            ' Only the first two aircraft carry lat/lon. The third has just hex and flight, so it
            ' must be dropped, and the count below is 2.
            Dim json As String =
                "{""now"":1700000000.5,""aircraft"":[" &
                "{""hex"":""3C6586"",""flight"":""DLH4AB  "",""lat"":51.5,""lon"":-0.125,""alt_baro"":35000,""gs"":452.3," &
                """track"":271.4,""baro_rate"":-64,""squawk"":""7700"",""category"":""A3"",""seen_pos"":2.0,""dbFlags"":1}," &
                "{""hex"":""a1b2c3"",""lat"":40.25,""lon"":-73.5,""alt_baro"":""ground"",""gs"":12,""squawk"":""1200"",""seen"":1.0}," &
                "{""hex"":""ffffff"",""flight"":""NOPOS""}]}"
            ' A fixed receive time makes position ages exact. seen_pos 2.0 puts the first
            ' aircraft's last position at 11:59:58 UTC.
            Dim received As New DateTime(2024, 5, 1, 12, 0, 0, DateTimeKind.Utc)
            Dim reportedNow As Double? = Nothing

            ' reportedNow is passed in empty and read back afterwards, so Parse hands the reply's
            ' top-level "now" out through it.
            Dim aircraft As List(Of AdsbAircraft) =
                AdsbReadsbJson.Parse(json, "Local receiver", "1090", True, received, reportedNow).ToList()

            Assert.Equal(1700000000.5, reportedNow.Value)
            Assert.Equal(2, aircraft.Count)
            Dim first As AdsbAircraft = aircraft(0)
            ' The hex is compared lower-cased and the callsign without its padding, so Parse
            ' lowercases "3C6586" and trims "DLH4AB  ".
            Assert.Equal("3c6586", first.Hex)
            Assert.Equal("DLH4AB", first.Callsign)
            Assert.Equal(51.5, first.Latitude)
            Assert.Equal(-0.125, first.Longitude)
            Assert.Equal(35000, first.AltitudeFeet.Value)
            Assert.Equal(452.3, first.GroundSpeedKnots.Value)
            Assert.Equal(-64, first.VerticalRateFpm.Value)
            ' Squawk 7700 maps to the name "EMERGENCY", and dbFlags 1 makes IsMilitary true.
            Assert.Equal("EMERGENCY", first.EmergencyName)
            Assert.True(first.IsMilitary)
            Assert.Equal(received.AddSeconds(-2), first.LastPositionUtc)
            Assert.Equal("1090", first.Band)
            Assert.True(first.IsFromLocalReceiver)
            ' The second has no callsign and reports "ground" instead of an altitude.
            Dim second As AdsbAircraft = aircraft(1)
            Assert.Equal(String.Empty, second.Callsign)
            ' With no callsign, DisplayName falls back to the hex in upper case: "a1b2c3" shows as
            ' "A1B2C3".
            Assert.Equal("A1B2C3", second.DisplayName)
            Assert.True(second.IsOnGround)
            Assert.False(second.AltitudeFeet.HasValue)
            Assert.Equal(12.0, second.GroundSpeedKnots.Value)
            Assert.Equal("1200", second.Squawk)
        End Sub

        <Fact>
        Public Sub ReceiverWhoseNowStandsStillIsStale()
            ' Both replies carry the same "now", so from the receiver's side the clock has not
            ' moved between polls.
            Dim body As String = "{""now"":1700000000.0,""aircraft"":[]}"
            Using server As New CannedHttpServer(CannedHttpServer.Reply("200 OK", body), CannedHttpServer.Reply("200 OK", body))
                Dim source As New LocalReceiverSource(server.BaseUrl, False)
                ' The first poll succeeds and makes one request. That is when the source records
                ' the "now" value and when it was seen.
                Assert.Equal(1, source.GetAircraft(New AdsbQuery()).RequestCount)
                ' The same "now" was first seen a minute ago, past the 45 seconds allowed.
                GetType(LocalReceiverSource).GetField("_lastNowChangedUtc", BindingFlags.NonPublic Or BindingFlags.Instance).
                    SetValue(source, DateTime.UtcNow.AddSeconds(-60))

                ' The second poll still goes out, as Requests(1) shows. The exception comes from
                ' judging its reply against the backdated time.
                Assert.Throws(Of AdsbStaleDataException)(Function() source.GetAircraft(New AdsbQuery()))
                Assert.StartsWith("GET /data/aircraft.json ", server.Requests(1))
            End Using
        End Sub

        <Fact>
        Public Sub HttpErrorStatusBecomesAdsbHttpException()
            ' A 429 reply must surface as an AdsbHttpException carrying the numeric status, not as
            ' a parsed empty body.
            Using server As New CannedHttpServer(CannedHttpServer.Reply("429 Too Many Requests", "{}"))
                Dim ex As AdsbHttpException =
                    Assert.Throws(Of AdsbHttpException)(Function() AdsbHttp.GetString(server.BaseUrl & "v2/sqk/7700", 5000, Nothing))

                Assert.Equal(429, ex.StatusCode)
                ' The single request head must carry Main's user-agent string. The check is made
                ' on what the server actually received.
                Assert.Contains("User-Agent: " & Main.HttpUserAgent, server.Requests(0))
            End Using
        End Sub

        Private Shared Sub Run(mainForm As Main, handler As String, ParamArray args As Object())
            ' With no extra arguments Run passes (Nothing, EventArgs.Empty), the sender/e pair an
            ' event handler takes. Otherwise the given arguments are passed as they are.
            GetType(Main).GetMethod(handler, Flags).Invoke(mainForm, If(args.Length = 0, {Nothing, EventArgs.Empty}, args))
        End Sub

        ''' <summary>
        ''' Switches ADS-B on through Tools > Connect ADSB with no source to poll, hands Main one
        ''' snapshot with one airliner heard just now, as the overlay hands each scan, runs body
        ''' and switches ADS-B off again; the settings it touched are put back.
        ''' </summary>
        Private Shared Sub WithAircraftOnTheMap(mainForm As Main, body As Action(Of AdsbAircraft))
            Dim settings As PinPointSettings = PinPointSettings.Default
            Dim names As String() = {"adsbNoticeAccepted", "adsbUseLocal", "adsbUseAdsbLol", "adsbUseAdsbFi", "adsbRegion", "adsbUseSquawkFilter", "adsbSquawkList"}
            ' The saved values keep the same order as names, so the Finally loop can write each
            ' one back by index.
            Dim saved As Object() = names.Select(Function(name) settings(name)).ToArray()
            settings.adsbNoticeAccepted = True
            ' All three sources are off, so no polling brings in aircraft. Main then sees only the
            ' snapshot handed over below.
            settings.adsbUseLocal = False
            settings.adsbUseAdsbLol = False
            settings.adsbUseAdsbFi = False
            Try
                ' The same handler is called again in Finally to switch ADS-B off. It toggles, so
                ' two calls leave it as it was.
                Run(mainForm, "ShowAircraftToolStripMenuItem_Click")
                Dim heard As List(Of AdsbAircraft) = AdsbReadsbJson.Parse(
                    "{""aircraft"":[{""hex"":""3c6586"",""flight"":""DLH4AB  "",""lat"":51.5,""lon"":-0.125,""alt_baro"":35000,""gs"":452.3,""track"":271.4,""category"":""A3"",""seen_pos"":0}]}",
                    "Local receiver", "1090", True, Date.UtcNow).ToList()
                Run(mainForm, "OnAdsbSnapshotApplied", New AdsbSnapshot With {.ShownAircraft = heard, .HeardCount = 1, .MatchCount = 1, .GeneratedUtc = Date.UtcNow, .LastSuccessUtc = Date.UtcNow})
                ' The body receives the very instance inside the snapshot. Handlers that look an
                ' aircraft up by reference will therefore find it.
                body(heard.Single())
            Finally
                Run(mainForm, "ShowAircraftToolStripMenuItem_Click")
                For index As Integer = 0 To names.Length - 1
                    settings(names(index)) = saved(index)
                Next
                ' Saving writes the restored values back to the settings store, so nothing the
                ' test set lasts into later runs.
                settings.Save()
            End Try
        End Sub

        ' View > Aircraft List opened while ADS-B is on lists the aircraft of the last scan
        ' at once, without waiting for the next one.
        <Fact>
        Public Sub AircraftListOpenedWhileAdsbIsOnListsTheAircraftAtOnce()
            Dim mainForm As New Main()
            Try
                WithAircraftOnTheMap(mainForm,
                    Sub(aircraft)
                        Run(mainForm, "ShowAircraftListToolStripMenuItem_Click")
                        ' The list form is read from Main's private field because Main creates and
                        ' shows it itself. No handle to it is returned.
                        Dim list As AdsbListForm = CType(GetType(Main).GetField("_adsbList", Flags).GetValue(mainForm), AdsbListForm)
                        Try
                            Dim grid As DataGridView = CType(GetType(AdsbListForm).GetField("_grid", Flags).GetValue(list), DataGridView)
                            Assert.True(list.Visible)
                            ' Exactly one row is expected, with the padded "DLH4AB  " trimmed.
                            ' This shows the last snapshot filled the grid as soon as the list
                            ' opened.
                            Assert.Equal({"DLH4AB"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(row) CStr(row.Cells("Callsign").Value)))
                        Finally
                            ' The list is disposed in its own Finally, so it closes even when an
                            ' assertion above fails.
                            list.Dispose()
                        End Try
                    End Sub)
            Finally
                mainForm.Dispose()
            End Try
        End Sub

        ' "Send to APRS" on an aircraft (from the list or its details), confirmed, sends it
        ' on APRS-IS as an object at once; choosing it again stops it and sends its kill.
        <Fact>
        Public Sub AircraftSentToAprsGoesOutAsAnObjectAndStopSendsItsKill()
            Dim settings As PinPointSettings = PinPointSettings.Default
            ' TncSettings.AprsIsSendObjects is saved alongside the user settings because the test
            ' changes both. All five are put back in Finally.
            Dim saved As Object() = {settings.aprsMyCallsign, settings.adsbAprsAllowed, settings.adsbAprsChannelsChosen, settings.adsbAprsSendAprsIs, TncSettings.AprsIsSendObjects}
            Dim server As TcpClient = ReceivePathTests.ConnectFakeAprsIs()
            Dim mainForm As New Main()
            Try
                settings.aprsMyCallsign = "K1ME-9"
                settings.adsbAprsAllowed = True
                settings.adsbAprsChannelsChosen = True
                settings.adsbAprsSendAprsIs = True
                TncSettings.AprsIsSendObjects = True
                ' The reader sits on the server side of the fake APRS-IS link, so each line Main
                ' sends arrives here.
                Dim link As New StreamReader(server.GetStream())
                WithAircraftOnTheMap(mainForm,
                    Sub(aircraft)
                        ' The first aircraft sent asks to confirm the channels; a timer in its loop says OK.
                        Using confirm As New Timer With {.Interval = 100}
                            AddHandler confirm.Tick,
                                Sub()
                                    ' The modal forms are copied to a list first. Setting
                                    ' DialogResult closes a form, which changes
                                    ' Application.OpenForms during the loop.
                                    For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                        box.DialogResult = DialogResult.OK
                                    Next
                                End Sub
                            confirm.Start()
                            Run(mainForm, "OnAdsbListActionRequested", aircraft, AdsbAircraftAction.ToggleSendToAprs)
                        End Using
                        Dim sent As String = link.ReadLine()
                        Assert.StartsWith("K1ME-9>", sent)
                        ' The object name is padded to nine characters, "DLH4AB   ", and followed
                        ' by "*", the mark of a live object.
                        Assert.Contains(",TCPIP*:;DLH4AB   *", sent)
                        ' The position converts to degrees and decimal minutes. 51.5 gives
                        ' 5130.00N, and -0.125 gives 0°7.5', written 00007.50W. The "z" before it
                        ' ends a UTC timestamp.
                        Assert.Contains("z5130.00N/00007.50W", sent)

                        Run(mainForm, "OnAdsbListActionRequested", aircraft, AdsbAircraftAction.ToggleSendToAprs)
                        ' The second toggle stops sending. The same object then goes out once more
                        ' with "_", which marks it killed.
                        Assert.Contains(",TCPIP*:;DLH4AB   _", link.ReadLine())
                    End Sub)
            Finally
                settings.aprsMyCallsign = saved(0)
                settings.adsbAprsAllowed = saved(1)
                settings.adsbAprsChannelsChosen = saved(2)
                settings.adsbAprsSendAprsIs = saved(3)
                TncSettings.AprsIsSendObjects = saved(4)
                settings.Save()
                ' The fake link is torn down before Main is disposed, through the helper the
                ' messaging tests share.
                MessagingTests.DisconnectAprsIs(server)
                mainForm.Dispose()
            End Try
        End Sub

        ' TLE lines end in a check digit: the digits summed, each minus sign counting one, mod 10.
        Private Shared Function WithChecksum(line As String) As String
            ' Worked example: "1-2" sums to 1 + 1 + 2 = 4, so the line gets "4" appended.
            Return line & (line.Sum(Function(c) If(Char.IsDigit(c), AscW(c) - AscW("0"c), If(c = "-"c, 1, 0))) Mod 10)
        End Function

        ' Map > ISS & Satellites with an ISS element set saved as the last CelesTrak answer:
        ' the marker stands where that orbit puts the ISS now. The set starts the orbit at its
        ' ascending node this very second, so a plain Kepler orbit gives the place; what SGP4
        ' adds to it (about 0.06 degrees here) is well inside the 0.2 degrees allowed.
        <Fact>
        Public Sub IssMarkerStandsWhereItsElementSetPutsIt()
            Dim cacheFile As String = DataLocationService.GetFilePath("PinPointSatelliteElements.json")
            ' The existing cache is kept as raw bytes. Finally either writes it back or deletes
            ' the file this test created.
            Dim savedCache As Byte() = If(File.Exists(cacheFile), File.ReadAllBytes(cacheFile), Nothing)
            Dim startOfYear As New Date(Date.UtcNow.Year, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            ' The TLE epoch is a day of the year with a fraction, where 1 January 00:00 is day
            ' 1.0. Noon on 1 February gives 032.50000000.
            Dim day As String = ((Date.UtcNow - startOfYear).TotalDays + 1).ToString("000.00000000", CultureInfo.InvariantCulture)
            ' The epoch is parsed back from the rounded eight-decimal string. The expected
            ' position is then computed from exactly the epoch the element set states.
            Dim epoch As Date = startOfYear.AddDays(Double.Parse(day, CultureInfo.InvariantCulture) - 1)
            Dim line1 As String = WithChecksum("1 25544U 98067A   " & (startOfYear.Year Mod 100).ToString("00") & day & "  .00000000  00000-0  00000-0 0  999")
            ' By TLE field order: inclination 51.64°, ascending node 100°, eccentricity 0.0005,
            ' argument of perigee 0, mean anomaly 0, and 15.5 revolutions a day.
            Dim line2 As String = WithChecksum("2 25544  51.6400 100.0000 0005000   0.0000   0.0000 15.50000000    1")
            File.WriteAllText(cacheFile, "{""IssFetchedUtc"":""" & Date.UtcNow.ToString("o") & """,""Sets"":[{""Name"":""ISS (ZARYA)"",""Line1"":""" & line1 & """,""Line2"":""" & line2 & """}]}")
            Dim mainForm As New Main()
            Try
                ' The time is taken just before the click. The expected position is computed for
                ' this moment, which is slightly earlier than the marker's.
                Dim shownAt As Date = Date.UtcNow
                Run(mainForm, "ShowIssToolStripMenuItem_Click")

                ' Single requires exactly one ISS marker across all of the map's overlays.
                Dim marker As IssMarker = mainForm.MapControl1.Overlays.SelectMany(Function(overlay) overlay.Markers).OfType(Of IssMarker)().Single()
                Dim inclination As Double = 51.64 * Math.PI / 180
                ' Perigee and mean anomaly are both 0, so the angle past the node is simply 2π
                ' times 15.5 revolutions a day times the days since epoch.
                Dim fromNode As Double = 2 * Math.PI * 15.5 * (shownAt - epoch).TotalDays
                ' Greenwich mean sidereal angle in degrees, counted in days from 2000-01-01 12:00
                ' UTC.
                Dim siderealDegrees As Double = 280.46061837 + 360.98564736629 * (shownAt - New Date(2000, 1, 1, 12, 0, 0, DateTimeKind.Utc)).TotalDays
                Dim latitude As Double = Math.Asin(Math.Sin(inclination) * Math.Sin(fromNode)) * 180 / Math.PI
                ' The longitude is the node's 100° plus the in-plane angle projected onto the
                ' equator, less the Earth's rotation given by the sidereal angle.
                Dim longitude As Double = 100 + Math.Atan2(Math.Cos(inclination) * Math.Sin(fromNode), Math.Cos(fromNode)) * 180 / Math.PI - siderealDegrees
                Assert.InRange(marker.Position.Lat - latitude, -0.2, 0.2)
                ' The difference is wrapped into -180..180. The +540 after the first Mod handles
                ' VB's negative remainders: -359.9 becomes +0.1, and 359.9 becomes -0.1.
                Assert.InRange(((marker.Position.Lng - longitude) Mod 360 + 540) Mod 360 - 180, -0.2, 0.2)
            Finally
                ' The menu handler toggles, so calling it again removes the ISS display before
                ' Main is disposed.
                Run(mainForm, "ShowIssToolStripMenuItem_Click")
                mainForm.Dispose()
                If savedCache IsNot Nothing Then File.WriteAllBytes(cacheFile, savedCache) Else File.Delete(cacheFile)
            End Try
        End Sub

    End Class
End Namespace
