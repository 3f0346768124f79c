Partial Class AdsbListForm
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _view.Dispose()
            _table.Dispose()
            _contextMenu.Dispose()
            If _windowIcon IsNot Nothing Then _windowIcon.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _storedGrid As New DataGridView()
    Private ReadOnly _statusLabel As New Label()
    Private ReadOnly _tabs As New TabControl()
    Private ReadOnly _contextMenu As New ContextMenuStrip()
    Private ReadOnly _removeStoredButton As New Button()

End Class
