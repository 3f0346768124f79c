Partial Class AdsbNewAreaForm
    Inherits Form

    Private ReadOnly _nameTextBox As New TextBox()
    Private ReadOnly _radiusUpDown As New NumericUpDown()
    Private ReadOnly _equivalentLabel As New Label()
End Class
