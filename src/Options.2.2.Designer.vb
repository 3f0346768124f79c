Partial Class Options
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label66 As Label
    Friend WithEvents Label67 As Label
    Friend WithEvents Label68 As Label
    Friend WithEvents cacheLocationTextBox As TextBox
    Friend WithEvents Label65 As Label
    Friend WithEvents dbsTextBox As TextBox
End Class
