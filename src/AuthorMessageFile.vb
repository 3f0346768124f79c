Imports System.Collections.Generic

Public Class AuthorMessageLink
    Public Property Text As String
    Public Property Url As String
End Class

Public Class AuthorMessage
    Public Property Id As String
    ''' <summary>
    ''' The brackets are needed because Date is a Visual Basic keyword. The value is kept as a
    ''' string, not parsed here.
    ''' </summary>
    Public Property [Date] As String
    Public Property Category As String
    Public Property Title As String
    Public Property Body As String
    Public Property Link As AuthorMessageLink
    ''' <summary>
    ''' There is no initializer, so this stays Nothing unless it is assigned. Messages and the lists
    ''' below start empty.
    ''' </summary>
    Public Property Callsigns As List(Of String)
    Public Property ShowFrom As String
    Public Property Expires As String
    ' Optional lower bound on the running build number.
    Public Property MinBuild As Long?
    ' Optional upper bound on the running build number.
    Public Property MaxBuild As Long?
End Class

Friend Class AuthorMessageFile
    Public Property FormatVersion As Integer
    Public Property Messages As New List(Of AuthorMessage)()
End Class

''' <summary>
''' Local cache of the messages received from the server plus which ones
''' the user has already read or been notified about.
''' </summary>
Friend Class AuthorMessageState
    Public Property CachedMessages As New List(Of AuthorMessage)()
    Public Property ReadIds As New List(Of String)()
    Public Property NotifiedIds As New List(Of String)()
    ''' <summary>
    ''' This starts empty rather than Nothing, so a fresh state can be used as text without a null
    ''' check.
    ''' </summary>
    Public Property LastModified As String = ""
End Class

''' <summary>
''' View model for displaying an author message.
''' </summary>
Public Class AuthorMessageView
    Public ReadOnly Property Id As String
    Public ReadOnly Property PublishedDate As Date
    Public ReadOnly Property Category As String
    Public ReadOnly Property Title As String
    Public ReadOnly Property Body As String
    Public ReadOnly Property LinkText As String
    Public ReadOnly Property LinkUrl As Uri
    Public ReadOnly Property IsUnread As Boolean
    Public ReadOnly Property IsPreview As Boolean
    Public ReadOnly Property PreviewNotes As String

    ' True when the category is "Important" (case-insensitive).
    Public ReadOnly Property IsImportant As Boolean
        Get
            Return String.Equals(Category, "Important", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Sub New(id As String, publishedDate As Date, category As String,
                   title As String, body As String, linkText As String,
                   linkUrl As Uri, isUnread As Boolean,
                   Optional isPreview As Boolean = False,
                   Optional previewNotes As String = "")
        _Id = id
        _PublishedDate = publishedDate
        _Category = category
        _Title = title
        _Body = body
        _LinkText = linkText
        _LinkUrl = linkUrl
        _IsUnread = isUnread
        _IsPreview = isPreview
        ' A Nothing argument is stored as "", so PreviewNotes is never Nothing.
        _PreviewNotes = If(previewNotes, "")
    End Sub
End Class
