Partial Friend Class ImportedFilesForm
    Inherits Form

    Private ReadOnly _list As New ListView()
    Private ReadOnly _styleButton As New Button()
    Private ReadOnly _saveButton As New Button()
    Private ReadOnly _removeButton As New Button()
    Private ReadOnly _removeAllButton As New Button()
    ''' <summary>Set while the list is refilled, so the ticks set then hide nothing.</summary>
    Private _isFilling As Boolean
End Class
