''' <summary>
''' Groups five separate AprsMessage lists, each starting empty when an instance is created.
''' </summary>
Class MessageStoreData
    Property Inbox As New List(Of AprsMessage)
    Property Sent As New List(Of AprsMessage)
    Property Drafts As New List(Of AprsMessage)
    Property Deleted As New List(Of AprsMessage)
    Property Bulletins As New List(Of AprsMessage)
End Class
