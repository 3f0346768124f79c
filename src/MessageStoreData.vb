''' <summary>
''' Holds six separate message lists, one per named folder; each property starts as a new empty list
''' rather than Nothing.
''' </summary>
Class MessageStoreData
    Public Property Inbox() As List(Of AprsMessage) = New List(Of AprsMessage)
    Public Property Sent() As List(Of AprsMessage) = New List(Of AprsMessage)
    Public Property Drafts() As List(Of AprsMessage) = New List(Of AprsMessage)
    Public Property Deleted() As List(Of AprsMessage) = New List(Of AprsMessage)
    Public Property Bulletins() As List(Of AprsMessage) = New List(Of AprsMessage)
    Public Property Ansrvr() As List(Of AprsMessage) = New List(Of AprsMessage)

End Class
