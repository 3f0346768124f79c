Partial Class AdsbAreasForm
    Inherits Form

    Private ReadOnly _list As New ListView()
    Private ReadOnly _mapViewCheckBox As New CheckBox()
End Class
