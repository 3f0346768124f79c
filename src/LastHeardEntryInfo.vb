''' <summary>
''' Record of one heard station: section key, callsign, data source, TNC number, group, unproto
''' path, comment and the time it was heard. Every value is set only in the constructor and exposed
''' through read-only properties.
''' </summary>
Friend NotInheritable Class LastHeardEntryInfo
    Private _SectionKey As String
    Private _Callsign As String
    Private _Source As Main.dataSource
    Private _TncNumber As Integer
    Private _Group As String
    Private _UnprotoPath As String
    Private _Comment As String
    Private _LastHeard As DateTime

    ''' <summary>
    ''' A null group, unproto path or comment becomes an empty string, so readers need no null
    ''' checks on those three. Section key and callsign are stored exactly as passed, and TncNumber
    ''' is 0 when omitted.
    ''' </summary>
    Public Sub New(sectionKey As String, callsign As String, source As Main.dataSource, group As String, unprotoPath As String, comment As String, Optional tncNumber As Integer = 0)
        _SectionKey = sectionKey
        _Callsign = callsign
        _Source = source
        _TncNumber = tncNumber
        _Group = If(group, "")
        _UnprotoPath = If(unprotoPath, "")
        _Comment = If(comment, "")
        ' Local time at construction; nothing in this class changes it afterwards.
        _LastHeard = DateTime.Now
    End Sub

    Public ReadOnly Property SectionKey As String
        Get
            Return _SectionKey
        End Get
    End Property

    Public ReadOnly Property Callsign As String
        Get
            Return _Callsign
        End Get
    End Property

    Public ReadOnly Property Source As Main.dataSource
        Get
            Return _Source
        End Get
    End Property

    Public ReadOnly Property TncNumber As Integer
        Get
            Return _TncNumber
        End Get
    End Property

    Public ReadOnly Property Group As String
        Get
            Return _Group
        End Get
    End Property

    Public ReadOnly Property UnprotoPath As String
        Get
            Return _UnprotoPath
        End Get
    End Property

    Public ReadOnly Property Comment As String
        Get
            Return _Comment
        End Get
    End Property

    Public ReadOnly Property LastHeard As DateTime
        Get
            Return _LastHeard
        End Get
    End Property
End Class
