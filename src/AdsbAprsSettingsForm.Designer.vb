Partial Class AdsbAprsSettingsForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _allowCheckBox As New CheckBox()
    Private ReadOnly _tnc1CheckBox As New CheckBox()
    Private ReadOnly _tnc2CheckBox As New CheckBox()
    Private ReadOnly _aprsIsCheckBox As New CheckBox()
    Private ReadOnly _intervalUpDown As New NumericUpDown()
    Private ReadOnly _pathComboBox As New ComboBox()
    Private ReadOnly _okButton As New Button()
    Private ReadOnly _cancelButton As New Button()

End Class
