Imports System

''' <summary>
''' Holds one received packet string, which is set only in the constructor and read back through
''' the read-only Packet property.
''' </summary>
Friend NotInheritable Class TncPacketReceivedEventArgs : Inherits EventArgs

    Private _Packet As String

    Public ReadOnly Property Packet() As String
        Get
            Return _Packet
        End Get
    End Property

    Public Sub New(ByVal packet As String)
        _Packet = packet
    End Sub

End Class

''' <summary>
''' Passes on one GPS sentence exactly as given, with no parsing or checking here.
''' </summary>
Friend NotInheritable Class TncGpsSentenceEventArgs : Inherits EventArgs

    Private _Sentence As String

    Public ReadOnly Property Sentence As String
        Get
            Return _Sentence
        End Get
    End Property

    Public Sub New(ByVal sentence As String)
        _Sentence = sentence
    End Sub

End Class

''' <summary>
''' Holds both the prior and the new state so that handlers can react to a particular
''' transition, not just to the resulting state.
''' </summary>
Friend NotInheritable Class TncStateChangedEventArgs : Inherits EventArgs

    Private _PreviousState As TncState
    Private _State As TncState

    Public ReadOnly Property PreviousState() As TncState
        Get
            Return _PreviousState
        End Get
    End Property

    Public ReadOnly Property State() As TncState
        Get
            Return _State
        End Get
    End Property

    ''' <summary>
    ''' The previous state comes first and the new state second. Both are TncState, so swapped
    ''' arguments would still compile.
    ''' </summary>
    Public Sub New(ByVal previousState As TncState, ByVal state As TncState)
        _PreviousState = previousState
        _State = state
    End Sub

End Class
