Partial Class AuthorMessagesForm
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _boldFont?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _boldFont As Font

    Private ReadOnly _list As New ListView()
    Private ReadOnly _titleLabel As New Label()
    Private ReadOnly _infoLabel As New Label()
    Private ReadOnly _bodyBox As New TextBox()
    Private ReadOnly _linkButton As New Button()
    Private ReadOnly _markAllButton As New Button()
    Private ReadOnly _previewButton As New Button()
End Class
