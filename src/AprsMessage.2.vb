' Holds one APRS message with its folder, routing, numbering and status flags; a new instance
' defaults to an unread, unacknowledged Inbox message received over RF on port 1.
Option Strict On
Option Explicit On

Public Class AprsMessage
    Public Property Id As Guid = Guid.NewGuid()
    Public Property Folder As MessageFolder = MessageFolder.Inbox
    Public Property OriginalFolder As MessageFolder? = Nothing
    Public Property MessageType As AprsMessageType = AprsMessageType.Standard
    Public Property FromCall As String = ""
    Public Property ToCall As String = ""
    Public Property Body As String = ""
    Public Property MsgNumber As String = ""
    ''' <summary>
    ''' Timestamp and FirstSeen each read local time separately at construction, so they may differ
    ''' by a few ticks until assigned.
    ''' </summary>
    Public Property Timestamp As Date = DateTime.Now
    Public Property FirstSeen As Date = DateTime.Now
    Public Property Via As MessageVia = MessageVia.RF
    Public Property TncPort As Integer = 1
    Public Property IsRead As Boolean = False
    Public Property IsAcknowledged As Boolean = False
    Public Property IsRejected As Boolean = False
    Public Property IsTimedOut As Boolean = False
End Class
