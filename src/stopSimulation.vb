''' <summary>
''' Form whose Button2 click sets the shared Main._stopSimulation flag to True; nothing here resets
''' it.
''' </summary>
Public Class stopSimulation

    Private Sub stopSimulation_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Main._stopSimulation = True
    End Sub

End Class
