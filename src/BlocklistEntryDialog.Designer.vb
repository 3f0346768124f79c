Partial Class BlocklistEntryDialog
    Inherits System.Windows.Forms.Form

    ' the call sign, options, note and buttons
    Private ReadOnly _callsignBox As New TextBox
    Private ReadOnly _exactRadio As New RadioButton
    Private ReadOnly _allSsidsRadio As New RadioButton
    Private ReadOnly _moveBox As New CheckBox
    Private ReadOnly _noteBox As New TextBox
    Private ReadOnly _okButton As New Button
    Private ReadOnly _cancelButton As New Button

End Class
