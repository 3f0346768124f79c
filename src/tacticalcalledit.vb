''' <summary>
''' Edits the tactical callsign of the station keyed by Main.ContextMenuCallsign. On load it fetches
''' that station from Main.stations and prefills the text box. If the lookup throws, the form closes
''' with DialogResult.Abort. Enter in the text box or Button1 saves through setTacticalCallsign and
''' closes with OK, while Escape in the text box closes with Cancel; the form's own KeyDown handler
''' also closes on Escape without setting a result. Saving re-reads the station and logs and stops
''' if it has been removed. It writes the text and sets the symbol tooltip to the tactical callsign
''' above the real one, or to the real one alone when the text is empty. It then stores the Report
''' back by removing and re-adding it under the same key, ignoring any failure.
''' </summary>
Public Class tacticalcalledit

    Dim data As Main.Report
    Dim callsign As String

    Private Sub tacticalcalledit_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.Escape Then Me.Close()

    End Sub

    Private Sub tacticalcalledit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        callsign = Main.ContextMenuCallsign
        Me.Text = callsign
        Try
            Me.data = Main.stations.Item(callsign)
            TextBox1.Text = ""
            If data.tacticalcallsign <> "" Then TextBox1.Text = data.tacticalcallsign
        Catch ex As Exception
            Me.DialogResult = Windows.Forms.DialogResult.Abort
            Me.Close()
        End Try
        TextBox1.Focus()
        TextBox1.Invalidate()
    End Sub

    Private Sub TextBox1_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyUp
        If e.KeyCode = Windows.Forms.Keys.Enter Then
            setTacticalCallsign()
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
        If e.KeyCode = Windows.Forms.Keys.Escape Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub setTacticalCallsign()
        'save tactical callsign
        If Main.stations.Contains(callsign) = False Then
            Log("!!setTacticalCallsign: Station " & callsign & " is no longer in the stations collection")
            Exit Sub
        End If
        Me.data = Main.stations.Item(callsign)
        data.tacticalcallsign = TextBox1.Text

        'update the tooltip
        If data.symbol IsNot Nothing AndAlso data.symbol.ToolTip IsNot Nothing Then
            If data.tacticalcallsign <> "" Then
                data.symbol.ToolTipText = data.tacticalcallsign & vbNewLine & callsign
                data.symbol.ToolTip.Format.Alignment = StringAlignment.Near
            Else
                data.symbol.ToolTipText = callsign
            End If
        End If
        'update the collection
        Try
            Main.stations.Remove(callsign)
            Main.stations.Add(data, callsign)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        setTacticalCallsign()
        TextBox1.Focus()
        TextBox1.Invalidate()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub


End Class
