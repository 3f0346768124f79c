Imports System.Net.Sockets

Partial Public Class Main

    ' AGWPE Client instance
    Private WithEvents AgwpeClient As New AgwpeTcpClient()

    ' Data frame received event
    Private Sub AgwpeClient_DataFrameReceived(sender As Object, frame As DataFrame) Handles AgwpeClient.DataFrameReceived
        ' Handle the received data frame
        AppendText(ConnectionStatusMsgTB, "Percorso PID F0 ricevuto: " & frame.DataKind, Color.Black)
        ProcessAGWFrame(frame, 0)
    End Sub

    ''' <summary>
    ''' Async Sub because this is an event handler; an exception from the awaited connect is raised
    ''' back on the UI thread.
    ''' </summary>
    Private Async Sub CheckConnectedStationsBtn_Click(sender As Object, e As EventArgs) Handles GetConnectedSTationsBtn.Click
        ' Ensure the AGWPE client is connected
        If Not AgwpeClient.IsConnected Then
            'Try to connect to AGWPE
            AgwpeClient.CommandPort = INI_RADIO_CONTROL_LISTEN_PORT
            ' Ports are copied only while disconnected, so INI port changes apply from the next
            ' connection onward.
            AgwpeClient.DataPort = INI_RADIO_DATA_LISTEN_PORT

            Await AgwpeClient.ConnectAsyncAgwpeTcpClient()

        End If


        Await AgwpeClient.RequestConnectedStationsAsync()

    End Sub

    ' Timer Tick Event
    Private Sub TimerSend_Tick(sender As Object, e As EventArgs) Handles TimerSend.Tick
        ' Starts a new send on every tick without waiting for the previous one to finish.
        AgwpeClient.SendDataAsync("Hello AGWPE!")
    End Sub

    ' Buttons to start and stop the timer
    Private Sub TimerStartBtn_Click(sender As Object, e As EventArgs) Handles TimerStartBtn.Click
        TimerSend.Start()
    End Sub

    Private Sub TimerStopBtn_Click(sender As Object, e As EventArgs) Handles TimerStopBtn.Click
        TimerSend.Stop()
    End Sub

End Class
