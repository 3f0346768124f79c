Partial Class BlocklistForm
    Inherits System.Windows.Forms.Form

    ' the list of entries
    Private ReadOnly _list As New ListView

    ' the buttons (below the list)
    Private ReadOnly _addButton As New Button
    Private ReadOnly _editButton As New Button
    Private ReadOnly _removeButton As New Button
    Private ReadOnly _closeButton As New Button

    ' shown inside the empty list
    Private ReadOnly _emptyLabel As New Label

End Class
