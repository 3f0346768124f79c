#Region " ANSRVR Parse Result "

''' <summary>One entry from an ANSRVR GROUPS or USERS listing.</summary>
Friend NotInheritable Class AnsrvrListEntry
    ''' <summary>
    ''' Defaults to an empty string, so an entry that is created but never filled still has a
    ''' name that is not Nothing.
    ''' </summary>
    Property Name As String = ""
    Property IsOwner As Boolean
    Property MemberCount As Integer
End Class

''' <summary>Parsed representation of a single ANSRVR message.</summary>
Friend NotInheritable Class AnsrvrParseResult
    ''' <summary>
    ''' Starts as Unrecognised, so a result that no parse step fills in reads as unrecognised
    ''' rather than as some other message kind.
    ''' </summary>
    Property Kind As AnsrvrMessageKind = AnsrvrMessageKind.Unrecognised
    Property GroupName As String = ""
    Property Tag As String = ""
    Property Text As String = ""
    Property Number As Integer
    ''' <summary>GROUPS or USERS listing entries.</summary>
    ReadOnly Property Entries As New List(Of AnsrvrListEntry)
    Property IsContinued As Boolean
    Property HasUnreadableEntries As Boolean
    Property HasNoMemberships As Boolean
End Class
#End Region
