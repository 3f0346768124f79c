<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Friend Class ConnectedWarning
    Inherits Form

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ResumeLayout(False)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _fntTitle.Dispose()
            _fntSubtitle.Dispose()
            _fntIcon.Dispose()
            _fntClose.Dispose()
            _fntIntro.Dispose()
            _fntBulletIcon.Dispose()
            _fntBulletText.Dispose()
            _fntButton.Dispose()
            _fntCheck.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
