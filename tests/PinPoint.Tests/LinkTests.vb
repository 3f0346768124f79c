Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports GMap.NET.WindowsForms
Imports PinPointForms = PinPoint.My.MyProject
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    ''' <summary>
    ''' The links of the main window, each driven through its own entry (menu item, status label,
    ''' key, timer tick): a loopback TcpListener plays the APRS-IS server or the KISS TNC, and a
    ''' temporary wxnow.txt plays the weather station's file. The window gets a handle, so the
    ''' work its readers post back with BeginInvoke runs while a test waits.
    ''' </summary>
    <Collection("Main window")>
    Public Class LinkTests
        Implements IDisposable

        Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Private Const Position As String = "4903.50N/07201.75W"

        Private ReadOnly _main As Global.PinPoint.Main
        Private ReadOnly _savedSettings As New Dictionary(Of String, Object)
        Private ReadOnly _savedOverlay As GMapOverlay = Global.PinPoint.Main.iconOverlay
        Private ReadOnly _savedPosition As Double() = {Global.PinPoint.Main._myLatitude, Global.PinPoint.Main._myLongitude, Global.PinPoint.Main._myAltitude, Global.PinPoint.Main._myHeading}
        Private ReadOnly _savedSpeed As Integer = Global.PinPoint.Main._mySpeed
        Private ReadOnly _savedBeaconing As Boolean = Global.PinPoint.Main._beaconingEnabled
        Private ReadOnly _savedServer As String() = {Global.PinPoint.Main._APRSISserverName, Global.PinPoint.Main._APRSISserverIP}
        Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
        Private _server As TcpClient
        Private _client As TcpClient

        Public Sub New()
            UseSetting("aprsMyCallsign", "K1ME-9")
            Global.PinPoint.Main._myLatitude = 49.0583
            Global.PinPoint.Main._myLongitude = -72.0292
            _main = New Global.PinPoint.Main()
            ' With a handle, what the readers post with BeginInvoke reaches this thread.
            Dim handle As IntPtr = _main.Handle
            ReceivePathTests.PrepareReceivePath(_main)
            _listener.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' What EndPinpoint stops, then the shared state as it was.
            CallMain("StopLocalWeather")
            CallMain("DisposeBeaconSchedules")
            For Each tncField As String In {"_tnc1", "_tnc2"}
                CType(Field(tncField), IDisposable)?.Dispose()
            Next
            If Global.PinPoint.Main._APRSISConnected AndAlso _client Is Nothing Then CallMain("DisconnectAPRSIS")
            Global.PinPoint.Main._APRSIScontinue = False
            Global.PinPoint.Main._APRSISConnected = False
            Global.PinPoint.Main._iGateLoggedIn = False
            Global.PinPoint.Main._beaconingEnabled = _savedBeaconing
            Global.PinPoint.Main.APRSISstream = Nothing
            Global.PinPoint.Main.APRSISclient = Nothing
            _client?.Close()
            _server?.Close()
            _listener.Stop()
            For Each node As TreeNode In _main._treeNodeCache.Values.ToList()
                node.Remove()
            Next
            Dim callsigns As String() = {"K1TNC", "K1GAT", "K1NOG", "K1RFO"}
            For Each callsign As String In callsigns
                If Global.PinPoint.Main.stations.Contains(callsign) Then Global.PinPoint.Main.stations.Remove(callsign)
            Next
            For Each heard In Global.PinPoint.Main.recentPackets.Cast(Of Global.PinPoint.Main.Dedupe)().Where(Function(d) callsigns.Any(Function(c) d.packet.StartsWith(c & ">"))).ToList()
                Global.PinPoint.Main.recentPackets.Remove(heard.packet)
            Next
            Global.PinPoint.Main.iconOverlay = _savedOverlay
            Global.PinPoint.Main._myLatitude = _savedPosition(0)
            Global.PinPoint.Main._myLongitude = _savedPosition(1)
            Global.PinPoint.Main._myAltitude = _savedPosition(2)
            Global.PinPoint.Main._myHeading = _savedPosition(3)
            Global.PinPoint.Main._mySpeed = _savedSpeed
            Global.PinPoint.Main._APRSISserverName = _savedServer(0)
            Global.PinPoint.Main._APRSISserverIP = _savedServer(1)
            For Each saved In _savedSettings
                PinPointSettings.Default(saved.Key) = saved.Value
            Next
            _main.Dispose()
        End Sub

        ' Sets a setting for this test; Dispose puts the old value back.
        Private Sub UseSetting(name As String, value As Object)
            If Not _savedSettings.ContainsKey(name) Then _savedSettings(name) = PinPointSettings.Default(name)
            PinPointSettings.Default(name) = value
        End Sub

        Private Function Field(name As String) As Object
            Return GetType(Global.PinPoint.Main).GetField(name, Flags).GetValue(_main)
        End Function

        Private Function CallMain(name As String, ParamArray args As Object()) As Object
            Return GetType(Global.PinPoint.Main).GetMethod(name, Flags).Invoke(_main, args)
        End Function

        Private ReadOnly Property Port As Integer
            Get
                Return CType(_listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ' Runs the window's posted work until the condition holds, for at most 10 s.
        Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
            Dim deadline As Date = Date.UtcNow.AddSeconds(10)
            While Not condition()
                Assert.True(Date.UtcNow < deadline, "timed out waiting for " & what)
                Application.DoEvents()
                Thread.Sleep(20)
            End While
        End Sub

        ' A logged-in APRS-IS session, as CompleteAPRSISConnect and a verified logresp leave it;
        ' returns a reader of what the server receives.
        Private Function LoggedInAprsIs() As StreamReader
            _client = New TcpClient()
            _client.Connect(IPAddress.Loopback, Port)
            _server = _listener.AcceptTcpClient()
            _server.ReceiveTimeout = 5000
            Global.PinPoint.Main.APRSISclient = _client
            Global.PinPoint.Main.APRSISstream = _client.GetStream()
            Global.PinPoint.Main._APRSIScontinue = True
            Global.PinPoint.Main._APRSISConnected = True
            Global.PinPoint.Main._iGateLoggedIn = True
            Return New StreamReader(_server.GetStream())
        End Function

        Private Function AprsIsSchedule() As BeaconSchedule
            Return CType(Field("_beaconSchedules"), BeaconSchedule()).Single(Function(s) s.Destination = BeaconDestination.AprsIs)
        End Function

        ' Nothing more reaches the server within a short while.
        Private Function NothingMoreSent() As Boolean
            Return Not _server.Client.Poll(300000, SelectMode.SelectRead)
        End Function

        Private Function LastHeardLines(key As String) As List(Of String)
            Return _main._treeNodeCache(key).Nodes.Cast(Of TreeNode)().Select(Function(node) node.Text).ToList()
        End Function

        ' Tools > Connect APRS-IS sends the login with the range filter; the verified
        ' logresp shows the server and lets a line (here an F1 beacon) through.
        <Fact>
        Public Sub ConnectAprsIsLogsInAndVerifiedLoginLetsLinesThrough()
            UseSetting("aprsISdefaultServer", "127.0.0.1")
            UseSetting("aprsISUDPport", Port.ToString())
            UseSetting("aprsISiGatePassword", "12345")
            UseSetting("aprsISrange", 50)
            UseSetting("aprsISuseCustomFilter", False)
            UseSetting("aprsBeaconAPRSIS", True)
            CallMain("CreateBeaconSchedules")

            _main.ConnectAPRSISToolStripMenuItem.PerformClick()
            _server = _listener.AcceptTcpClient()
            _server.ReceiveTimeout = 5000
            Dim reader As New StreamReader(_server.GetStream())
            Dim login As String = reader.ReadLine()
            Assert.StartsWith("user K1ME-9 pass 12345 vers PinPoint APRS ", login)
            Assert.EndsWith(" filter r/49.0583/-72.0292/80 m/80", login)
            WaitFor(Function() Global.PinPoint.Main._APRSISConnected, "the connection")

            Dim reply As Byte() = System.Text.Encoding.ASCII.GetBytes("# logresp K1ME-9 verified, server T2TEST" & vbCrLf)
            _server.GetStream().Write(reply, 0, reply.Length)
            WaitFor(Function() _main.serverLinkLabel.Text = "(T2TEST)", "the logresp")
            Assert.Equal("APRS-IS: On", _main.APRSISStatusLabel.Text)

            CallMain("Options_KeyDown", _main, New KeyEventArgs(Keys.F1))
            Assert.StartsWith("K1ME-9>" & Global.PinPoint.Main.toCallVersionNumber & ",TCPIP*:!" & Position, reader.ReadLine())

            _main.ConnectAPRSISToolStripMenuItem.PerformClick()
            Assert.Equal("APRS-IS: Off", _main.APRSISStatusLabel.Text)
        End Sub

        ' Tools > Connect TNC reaches a network KISS TNC; a frame it hears shows the station
        ' in the RF positions of Last Heard; a click on the TNC label disconnects.
        <Fact>
        Public Sub NetworkKissTncShowsHeardStationAndDisconnects()
            UseSetting("tncType", "network_KISS_mode")
            UseSetting("networkTNCnode", "127.0.0.1")
            UseSetting("networkTNCUDPport", Port.ToString())
            UseSetting("tnc2Enabled", False)
            UseSetting("tnc1Name", "")
            CallMain("CreateTncConnections")

            _main.ToolStripMenuItem1.PerformClick()
            _server = _listener.AcceptTcpClient()
            WaitFor(Function() _main.TNCStatusLabel.Text = "TNC: On", "TNC: On")

            ' K1TNC>APRS:!4903.50N/07201.75W-RF as KISS: AX.25 addresses are shifted left one bit.
            Dim frame As New List(Of Byte) From {&HC0, &H0}
            frame.AddRange("APRS  ".Select(Function(c) CByte(AscW(c) << 1)))
            frame.Add(&H60)
            frame.AddRange("K1TNC ".Select(Function(c) CByte(AscW(c) << 1)))
            frame.AddRange(New Byte() {&H61, &H3, &HF0})
            frame.AddRange(System.Text.Encoding.ASCII.GetBytes("!" & Position & "-RF"))
            frame.Add(&HC0)
            _server.GetStream().Write(frame.ToArray(), 0, frame.Count)

            WaitFor(Function() _main._treeNodeCache.ContainsKey("REP:POS:K1TNC"), "K1TNC in Last Heard")
            Assert.Contains("Received by TNC", LastHeardLines("REP:POS:K1TNC"))

            _main.TNCStatusLabel.PerformClick()
            Assert.Equal("TNC: Off", _main.TNCStatusLabel.Text)
        End Sub

        ' The RX iGate relays an RF packet to APRS-IS with qAR and my call; packets whose path
        ' says NOGATE or RFONLY stay on RF.
        <Fact>
        Public Sub RxIGateRelaysRfPacketsButNotNogateOrRfonly()
            UseSetting("aprsISiGateEnabled", True)
            UseSetting("tnc1RxGateEnabled", True)
            UseSetting("aprsISonlyIgateDirectPackets", False)
            Dim reader As StreamReader = LoggedInAprsIs()

            _main.processSerialDataWorker("K1NOG>APRS,WIDE1-1,NOGATE:!" & Position & "-")
            _main.processSerialDataWorker("K1RFO>APRS,RFONLY:!" & Position & "-")
            _main.processSerialDataWorker("K1GAT>APRS,WIDE1-1:!" & Position & "-gate me")

            ' Each relay is written at once, so the first line would be a wrongly gated one.
            Assert.Equal("K1GAT>APRS,WIDE1-1,qAR,K1ME-9:!" & Position & "-gate me", reader.ReadLine())
        End Sub

        ' Tools > Send Position Beacon sends the position to APRS-IS with the fields chosen
        ' for it: altitude on, course and speed off.
        <Fact>
        Public Sub SendPositionBeaconSendsTheChosenFormatToAprsIs()
            UseSetting("aprsBeaconAPRSIS", True)
            UseSetting("aprsISBeaconAltitude", 1)
            UseSetting("aprsISBeaconCourseSpeed", 0)
            UseSetting("aprsMySymbol", "/>")
            UseSetting("aprsMyPositionText", "Mobile")
            Global.PinPoint.Main._myAltitude = 1234
            Global.PinPoint.Main._myHeading = 88
            Global.PinPoint.Main._mySpeed = 30
            CallMain("CreateBeaconSchedules")
            Dim reader As StreamReader = LoggedInAprsIs()

            _main.SendBeaconToolStripMenuItem.PerformClick()

            Assert.Equal("K1ME-9>" & Global.PinPoint.Main.toCallVersionNumber & ",TCPIP*:!4903.50N/07201.75W>/A=001234Mobile", reader.ReadLine())
        End Sub

        ' With beaconing on, a schedule that falls due sends; a click on the Beacon label
        ' pauses it, and the next due time sends nothing.
        <Fact>
        Public Sub DueScheduleBeaconsUntilTheBeaconLabelPausesIt()
            UseSetting("aprsBeaconAPRSIS", True)
            UseSetting("aprsISBeaconIntervalSeconds", 600)
            UseSetting("aprsBeaconRF", False)
            UseSetting("tnc2BeaconEnabled", False)
            CallMain("CreateBeaconSchedules")
            Dim reader As StreamReader = LoggedInAprsIs()
            Global.PinPoint.Main._beaconingEnabled = False
            Dim fallDue As MethodInfo = GetType(BeaconSchedule).GetMethod("Timer_Tick", Flags)

            _main.BeaconStatusLabel.PerformClick()
            Assert.Equal("Beacon: On (APRS-IS)", _main.BeaconStatusLabel.Text)
            fallDue.Invoke(AprsIsSchedule(), {Nothing, EventArgs.Empty})
            Assert.StartsWith("K1ME-9>" & Global.PinPoint.Main.toCallVersionNumber & ",TCPIP*:!" & Position, reader.ReadLine())

            _main.BeaconStatusLabel.PerformClick()
            Assert.Equal("Beacon: Paused (APRS-IS)", _main.BeaconStatusLabel.Text)
            fallDue.Invoke(AprsIsSchedule(), {Nothing, EventArgs.Empty})
            Assert.True(NothingMoreSent())
        End Sub

        ' A wxnow.txt from the local weather station goes to APRS-IS as a weather report of the
        ' station's own callsign and position when the send timer ticks.
        <Fact>
        Public Sub LocalWeatherFileIsSentAsWeatherReport()
            Dim file As String = Path.Combine(Path.GetTempPath(), "wxnow-" & Guid.NewGuid().ToString("N") & ".txt")
            System.IO.File.WriteAllText(file, "Jan 01 2024 12:00" & vbCrLf & "270/010g015t072r001p010P005h45b10132" & vbCrLf)
            Dim historyFolder As String = DataLocationService.GetFilePath(LocalWeatherHistory.FolderName)
            Dim hadHistory As Boolean = Directory.Exists(historyFolder)
            Try
                UseSetting("wxStationEnabled", True)
                UseSetting("wxStationFilePath", file)
                UseSetting("wxStationStaleMinutes", 10)
                UseSetting("wxStationShowOnMap", False)
                UseSetting("wxStationSeparate", True)
                UseSetting("wxStationCallsign", "K1ME-13")
                UseSetting("wxStationLatitude", 49.0583)
                UseSetting("wxStationLongitude", -72.0292)
                UseSetting("wxStationSymbolOverlay", "")
                UseSetting("wxStationSendComment", "")
                UseSetting("wxStationSend", True)
                UseSetting("wxStationSendAprsIs", True)
                UseSetting("wxStationSendTnc1", False)
                UseSetting("wxStationSendTnc2", False)
                Dim reader As StreamReader = LoggedInAprsIs()

                _main.ApplyLocalWeatherSettings()
                WaitFor(Function() _main.GetLocalWeatherSnapshot().State = LocalWeatherState.Current, "the weather reading")
                CallMain("WeatherSendTimer_Tick", Nothing, EventArgs.Empty)

                Dim line As String = reader.ReadLine()
                Assert.StartsWith("K1ME-13>" & Global.PinPoint.Main.toCallVersionNumber & ",TCPIP*:@", line)
                Assert.EndsWith("z" & Position & "_270/010g015t072r001p010P005h45b10132", line)
            Finally
                CallMain("StopLocalWeather")
                If Not hadHistory Then
                    LocalWeatherHistory.Clear()
                    If Directory.Exists(historyFolder) Then Directory.Delete(historyFolder, True)
                End If
                System.IO.File.Delete(file)
            End Try
        End Sub
    End Class
End Namespace
