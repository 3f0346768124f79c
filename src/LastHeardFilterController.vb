''' <summary>
''' Applies the packet filter to the Last Heard tree while PacketFilterService.Config.ApplyToLastHeard
''' is on. A station's Position, Weather and Misc entries of one section (REP from RF, TCP from
''' APRS-IS) are hidden together, judged on the inputs of its latest position report. A hidden entry
''' is taken out of the tree but stays in the shared node cache, so it can be put back, replaced or
''' expired like a shown one. Packet errors are never hidden. Called on the UI thread.
''' </summary>
Friend NotInheritable Class LastHeardFilterController
    Private Shared ReadOnly EntryKinds As String() = {"POS", "WTR", "MSC"}

    Private ReadOnly _tree As TreeView
    Private ReadOnly _parents As Dictionary(Of String, TreeNode)
    Private ReadOnly _nodeCache As Dictionary(Of String, TreeNode)
    ''' <summary>The latest position inputs of each station, keyed "REP:callsign" or "TCP:callsign".</summary>
    Private ReadOnly _inputs As New Dictionary(Of String, String())

    Friend Sub New(tree As TreeView, parents As Dictionary(Of String, TreeNode), nodeCache As Dictionary(Of String, TreeNode))
        _tree = tree
        _parents = parents
        _nodeCache = nodeCache
    End Sub

    Friend Sub RememberPositionInputs(source As Main.dataSource, callsign As String, group As String, unprotoPath As String,
                                      text As String, symbolTable As String, symbolCode As String)
        _inputs(SectionOf(source) & ":" & callsign) = {callsign, group, unprotoPath, text, symbolTable, symbolCode}
    End Sub

    ''' <summary>Puts a new entry at the top of its section; ReevaluateStation then hides it if need be.</summary>
    Friend Sub PlaceNewNode(node As TreeNode)
        Dim parent As TreeNode = ParentOf(node.Name)
        If parent IsNot Nothing Then parent.Nodes.Insert(0, node)
    End Sub

    Friend Sub ReevaluateStation(source As Main.dataSource, callsign As String)
        Apply(SectionOf(source), callsign)
    End Sub

    ''' <summary>Takes an entry out of the tree and the cache, whether it is shown or hidden.</summary>
    Friend Sub RemoveEntry(key As String)
        Dim node As TreeNode = Nothing
        If _nodeCache.TryGetValue(key, node) Then
            node.Remove()
            _nodeCache.Remove(key)
        End If
        Dim parts As String() = key.Split({":"c}, 3)
        If parts.Length = 3 AndAlso parts(1) = "POS" Then _inputs.Remove(parts(0) & ":" & parts(2))
    End Sub

    ''' <summary>Removes every entry of a section such as "REP:POS", hidden ones included.</summary>
    Friend Sub ClearSection(sectionKey As String)
        For Each key In _nodeCache.Keys.Where(Function(k) k.StartsWith(sectionKey & ":", StringComparison.Ordinal)).ToList()
            RemoveEntry(key)
        Next
        Dim parent As TreeNode = Nothing
        If _parents.TryGetValue(sectionKey, parent) Then parent.Nodes.Clear()
    End Sub

    ''' <summary>Removes the station entries last heard before the cutoff.</summary>
    Friend Sub ExpireOlderThan(cutoff As Date)
        For Each pair In _nodeCache.Where(Function(p) TypeOf p.Value.Tag Is LastHeardEntryInfo AndAlso
                                              DirectCast(p.Value.Tag, LastHeardEntryInfo).LastHeard < cutoff).ToList()
            RemoveEntry(pair.Key)
        Next
    End Sub

    ''' <summary>Judges every station again, after the filter has changed.</summary>
    Friend Sub Sweep()
        _tree.BeginUpdate()
        Try
            For Each parts In _nodeCache.Keys.Select(Function(k) k.Split({":"c}, 3)).
                    Where(Function(p) p.Length = 3 AndAlso EntryKinds.Contains(p(1))).ToList()
                Apply(parts(0), parts(2))
            Next
        Finally
            _tree.EndUpdate()
        End Try
    End Sub

    ''' <summary>Shows or hides the entries of one station in one section ("REP" or "TCP").</summary>
    Private Sub Apply(section As String, callsign As String)
        Dim isShown As Boolean = Passes(section, callsign)
        For Each kind In EntryKinds
            Dim node As TreeNode = Nothing
            If Not _nodeCache.TryGetValue(section & ":" & kind & ":" & callsign, node) Then Continue For
            If isShown AndAlso node.Parent Is Nothing Then
                InsertByTime(ParentOf(node.Name), node)
            ElseIf Not isShown AndAlso node.Parent IsNot Nothing Then
                node.Remove()
            End If
        Next
    End Sub

    Private Function Passes(section As String, callsign As String) As Boolean
        Dim cfg As PacketFilterConfig = PacketFilterService.Config
        Dim inputs As String() = Nothing
        If Not cfg.Enabled OrElse Not cfg.ApplyToLastHeard OrElse Not _inputs.TryGetValue(section & ":" & callsign, inputs) Then Return True
        ' The receiving TNC is read from the position entry, which carries it in its tag.
        Dim position As TreeNode = Nothing
        Dim tncNumber As Integer = 0
        If _nodeCache.TryGetValue(section & ":POS:" & callsign, position) AndAlso TypeOf position.Tag Is LastHeardEntryInfo Then
            tncNumber = DirectCast(position.Tag, LastHeardEntryInfo).TncNumber
        End If
        Dim source As Main.dataSource = If(section = "TCP", Main.dataSource.APRSIS, Main.dataSource.RF)
        Return PacketFilterService.PassesFilter(inputs(0), inputs(1), inputs(2), inputs(3), inputs(4), inputs(5), source, tncNumber)
    End Function

    ''' <summary>Puts a returning entry back among its section's entries, newest first.</summary>
    Private Shared Sub InsertByTime(parent As TreeNode, node As TreeNode)
        If parent Is Nothing Then Return
        Dim heard As Date = If(TypeOf node.Tag Is LastHeardEntryInfo, DirectCast(node.Tag, LastHeardEntryInfo).LastHeard, Date.MaxValue)
        Dim index As Integer = 0
        While index < parent.Nodes.Count AndAlso TypeOf parent.Nodes(index).Tag Is LastHeardEntryInfo AndAlso
              DirectCast(parent.Nodes(index).Tag, LastHeardEntryInfo).LastHeard > heard
            index += 1
        End While
        parent.Nodes.Insert(index, node)
    End Sub

    ''' <summary>The section node for an entry key such as "REP:POS:callsign".</summary>
    Private Function ParentOf(key As String) As TreeNode
        Dim parts As String() = If(key, "").Split({":"c}, 3)
        Dim parent As TreeNode = Nothing
        If parts.Length = 3 Then _parents.TryGetValue(parts(0) & ":" & parts(1), parent)
        Return parent
    End Function

    Private Shared Function SectionOf(source As Main.dataSource) As String
        ' As in the Last Heard keys, everything that is not APRS-IS goes under REP.
        Return If(source = Main.dataSource.APRSIS, "TCP", "REP")
    End Function
End Class
