Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports PinPointForms = PinPoint.My.MyProject
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    ' Main's APRS-IS session is Shared, so the classes that drive it run one after the other.
    <Collection("Main window")>
    Public Class MessagingTests

        ''' <summary>
        ''' Non-public instance members, used to reach the private fields, properties and handlers
        ''' of Main, the ANSRVR chat panel, the thread view and the message toast.
        ''' </summary>
        Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

        ' The ComposeMessage dialog is modal, so a timer ticking inside its message loop types each
        ' text in turn and presses Send as soon as a connection is offered. A message box that
        ' refuses a text is closed and its caption noted in refusals. After 10 s it closes the
        ' dialog instead, so a failure cannot hang the run.
        Private Shared Function AnswerComposeDialog(bodies As String(), Optional refusals As List(Of String) = Nothing) As Timer
            ' Ticks come every 100 ms, so the ticks > 100 check below gives up after 101 ticks,
            ' about 10.1 s.
            Dim answer As New Timer With {.Interval = 100}
            ' Counts every tick, including ones spent closing a message box, so the time limit
            ' holds even if texts keep being refused.
            Dim ticks As Integer = 0
            ' Index of the next text in bodies to type; once it reaches bodies.Length, Send is not
            ' pressed again.
            Dim typed As Integer = 0
            AddHandler answer.Tick,
                Sub()
                    ticks += 1
                    ' Found by type name rather than type; the same name AnswerMessageBoxes in
                    ' OptionsTests looks for. This check comes first, so a box left by the last
                    ' Send is closed before the dialog is touched again.
                    Dim refusal As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    If refusal IsNot Nothing Then
                        ' The null-conditional lets a caller that does not care about refusals
                        ' leave the list out.
                        refusals?.Add(refusal.Text)
                        refusal.Close()
                        ' Nothing is typed on a tick that closed a box. With {"", "Net tonight at
                        ' 8"}, one tick sends the empty text, the next closes "Message
                        ' incomplete", and a later one sends the second text.
                        Return
                    End If
                    Dim compose As ComposeMessage = Application.OpenForms.OfType(Of ComposeMessage)().FirstOrDefault()
                    ' Once the dialog has closed after the last Send, later ticks do nothing until
                    ' the caller disposes the timer.
                    If compose Is Nothing Then Return
                    ' All three must hold: the dialog is showing, Send is enabled, and a text is
                    ' still left. After the last text, ticks fall through to the time limit.
                    If compose.Visible AndAlso compose.SendButton.Enabled AndAlso typed < bodies.Length Then
                        compose.MessageBody = bodies(typed)
                        typed += 1
                        ' Pressed after this tick returns, so a refusal's message box gets ticks too.
                        compose.BeginInvoke(New Action(AddressOf compose.SendButton.PerformClick))
                    ElseIf ticks > 100 Then
                        ' The timer is stopped before the dialog is closed, so no further tick
                        ' finds it.
                        answer.Stop()
                        compose.Close()
                    End If
                End Sub
            ' Started before the caller opens the modal dialog. The dialog's own message loop then
            ' delivers the ticks while ShowDialog blocks the test.
            answer.Start()
            ' Returned so the caller can dispose it in Finally, whether or not the dialog was
            ' answered.
            Return answer
        End Function

        ' Ends the session ReceivePathTests.ConnectFakeAprsIs stands in for.
        Friend Shared Sub DisconnectAprsIs(server As TcpClient)
            ' Clears each shared field ConnectFakeAprsIs sets, so the next test in the collection
            ' starts with no APRS-IS session.
            Main._APRSIScontinue = False
            Main._APRSISConnected = False
            Main._iGateLoggedIn = False
            Main.APRSISstream = Nothing
            ' The null-conditional covers a client that was already cleared.
            Main.APRSISclient?.Close()
            Main.APRSISclient = Nothing
            server.Close()
        End Sub

        <Fact>
        Public Sub ComposedMessageGoesOutOnAprsIsAndWaitsInSentForItsAck()
            ' The outgoing line is expected to carry the callsign from settings with "Ø" written
            ' as "0".
            Dim myCallsign As String = Global.PinPoint.My.MySettings.Default.aprsMyCallsign.Replace("Ø", "0")
            ' Port 0 lets the system pick a free loopback port. The listener is kept open here and
            ' stopped in Finally.
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim client As New TcpClient()
            client.Connect(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
            Dim server As TcpClient = listener.AcceptTcpClient()
            ' ReadLine below then throws after 5 s instead of hanging when nothing is sent.
            server.ReceiveTimeout = 5000
            Dim mainForm As New Main()
            Dim answer As Timer = Nothing
            Dim sent As AprsMessage = Nothing
            Try
                ' A logged-in APRS-IS session, as CompleteAPRSISConnect leaves it.
                Main.APRSISclient = client
                Main.APRSISstream = client.GetStream()
                Main._APRSIScontinue = True
                Main._APRSISConnected = True
                Main._iGateLoggedIn = True
                ' Taken before sending: the message must carry this number and leave the counter
                ' moved on.
                Dim number As Integer = Main._messageNumber

                ' Started before EditMessage, which shows the modal compose dialog and returns
                ' only after it closes.
                answer = AnswerComposeDialog({"hello there"})
                mainForm.EditMessage(myCallsign, "N0DEST", "", number.ToString, "WRITE", Nothing, Nothing)

                ' Reads what Main wrote to its end of the socket. The addressee is padded to nine
                ' characters ("N0DEST" plus three spaces), and the text is followed by "{" and the
                ' message number.
                Dim line As String = New StreamReader(server.GetStream()).ReadLine()
                Assert.StartsWith(myCallsign & ">", line)
                Assert.EndsWith(",TCPIP*::N0DEST   :hello there{" & number, line)
                Assert.NotEqual(number, Main._messageNumber)

                sent = MessageStore.Sent.FirstOrDefault(Function(m) m.ToCall = "N0DEST" AndAlso m.Body = "hello there")
                Assert.NotNull(sent)
                Assert.Equal(number.ToString, sent.MsgNumber)
                Assert.Equal(MessageVia.AprsIs, sent.Via)
                Assert.False(sent.IsAcknowledged OrElse sent.IsTimedOut)
                ' With no ack yet, the message is expected to stay unacknowledged with a retry
                ' scheduled.
                Assert.True(mainForm.HasPendingRetry(sent))
            Finally
                If answer IsNot Nothing Then answer.Dispose()
                If sent IsNot Nothing Then
                    ' The retry is cancelled before the message is removed, so no resend fires for
                    ' a message no longer in Sent. Save keeps the test message out of the stored
                    ' folder.
                    mainForm.CancelPendingRetry(sent)
                    MessageStore.Sent.Remove(sent)
                    MessageStore.Save()
                End If
                ' Clears the session fields set above before closing both socket ends.
                Main._APRSIScontinue = False
                Main._APRSISConnected = False
                Main._iGateLoggedIn = False
                Main.APRSISstream = Nothing
                Main.APRSISclient = Nothing
                client.Close()
                server.Close()
                listener.Stop()
                mainForm.Dispose()
            End Try
        End Sub

        <Fact>
        Public Sub DefaultDestinationFollowsWhereTheStationWasLastHeard()
            ' Every destination available, in this order; an unheard station is expected to get
            ' Tnc1, the first of them.
            Dim all As New List(Of BeaconDestination) From {BeaconDestination.Tnc1, BeaconDestination.Tnc2, BeaconDestination.AprsIs}
            ' Heard on RF through TNC 2, so Tnc2 is its expected default.
            Main.stations.Add(New Main.Report With {.callsign = "N0RF", .source = Main.dataSource.RF, .tncNumber = 2}, "N0RF")
            Main.stations.Add(New Main.Report With {.callsign = "N0NET", .source = Main.dataSource.APRSIS}, "N0NET")
            Try
                Assert.Equal(BeaconDestination.Tnc2, Main.GetDefaultMessageDestination("N0RF", Nothing, all))
                ' The lower-case "n0net" still resolves to the station added as N0NET.
                Assert.Equal(BeaconDestination.AprsIs, Main.GetDefaultMessageDestination("n0net", Nothing, all))
                ' A way that cannot send now is passed over for the first one that can.
                Dim noTnc2 As New List(Of BeaconDestination) From {BeaconDestination.AprsIs, BeaconDestination.Tnc1}
                ' Without Tnc2, the choice is AprsIs, the first entry of noTnc2, not Tnc1.
                Assert.Equal(BeaconDestination.AprsIs, Main.GetDefaultMessageDestination("N0RF", Nothing, noTnc2))
                ' A reply goes back the way the earlier message came in, before where its sender was heard.
                Dim earlier As New AprsMessage With {.FromCall = "N0RF", .Via = MessageVia.AprsIs}
                ' N0RF was heard on TNC 2, but the earlier message came via APRS-IS, and that
                ' wins.
                Assert.Equal(BeaconDestination.AprsIs, Main.GetDefaultMessageDestination("N0RF", earlier, all))
                Assert.Equal(BeaconDestination.Tnc1, Main.GetDefaultMessageDestination("N0NEVER", Nothing, all))
            Finally
                ' The two stations are removed because Main.stations is shared with the other
                ' tests.
                Main.stations.Remove("N0RF")
                Main.stations.Remove("N0NET")
            End Try
        End Sub

        <Fact>
        Public Sub UnavailableDestinationGivesItsReason()
            Dim mainForm As New Main()
            Try
                ' The flags are Shared and other tests leave them set, so both are cleared first.
                Main._APRSISConnected = False
                Main._iGateLoggedIn = False
                Assert.Equal("(not connected)", mainForm.GetMessageUnavailableReason(BeaconDestination.AprsIs))
                ' The destination text is the destination's name followed by its reason; a new
                ' Main has no TNC 1 connected.
                Assert.Equal("TNC 1 (not connected)", mainForm.GetMessageDestinationText(BeaconDestination.Tnc1))
                ' Connected without a verified passcode, APRS-IS takes no messages.
                Main._APRSISConnected = True
                Assert.Equal("APRS-IS (not logged in with a passcode)", mainForm.GetMessageDestinationText(BeaconDestination.AprsIs))
                Main._iGateLoggedIn = True
                ' With a passcode login the reason is empty, and the text is the bare name.
                Assert.Equal(String.Empty, mainForm.GetMessageUnavailableReason(BeaconDestination.AprsIs))
                Assert.Equal("APRS-IS", mainForm.GetMessageDestinationText(BeaconDestination.AprsIs))
            Finally
                Main._APRSISConnected = False
                Main._iGateLoggedIn = False
                mainForm.Dispose()
            End Try
        End Sub

        <Fact>
        Public Sub OnlyStationsOneCanAnswerGetAConversation()
            ' An ordinary callsign with an SSID, in lower case, counts, as does WLNK.
            Assert.True(Main.IsConversationAddressee("k1abc-7"))
            Assert.True(Main.IsConversationAddressee("WLNK"))
            ' Empty, bulletin, CQ/QST, NWS and gateway addressees (SMS, EMAIL-2, ANSRVR) take no
            ' conversation. Passing the addressee as the message names the one that fails.
            For Each addressee In {"", "BLN1", "BLNWX", "CQ", "QST", "NWS-WARN", "SMS", "EMAIL-2", "ANSRVR"}
                Assert.False(Main.IsConversationAddressee(addressee), addressee)
            Next
        End Sub

        ' Tools > Send Bulletin (F3). An empty text is refused with a message box and nothing
        ' goes out; the bulletin then goes to BLN1 without a message number.
        <Fact>
        Public Sub BulletinGoesOutWithoutANumberAndAnEmptyOneIsRefused()
            Dim server As TcpClient = ReceivePathTests.ConnectFakeAprsIs()
            Dim mainForm As New Main()
            Dim refusals As New List(Of String)
            Dim answer As Timer = Nothing
            Try
                ' Unchanged afterwards: neither the refused empty text nor the bulletin uses a
                ' message number.
                Dim number As Integer = Main._messageNumber
                answer = AnswerComposeDialog({"", "Net tonight at 8"}, refusals)
                mainForm.SendBulletinToolStripMenuItem.PerformClick()

                Dim line As String = New StreamReader(server.GetStream()).ReadLine()
                ' BLN1 is padded to nine characters, and no "{number" follows the text.
                Assert.EndsWith(",TCPIP*::BLN1     :Net tonight at 8", line)
                ' Exactly one refusal: the empty text, with the caption "Message incomplete".
                Assert.Equal({"Message incomplete"}, refusals)
                Assert.Equal(number, Main._messageNumber)
            Finally
                answer?.Dispose()
                ' Removes whatever BLN1 entries the send left in Sent, then saves, so the stored
                ' folder is unchanged.
                MessageStore.Sent.RemoveAll(Function(m) m.ToCall = "BLN1")
                MessageStore.Save()
                DisconnectAprsIs(server)
                mainForm.Dispose()
            End Try
        End Sub

        ' The SMS (F4), EMAIL-2 (F5) and Winlink (F7) items take one path: the compose
        ' dialog opens addressed to the gateway, with the gateway's address form as the text.
        <Theory>
        <InlineData("SendSMSToolStripMenuItem", "SMS", "@number")>
        <InlineData("SendEmailViaGatewayToolStripMenuItem", "EMAIL-2", "email@domain")>
        <InlineData("SendWinLinkMessageF7ToolStripMenuItem", "WLNK", "")>
        Public Sub GatewayItemOpensTheComposeAddressedToTheGateway(item As String, gateway As String, body As String)
            ' One run per menu item. The item and the expected addressee and text come from the
            ' InlineData rows.
            Dim mainForm As New Main()
            Dim shown As String() = Nothing
            Try
                Using look As New Timer With {.Interval = 100}
                    AddHandler look.Tick,
                        Sub()
                            ' Captures only once the dialog is visible, then stops the timer
                            ' before closing the dialog, so it is read once.
                            Dim compose As ComposeMessage = Application.OpenForms.OfType(Of ComposeMessage)().FirstOrDefault()
                            If compose Is Nothing OrElse Not compose.Visible Then Return
                            look.Stop()
                            shown = {compose.ToCallsign, compose.MessageBody}
                            compose.Close()
                        End Sub
                    look.Start()
                    ' The menu item is looked up by name as a non-public instance property of
                    ' Main. PerformClick returns only after the dialog has closed.
                    CType(GetType(Main).GetProperty(item, Flags).GetValue(mainForm), ToolStripMenuItem).PerformClick()
                End Using

                ' shown stays Nothing if the dialog never opened, so the assertion fails instead
                ' of hanging.
                Assert.Equal({gateway, body}, shown)
            Finally
                mainForm.Dispose()
            End Try
        End Sub

        ' View > ANSRVR Groups, Join: ANSRVR is first asked about the group, and "J HOTG" goes
        ' out when it answers. Once joined, a message to the group shows in the group's tab.
        <Fact>
        Public Sub JoinSendsJoinToAnsrvrAndAGroupMessageLandsInItsGroupOrItsToast()
            Dim settings As PinPointSettings = PinPointSettings.Default
            ' Indexed 0 to 4 in this order, and restored from these positions in Finally.
            Dim saved As Object() = {settings.aprsMyCallsign, settings.ansrvrEnabled, settings.ansrvrGroupsWindowLocation, settings.ansrvrGroupsWindowSize, settings.ansrvrGroupAutoPopUp}
            ' Uses the My.Forms default instance of Main rather than a new one.
            Dim mainForm As Main = PinPointForms.Forms.Main
            Dim server As TcpClient = ReceivePathTests.ConnectFakeAprsIs()
            Dim groups As AnsrvrGroupsForm = Nothing
            Try
                settings.aprsMyCallsign = "K1ME-9"
                settings.ansrvrEnabled = True
                Dim link As New StreamReader(server.GetStream())
                ' Feeds a line the way the APRS-IS reader does, as text and as raw line alike.
                Dim fromAprsIs = Sub(line As String) mainForm.processAPRSISDataWorker(line, line)
                ' The private click handler is invoked directly, with no sender.
                GetType(Main).GetMethod("AnsrvrGroupsToolStripMenuItem_Click", Flags).Invoke(mainForm, {Nothing, EventArgs.Empty})
                ' Single fails unless exactly one groups window is open.
                groups = Application.OpenForms.OfType(Of AnsrvrGroupsForm)().Single()

                ' Typed in lower case; the query and join are expected to go out as HOTG.
                groups.GroupNameBox.Text = "hotg"
                groups.JoinButton.PerformClick()
                ' Join first sends a numbered "? HOTG" query to ANSRVR. "J HOTG" goes out only
                ' after the member-count reply below.
                Assert.Contains("::ANSRVR   :? HOTG{", link.ReadLine())
                fromAprsIs("ANSRVR>APRS,TCPIP*::K1ME-9   :3 Members In HOTG")
                Assert.Contains("::ANSRVR   :J HOTG{", link.ReadLine())
                fromAprsIs("ANSRVR>APRS,TCPIP*::K1ME-9   :N:HOTG Now Monitoring with 4 Members")
                ' Only after the "Now Monitoring" notice does a group message from another station
                ' get fed in.
                fromAprsIs("K1ABC>APRS,TCPIP*::K1ME-9   :N:HOTG Hello group")

                ' Matched by prefix, since the tab text only has to start with the group name.
                Dim page As TabPage = groups.GroupTabs.TabPages.Cast(Of TabPage)().Single(Function(p) p.Text.StartsWith("HOTG"))
                ' Reaches the panel's private thread view, then that view's private message list.
                Dim view As Object = GetType(AnsrvrGroupChatPanel).GetField("_view", Flags).GetValue(page.Controls(0))
                Dim chat = CType(GetType(MessageThreadView).GetField("_messages", Flags).GetValue(view), List(Of AprsMessage))
                ' The body is matched by its ending, since "Hello group" only has to end it.
                Assert.Contains(chat, Function(m) m.FromCall = "K1ABC" AndAlso m.Body.EndsWith("Hello group"))

                ' With the window closed, the next group message toasts once with its group in front.
                groups.Close()
                ' With auto pop-up off and the window closed, the message shows only as a toast.
                settings.ansrvrGroupAutoPopUp = False
                Dim toastField As FieldInfo = GetType(Main).GetField("_messageToast", Flags)
                ' A toast form is put in place when Main does not hold one yet, so there is a
                ' label to read.
                If toastField.GetValue(mainForm) Is Nothing Then toastField.SetValue(mainForm, New MessageToastForm())
                fromAprsIs("K1ABC>APRS,TCPIP*::K1ME-9   :N:HOTG Second chat")
                Dim toast As Object = toastField.GetValue(mainForm)
                ' Expected without the "N:" prefix: sender, then group, then text.
                Assert.Equal("From K1ABC: HOTG: Second chat", CType(GetType(MessageToastForm).GetField("_lblBody", Flags).GetValue(toast), Label).Text)
            Finally
                groups?.Close()
                settings.ansrvrGroupAutoPopUp = saved(4)
                AnsrvrService.HandleInbound("ANSRVR", "HOTG Does Not Exist")
                ' ToList copies the matches first, because Sent is changed inside the loop. Each
                ' retry is cancelled before its message is removed.
                For Each sent In MessageStore.Sent.Where(Function(m) m.ToCall = "ANSRVR").ToList()
                    mainForm.CancelPendingRetry(sent)
                    MessageStore.Sent.Remove(sent)
                Next
                ' Drops the group messages this test stored for K1ME-9.
                MessageStore.Ansrvr.RemoveAll(Function(m) m.ToCall = "K1ME-9")
                MessageStore.Save()
                DisconnectAprsIs(server)
                ' Restores all saved values, including the window location and size this test
                ' never sets directly.
                settings.aprsMyCallsign = saved(0)
                settings.ansrvrEnabled = saved(1)
                settings.ansrvrGroupsWindowLocation = saved(2)
                settings.ansrvrGroupsWindowSize = saved(3)
            End Try
        End Sub

    End Class
End Namespace
