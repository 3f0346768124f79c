Partial Friend Class WeatherWarningsListForm
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Unsubscribe overlay events.
            RemoveHandler _overlay.RefreshCompleted, AddressOf OnOverlayRefreshCompleted
            RemoveHandler _overlay.RefreshFailed, AddressOf OnOverlayRefreshFailed
            _viewportDebounce.Dispose()
            _fntIcon.Dispose()
            _fntName.Dispose()
            _fntDetail.Dispose()
            _fntEmpty.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WeatherWarningsListForm))
        Me.SuspendLayout()
        '
        'WeatherWarningsListForm
        '
        Me.ClientSize = New System.Drawing.Size(278, 244)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "WeatherWarningsListForm"
        Me.ResumeLayout(False)

    End Sub

End Class
