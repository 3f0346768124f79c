''' <summary>Represents one ANSRVR group in the server-list cache.</summary>
Public NotInheritable Class AnsrvrGroup
    ''' <summary>The normalized ANSRVR group name.</summary>
    Public Property Name As String = ""

    ''' <summary>True when the local station is in this group.</summary>
    Public Property IsMember As Boolean = False

    ''' <summary>True when the local station owns this group.</summary>
    Public Property IsOwner As Boolean = False

    ''' <summary>Last known ANSRVR member or subscriber count.</summary>
    Public Property MemberCount As Integer = 0

    ''' <summary>Last known group description.</summary>
    Public Property Description As String = ""

    ''' <summary>Last known owner callsign.</summary>
    Public Property OwnerCallsign As String = ""

    ''' <summary>True when notifications and sounds are muted for this group.</summary>
    Public Property IsMuted As Boolean = False

    ''' <summary>Most recent activity time.</summary>
    Public Property LastHeard As DateTime? = Nothing

    ''' <summary>Most recent ANSRVR delivery receipt count.</summary>
    Public Property LastDeliveredCount As Integer = 0

    ''' <summary>Most recent ANSRVR delivery receipt time.</summary>
    Public Property LastDeliveredAt As DateTime? = Nothing
End Class
