Partial Class BlocklistSendPromptDialog
    Inherits System.Windows.Forms.Form

End Class
