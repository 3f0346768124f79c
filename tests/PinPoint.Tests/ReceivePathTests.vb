Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports GMap.NET.WindowsForms
Imports PinPointForms = PinPoint.My.MyProject
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    ''' <summary>
    ''' Packets fed to the main window as its readers feed them: APRS-IS lines to
    ''' processAPRSISDataWorker, TNC and simulation lines to processSerialDataWorker.
    ''' </summary>
    <Collection("Main window")>
    Public Class ReceivePathTests
        Implements IDisposable

        Private ReadOnly _main As Global.PinPoint.Main
        ''' <summary>
        ''' Field initializers run before the constructor body, so this holds the callsign from
        ''' before it is set to K1ME-9.
        ''' </summary>
        Private ReadOnly _savedCallsign As String = PinPointSettings.Default.aprsMyCallsign

        ''' <summary>
        ''' xUnit builds a new instance, and so a new Main, for each test, and calls Dispose after
        ''' it.
        ''' </summary>
        Public Sub New()
            ' Set before Main is built. The test messages are addressed to K1ME-9.
            PinPointSettings.Default.aprsMyCallsign = "K1ME-9"
            _main = New Global.PinPoint.Main()
            ' What MapControl1_Load prepares for the receive path, and the message toast.
            PrepareReceivePath(_main)
            ' Gives the message tests a toast form to fill.
            GetType(Global.PinPoint.Main).GetField("_messageToast", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(_main, New MessageToastForm())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Clears the session flags ConnectFakeAprsIs sets and the speed the GPRMC test leaves
            ' behind.
            Global.PinPoint.Main._APRSIScontinue = False
            Global.PinPoint.Main._APRSISConnected = False
            Global.PinPoint.Main._iGateLoggedIn = False
            Global.PinPoint.Main._mySpeed = 0
            PinPointSettings.Default.aprsMyCallsign = _savedCallsign
            _main.Dispose()
        End Sub

        ''' <summary>
        ''' What MapControl1_Load prepares for the receive path: the station layer, the symbol list,
        ''' the Last Heard sections and filter, and the packet filter.
        ''' </summary>
        Friend Shared Sub PrepareReceivePath(mainForm As Global.PinPoint.Main)
            ' A new overlay each time, so a marker check only sees markers added since.
            Global.PinPoint.Main.iconOverlay = New GMapOverlay("iconOverlay")
            mainForm.symbolList = New ImageList()
            Dim tree As TreeView = PinPointForms.Forms.LastHeard.TreeView1
            Dim parents = CType(GetType(Global.PinPoint.Main).GetField("_treeParents", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mainForm), Dictionary(Of String, TreeNode))
            For Each key As String In {"REP:POS", "TCP:POS", "REP:MSC", "TCP:MSC", "REP:WTR", "TCP:WTR", "ERR"}
                ' Find searches the whole tree; (0) throws if a section is missing. As the tests
                ' show, RF packets file under REP sections and APRS-IS packets under TCP.
                parents(key) = tree.Nodes.Find(key, True)(0)
            Next
            ' Built over the same section nodes and node cache the receive path fills.
            mainForm._lastHeardFilter = New LastHeardFilterController(tree, parents, mainForm._treeNodeCache)
            PacketFilterService.Load()
        End Sub

        Private Function Field(name As String) As Object
            Return GetType(Global.PinPoint.Main).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_main)
        End Function

        ''' <summary>
        ''' Fails unless the callsign is both in the station list and shown as a marker on the map.
        ''' </summary>
        Private Shared Function Station(callsign As String) As Global.PinPoint.Main.Report
            Assert.True(Global.PinPoint.Main.stations.Contains(callsign), callsign & " is not in the station list")
            Dim report As Global.PinPoint.Main.Report = CType(Global.PinPoint.Main.stations(callsign), Global.PinPoint.Main.Report)
            Assert.True(Global.PinPoint.Main.iconOverlay.Markers.Contains(report.symbol), callsign & " has no marker on the map")
            Return report
        End Function

        ' An APRS-IS line as the reader hands it over: as text and byte for byte.
        Private Sub FromAprsIs(line As String)
            _main.processAPRSISDataWorker(line, line)
        End Sub

        Private Function LastHeardLines(key As String) As List(Of String)
            ' Text of each child under a cached node whose key is section plus callsign, such as
            ' "REP:POS:K1ABC-7".
            Return _main._treeNodeCache(key).Nodes.Cast(Of TreeNode)().Select(Function(node) node.Text).ToList()
        End Function

        <Fact>
        Public Sub UncompressedPositionFromRfShowsTheStationWithItsDeviceAndPower()
            ' 4903.50N is 49 + 3.50/60 = 49.0583, and 07201.75W is -(72 + 1.75/60) = -72.0292. In
            ' PHG5132, power digit 5 gives 25 W and directivity digit 2 gives East.
            _main.processSerialDataWorker("K1ABC-7>APDW16,WIDE1-1:!4903.50N/07201.75W-PHG5132 Home")

            Dim report = Station("K1ABC-7")
            Assert.Equal(49.0583, report.latitude, 3)
            Assert.Equal(-72.0292, report.longitude, 3)
            Assert.Equal("Home", report.comment)
            Dim lines = LastHeardLines("REP:POS:K1ABC-7")
            Assert.Contains("Device: WB2OSZ Dire Wolf", lines)
            Assert.Contains("Power: 25 w", lines)
            Assert.Contains("Directivity: East", lines)
        End Sub

        <Fact>
        Public Sub CompressedPositionFromAprsIsShowsTheStation()
            FromAprsIs("K1CMP>APRS,TCPIP*,qAC,T2TEST:=/5L!!<*e7>7P[")

            Dim report = Station("K1CMP")
            Assert.Equal(49.5, report.latitude, 4)
            Assert.Equal(-72.75, report.longitude, 4)
            ' Came from APRS-IS, so it files under TCP:POS.
            Assert.Contains("Course: 88°", LastHeardLines("TCP:POS:K1CMP"))
        End Sub

        <Fact>
        Public Sub MicEEmergencyShowsTheStationAsAnEmergencyWithItsRadio()
            ' Mic-E puts latitude and status bits in the destination field, as
            ' PositionEncoderTests checks on the sending side.
            _main.processSerialDataWorker("K1MIC>422Q6Q,WIDE2-1:`c[Qm v[/>Help=")

            Dim report = Station("K1MIC")
            Assert.Equal(42.3602, report.latitude, 3)
            Assert.Equal(-71.0588, report.longitude, 3)
            Assert.True(report.isEmergency)
            Dim lines = LastHeardLines("REP:POS:K1MIC")
            Assert.Contains("Status: EMERGENCY", lines)
            Assert.Contains("Device: Kenwood TH-D72", lines)
            Assert.Contains("Text: Help", lines)
        End Sub

        ' A report beyond the speed limit is dropped; the next one is measured from the last accepted report, an hour ago.
        <Fact>
        Public Sub AnImplausibleJumpDoesNotHoldBackTheNextPlausiblePosition()
            _main.processSerialDataWorker("K1CAR>APRS:!4903.50N/07201.75W>")
            Dim report = Station("K1CAR")
            ' Dated an hour back, then removed and added back under the same key, so the station
            ' list holds the report with that time.
            report.lastHeard = DateTime.Now.AddHours(-1)
            Global.PinPoint.Main.stations.Remove("K1CAR")
            Global.PinPoint.Main.stations.Add(report, "K1CAR")

            ' 40.0583 is nine degrees, about 1000 km, south of 49.0583 within the hour, so it is
            ' dropped.
            _main.processSerialDataWorker("K1CAR>APRS:!4003.50N/07201.75W>")
            Assert.Equal(49.0583, Station("K1CAR").latitude, 3)
            ' 49.8917 is about 0.83 degrees, roughly 93 km, from the last accepted report an hour
            ' back, so it is accepted.
            _main.processSerialDataWorker("K1CAR>APRS:!4953.50N/07201.75W>")
            Assert.Equal(49.8917, Station("K1CAR").latitude, 3)
        End Sub

        <Fact>
        Public Sub ObjectAppearsAndItsKillRemovesIt()
            ' The object name is padded to nine characters. "*" marks it live and "_" marks it
            ' killed.
            FromAprsIs("K1OBJ>APRS,TCPIP*:;LEADER   *092345z4903.50N/07201.75W>088/036")
            Dim marker As GMapMarker = Station("LEADER").symbol

            FromAprsIs("K1OBJ>APRS,TCPIP*:;LEADER   _092345z4903.50N/07201.75W>088/036")

            Assert.False(Global.PinPoint.Main.stations.Contains("LEADER"))
            Assert.False(Global.PinPoint.Main.iconOverlay.Markers.Contains(marker))
        End Sub

        <Fact>
        Public Sub WeatherReportReachesTheStationWeatherLines()
            ' h50 is 50 % humidity and b09900 is 990.0 mBar in tenths. 220 is the wind direction.
            FromAprsIs("K1WX>APRS,TCPIP*:@092345z4903.50N/07201.75W_220/004g005t077r000p000P000h50b09900wRSW")

            Station("K1WX")
            ' Reads the private latest-weather entry for K1WX, then builds the menu lines through
            ' the private builder.
            Dim latest As Object = CType(Field("_latestWeather"), IDictionary)("K1WX")
            Dim report As Object = latest.GetType().GetField("Report").GetValue(latest)
            Dim lines = CType(GetType(Global.PinPoint.Main).GetMethod("BuildWeatherMenuLines", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_main, {report}), List(Of String))
            Dim shown As String = String.Join(" | ", lines)
            Assert.Contains("50 %", shown)
            Assert.Contains("990.0 mBar", shown)
            Assert.Contains("220°", shown)
        End Sub

        <Fact>
        Public Sub WeatherAndOtherPacketsGetTheirLastHeardSections()
            ' Positioned weather from APRS-IS files under TCP:WTR. Positionless "_" weather from
            ' RF files under REP:WTR.
            FromAprsIs("K1WXS-13>APRS,TCPIP*:!3921.50N/10453.00W_220/004g010t045r000p000P000h55b10150Weather station")
            _main.processSerialDataWorker("K1WXR>APRS,WIDE2-1:_12151200c090s005g008t050h60b10100")
            FromAprsIs("K1BULL>APRS,TCPIP*::BLN1     :Net tonight at 8pm")

            Dim weather As String = String.Join(" | ", LastHeardLines("TCP:WTR:K1WXS-13"))
            Assert.Contains("55 %", weather)
            Assert.Contains("1015.0 mBar", weather)
            Assert.Contains("60 %", String.Join(" | ", LastHeardLines("REP:WTR:K1WXR")))
            ' The bulletin files as a miscellaneous packet with two lines: its path, and its text
            ' from the addressee on.
            Assert.Equal({"Path: TCPIP*", "Text: :BLN1     :Net tonight at 8pm"}, LastHeardLines("TCP:MSC:K1BULL"))
            Assert.Equal("TCP:MSC", _main._treeNodeCache("TCP:MSC:K1BULL").Parent.Name)
        End Sub

        <Fact>
        Public Sub MessageToMeIsStoredCountedAndAcked()
            ' The session is needed so the ack can go out. Using closes the server end; Dispose
            ' clears the flags.
            Using server As TcpClient = ConnectFakeAprsIs()
                ' "{12" is the message number, answered with "ack12" to K1ABC padded to nine
                ' characters.
                FromAprsIs("K1ABC>APRS,TCPIP*,qAC,T2TEST::K1ME-9   :Hello from the net{12")

                Dim stored = MessageStore.Inbox.First(Function(m) m.FromCall = "K1ABC" AndAlso m.MsgNumber = "12")
                Assert.Equal("Hello from the net", stored.Body)
                Assert.Equal(MessageVia.AprsIs, stored.Via)
                Assert.Contains("New Msg", _main.MsgStatusLabel.Text)
                Assert.EndsWith("::K1ABC    :ack12", New StreamReader(server.GetStream()).ReadLine())
            End Using
        End Sub

        <Fact>
        Public Sub AckMarksTheSentMessageAndEndsItsRetries()
            Dim sent As New AprsMessage With {.FromCall = "K1ME-9", .ToCall = "K1XYZ", .Body = "Are you there", .MsgNumber = "77", .Via = MessageVia.AprsIs}
            MessageStore.Add(sent, MessageFolder.Sent)
            ' Schedules one retry for the message. The ack must remove it.
            _main.ResendMessage(sent)
            Dim pending = CType(Field("_pendingRetries"), IDictionary)
            Assert.Equal(1, pending.Count)

            ' "ack77" matches MsgNumber "77".
            FromAprsIs("K1XYZ>APRS,TCPIP*,qAC,T2TEST::K1ME-9   :ack77")

            Assert.True(sent.IsAcknowledged)
            Assert.Equal(0, pending.Count)
        End Sub

        <Fact>
        Public Sub MalformedPositionGoesToThePacketErrors()
            ' "49XX" is not a latitude, so no station is made and the packet lands in the ERR
            ' section.
            _main.processSerialDataWorker("K1BAD>APRS:!49XX.50N/07201.75W-")

            Assert.False(Global.PinPoint.Main.stations.Contains("K1BAD"))
            Assert.Contains("Error: Invalid position", LastHeardLines("ERR:K1BAD"))
        End Sub

        <Fact>
        Public Sub GprmcFromTheGpsMovesMyPosition()
            ' 4807.038 N is 48 + 7.038/60 = 48.1173, and 01131.000 E is 11.5167. The expected 26
            ' matches 22.4 knots in miles per hour, rounded.
            _main.processSerialDataWorker("$GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,230394,003.1,W*6A")

            Assert.Equal(48.1173, Global.PinPoint.Main._myLatitude, 3)
            Assert.Equal(11.5167, Global.PinPoint.Main._myLongitude, 3)
            Assert.Equal(26, Global.PinPoint.Main._mySpeed)
            Assert.Equal(84.4, Global.PinPoint.Main._myHeading, 1)
            Assert.Equal(48.1173, Global.PinPoint.Main.myMarker.Position.Lat, 3)
        End Sub

        ' A connected socket pair stands in for a logged-in APRS-IS session; returns the server end.
        Friend Shared Function ConnectFakeAprsIs() As TcpClient
            ' Port 0 picks a free loopback port. The listener is stopped once the one connection
            ' is accepted.
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim client As New TcpClient()
            client.Connect(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
            Dim server As TcpClient = listener.AcceptTcpClient()
            listener.Stop()
            ' A ReadLine on the returned end throws after 5 s instead of hanging when Main sends
            ' nothing.
            server.ReceiveTimeout = 5000
            ' Sets the same shared session fields the sending test sets by hand. DisconnectAprsIs
            ' or Dispose clears them.
            Global.PinPoint.Main.APRSISclient = client
            Global.PinPoint.Main.APRSISstream = client.GetStream()
            Global.PinPoint.Main._APRSIScontinue = True
            Global.PinPoint.Main._APRSISConnected = True
            Global.PinPoint.Main._iGateLoggedIn = True
            Return server
        End Function
    End Class
End Namespace
