Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports PinPointForms = PinPoint.My.MyProject
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    ''' <summary>
    ''' Tools > Connect TNC with a serial text-mode TNC. A pseudo-terminal made with socat plays the TNC: its
    ''' device is linked as /dev/ttyUSB&lt;n&gt;, so that the port list has it, and what the program writes to it lands
    ''' in a file. Mono's SerialPort opens it with the shim that scripts/test.sh preloads.
    ''' </summary>
    <Collection("Main window")>
    Public Class TncConnectionTests
        Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

        ' A missing command file stops the connect with its message; the shipped Kenwood TM-D710 file then sends its
        ' startup commands with the tokens filled in, and Disconnect sends its shutdown commands.
        <Fact>
        Public Sub ScriptedTncGetsItsStartupCommandsAndAMissingFileStopsTheConnect()
            Dim settings As PinPointSettings = PinPointSettings.Default
            Dim saved As Object() = {settings.aprsMyCallsign, settings.tncType, settings.tncComport, Main._applicationPath}
            Dim device As String = "/dev/ttyUSB9" & Process.GetCurrentProcess().Id
            Dim received As String = Path.GetTempFileName()
            Dim tnc As Process = Process.Start(New ProcessStartInfo("socat", $"-u pty,raw,echo=0,link={device} OPEN:{received},append") With {
                .UseShellExecute = False})
            Dim mainForm As New Main()
            Try
                Dim deadline As Date = Date.Now.AddSeconds(5)
                Do Until System.IO.File.Exists(device) OrElse Date.Now > deadline
                    Thread.Sleep(20)
                Loop
                ' The test host's base folder lacks the closing "/" that the program's own start has.
                Main._applicationPath = Main._applicationPath.TrimEnd("/"c) & "/"
                settings.aprsMyCallsign = "K1TNC-2"
                settings.tncComport = device
                settings.tncType = "No_Such_TNC"
                ' The connection hands its results to the window's thread, which needs a handle for that.
                Dim handle As IntPtr = mainForm.Handle
                GetType(Main).GetMethod("CreateTncConnections", Flags).Invoke(mainForm, Nothing)
                Dim events As ListView = PinPointForms.Forms.EventsList.EventsListView

                mainForm.ToolStripMenuItem1.PerformClick()
                Assert.Contains("Startup_No_Such_TNC.txt", events.Items(0).SubItems(2).Text)
                Assert.Equal("TNC: Off", mainForm.TNCStatusLabel.Text)

                settings.tncType = "Kenwood_TM-D710"
                mainForm.ToolStripMenuItem1.PerformClick()
                Dim sent As String = WaitFor(received, "BEACON EVERY 0" & vbCr)
                Assert.StartsWith(ChrW(3) & vbCr & "ECHO OFF" & vbCr & "MYCALL K1TNC-2" & vbCr & "HBAUD 1200" & vbCr &
                                  "UNPROTO " & Main.toCallVersionNumber & " VIA " & settings.aprsMyPath & vbCr, sent)
                deadline = Date.Now.AddSeconds(5)
                Do Until mainForm.TNCStatusLabel.Text = "TNC: On" OrElse Date.Now > deadline
                    Application.DoEvents()
                    Thread.Sleep(20)
                Loop
                Assert.Equal("TNC: On", mainForm.TNCStatusLabel.Text)

                mainForm.ToolStripMenuItem1.PerformClick()
                Assert.EndsWith("UNPROTO CQ" & vbCr & "ECHO ON" & vbCr, WaitFor(received, "ECHO ON" & vbCr))
                Assert.Equal("TNC: Off", mainForm.TNCStatusLabel.Text)
            Finally
                CType(GetType(Main).GetField("_tnc1", Flags).GetValue(mainForm), TncConnection)?.Dispose()
                mainForm.Dispose()
                settings.aprsMyCallsign = saved(0)
                settings.tncType = saved(1)
                settings.tncComport = saved(2)
                Main._applicationPath = saved(3)
                tnc.Kill()
                tnc.WaitForExit()
                System.IO.File.Delete(device)
                System.IO.File.Delete(received)
            End Try
        End Sub

        ' What reached the TNC once it holds the text, waiting at most 5 s (the port is written from a worker).
        Private Shared Function WaitFor(file As String, text As String) As String
            Dim deadline As Date = Date.Now.AddSeconds(5)
            Dim sent As String = System.IO.File.ReadAllText(file)
            Do Until sent.Contains(text) OrElse Date.Now > deadline
                Application.DoEvents()
                Thread.Sleep(20)
                sent = System.IO.File.ReadAllText(file)
            Loop
            Return sent
        End Function
    End Class
End Namespace
