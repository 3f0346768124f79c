Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

Namespace PinPoint.Tests
    ' Main's APRS-IS session is Shared, so the classes that drive it run one after the other.
    <Collection("Main window")>
    Public Class MessagingTests

        ' The ComposeMessage dialog is modal, so a timer ticking inside its message loop types the
        ' text and presses Send as soon as a connection is offered. After 10 s it closes the dialog
        ' instead, so a failure cannot hang the run.
        Private Shared Function AnswerComposeDialog(body As String) As Timer
            Dim answer As New Timer With {.Interval = 100}
            Dim ticks As Integer = 0
            AddHandler answer.Tick,
                Sub()
                    ticks += 1
                    Dim compose As ComposeMessage = Application.OpenForms.OfType(Of ComposeMessage)().FirstOrDefault()
                    If compose Is Nothing Then Return
                    If compose.Visible AndAlso compose.SendButton.Enabled Then
                        answer.Stop()
                        compose.MessageBody = body
                        compose.SendButton.PerformClick()
                    ElseIf ticks > 100 Then
                        answer.Stop()
                        compose.Close()
                    End If
                End Sub
            answer.Start()
            Return answer
        End Function

        <Fact>
        Public Sub ComposedMessageGoesOutOnAprsIsAndWaitsInSentForItsAck()
            Dim myCallsign As String = Global.PinPoint.My.MySettings.Default.aprsMyCallsign.Replace("Ø", "0")
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim client As New TcpClient()
            client.Connect(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
            Dim server As TcpClient = listener.AcceptTcpClient()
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
                Dim number As Integer = Main._messageNumber

                answer = AnswerComposeDialog("hello there")
                mainForm.EditMessage(myCallsign, "N0DEST", "", number.ToString, "WRITE", Nothing, Nothing)

                Dim line As String = New StreamReader(server.GetStream()).ReadLine()
                Assert.StartsWith(myCallsign & ">", line)
                Assert.EndsWith(",TCPIP*::N0DEST   :hello there{" & number, line)
                Assert.NotEqual(number, Main._messageNumber)

                sent = MessageStore.Sent.FirstOrDefault(Function(m) m.ToCall = "N0DEST" AndAlso m.Body = "hello there")
                Assert.NotNull(sent)
                Assert.Equal(number.ToString, sent.MsgNumber)
                Assert.Equal(MessageVia.AprsIs, sent.Via)
                Assert.False(sent.IsAcknowledged OrElse sent.IsTimedOut)
                Assert.True(mainForm.HasPendingRetry(sent))
            Finally
                If answer IsNot Nothing Then answer.Dispose()
                If sent IsNot Nothing Then
                    mainForm.CancelPendingRetry(sent)
                    MessageStore.Sent.Remove(sent)
                    MessageStore.Save()
                End If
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
            Dim all As New List(Of BeaconDestination) From {BeaconDestination.Tnc1, BeaconDestination.Tnc2, BeaconDestination.AprsIs}
            Main.stations.Add(New Main.Report With {.callsign = "N0RF", .source = Main.dataSource.RF, .tncNumber = 2}, "N0RF")
            Main.stations.Add(New Main.Report With {.callsign = "N0NET", .source = Main.dataSource.APRSIS}, "N0NET")
            Try
                Assert.Equal(BeaconDestination.Tnc2, Main.GetDefaultMessageDestination("N0RF", Nothing, all))
                Assert.Equal(BeaconDestination.AprsIs, Main.GetDefaultMessageDestination("n0net", Nothing, all))
                ' A way that cannot send now is passed over for the first one that can.
                Dim noTnc2 As New List(Of BeaconDestination) From {BeaconDestination.AprsIs, BeaconDestination.Tnc1}
                Assert.Equal(BeaconDestination.AprsIs, Main.GetDefaultMessageDestination("N0RF", Nothing, noTnc2))
                ' A reply goes back the way the earlier message came in, before where its sender was heard.
                Dim earlier As New AprsMessage With {.FromCall = "N0RF", .Via = MessageVia.AprsIs}
                Assert.Equal(BeaconDestination.AprsIs, Main.GetDefaultMessageDestination("N0RF", earlier, all))
                Assert.Equal(BeaconDestination.Tnc1, Main.GetDefaultMessageDestination("N0NEVER", Nothing, all))
            Finally
                Main.stations.Remove("N0RF")
                Main.stations.Remove("N0NET")
            End Try
        End Sub

        <Fact>
        Public Sub UnavailableDestinationGivesItsReason()
            Dim mainForm As New Main()
            Try
                Main._APRSISConnected = False
                Main._iGateLoggedIn = False
                Assert.Equal("(not connected)", mainForm.GetMessageUnavailableReason(BeaconDestination.AprsIs))
                Assert.Equal("TNC 1 (not connected)", mainForm.GetMessageDestinationText(BeaconDestination.Tnc1))
                ' Connected without a verified passcode, APRS-IS takes no messages.
                Main._APRSISConnected = True
                Assert.Equal("APRS-IS (not logged in with a passcode)", mainForm.GetMessageDestinationText(BeaconDestination.AprsIs))
                Main._iGateLoggedIn = True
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
            Assert.True(Main.IsConversationAddressee("k1abc-7"))
            Assert.True(Main.IsConversationAddressee("WLNK"))
            For Each addressee In {"", "BLN1", "BLNWX", "CQ", "QST", "NWS-WARN", "SMS", "EMAIL-2", "ANSRVR"}
                Assert.False(Main.IsConversationAddressee(addressee), addressee)
            Next
        End Sub

    End Class
End Namespace
