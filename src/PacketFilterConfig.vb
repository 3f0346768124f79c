''' <summary>
''' The packet filter as set in PacketFilterForm, saved as JSON by PacketFilterService and inside
''' each PacketFilterPreset. Text criteria hold several entries separated by commas (callsigns and
''' tocalls also by spaces); a blank criterion is ignored. A new config is switched off, in Include
''' mode, applies to the map only and filters every source.
''' </summary>
Public Class PacketFilterConfig
    Public Property Enabled As Boolean
    Public Property Mode As FilterMode = FilterMode.Include
    ''' <summary>False = the filter hides stations on the map only.</summary>
    Public Property ApplyToLastHeard As Boolean
    ''' <summary>Callsign patterns; * stands for any run of characters and ? for one.</summary>
    Public Property Callsigns As String = ""
    ''' <summary>Tocall (destination) patterns, with the same wildcards as Callsigns.</summary>
    Public Property Group As String = ""
    ''' <summary>Words looked for anywhere in the digipeater path.</summary>
    Public Property PathKeyword As String = ""
    ''' <summary>Words looked for anywhere in the comment.</summary>
    Public Property CommentKeyword As String = ""
    ''' <summary>
    ''' The sources whose stations are filtered; stations from an unticked source are always shown.
    ''' </summary>
    Public Property SourceIS As Boolean = True
    Public Property IsTnc1Filtered As Boolean = True
    Public Property IsTnc2Filtered As Boolean = True
    Public Property Symbols As New List(Of SymbolPair)
    ''' <summary>Custom symbols the user added before, offered again in the symbol list.</summary>
    Public Property CustomSymbolHistory As New List(Of SymbolPair)

    Public Sub SetTncSources(tnc1 As Boolean, tnc2 As Boolean)
        IsTnc1Filtered = tnc1
        IsTnc2Filtered = tnc2
    End Sub
End Class
