Public Class AprsMessage
    ''' <summary>
    ''' Each new instance gets a fresh Id. Timestamp and FirstSeen default to local time at the
    ''' moment the object is created.
    ''' </summary>
    Public Property Id As Guid = Guid.NewGuid()
    Public Property Folder As MessageFolder = MessageFolder.Inbox
    Public Property OriginalFolder As MessageFolder? = Nothing       ' Where the message was when Delete moved it to Trash
    Public Property MessageType As AprsMessageType = AprsMessageType.Standard
    Public Property FromCall As String = ""
    Public Property ToCall As String = ""
    Public Property Body As String = ""
    Public Property MsgNumber As String = ""
    Public Property Timestamp As DateTime = DateTime.Now
    Public Property FirstSeen As DateTime = DateTime.Now
    Public Property GroupName As String = ""          ' For BULLETIN/NWS messages
    ' How the message reached this program.
    Public Property Via As MessageVia = MessageVia.RF
    ' When Via = RF: the TNC on which the message was heard, one or two.
    Public Property TncPort As Integer = 1

    ' Flags set by the user interface.
    Public Property IsRead As Boolean = False
    ''' <summary>
    ''' These flags are independent Booleans; nothing in this class keeps them from being set
    ''' together.
    ''' </summary>
    Public Property IsAcknowledged As Boolean = False
    Public Property IsRejected As Boolean = False
    Public Property IsTimedOut As Boolean = False
End Class
