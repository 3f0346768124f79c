Imports System.IO

''' <summary>
''' File > Load Simulation: picks a recorded log to replay (by default the newest packet
''' recording in the data folder), how many lines to play (-1 plays the whole file), the delay
''' between lines and whether sounds stay muted during the run.
''' </summary>
Public Class loadSimulation

    Public ReadOnly Property SimulationFilename As String
        Get
            Return FileTextBox.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property SimulationLines As Integer
        Get
            Return CInt(LinesUpDown.Value)
        End Get
    End Property

    Public ReadOnly Property SimulationMute As Boolean
        Get
            Return MuteCheckBox.Checked
        End Get
    End Property

    Private Sub loadSimulation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The recordings are named aprsRecordFile & number & aprsRecordFileSuffix in the data
        ' folder; the newest one is offered first.
        Try
            Dim newest As FileInfo = New DirectoryInfo(DataLocationService.DataFolder).
                GetFiles(My.Settings.aprsRecordFile & "*" & My.Settings.aprsRecordFileSuffix).
                OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault()
            If newest IsNot Nothing Then FileTextBox.Text = newest.FullName
        Catch ex As Exception
            Log("loadSimulation_Load: " & ex.Message)
        End Try
        DelayUpDown.Value = Math.Min(DelayUpDown.Maximum, Math.Max(0, My.Settings.SimulationDelaymsec))
        MuteCheckBox.Checked = Main._mute
    End Sub

    Private Sub BrowseButton_Click(sender As Object, e As EventArgs) Handles BrowseButton.Click
        Using dialog As New OpenFileDialog()
            dialog.Title = "Simulation File"
            dialog.InitialDirectory = If(FileTextBox.Text <> "", Path.GetDirectoryName(FileTextBox.Text), DataLocationService.DataFolder)
            dialog.Filter = "Recorded packets|" & My.Settings.aprsRecordFile & "*" & My.Settings.aprsRecordFileSuffix & "|All files (*.*)|*.*"
            If dialog.ShowDialog(Me) = DialogResult.OK Then FileTextBox.Text = dialog.FileName
        End Using
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        ' The delay is read by the replay loop between lines.
        My.Settings.SimulationDelaymsec = CInt(DelayUpDown.Value)
        My.Settings.Save()
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
