Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' The packet filter that decides which stations are shown on the map (and, when chosen, in Last
''' Heard). The filter and the named presets are kept as JSON in the data folder. Every member takes
''' FilterLock, because the UI changes the filter while packets are checked against it.
''' </summary>
Friend NotInheritable Class PacketFilterService
    Private Const ConfigFileName As String = "PinPointFilters.json"
    Private Const PresetsFileName As String = "PinPointFilterPresets.json"

    Private Shared ReadOnly FilterLock As New Object()
    Private Shared _config As New PacketFilterConfig()
    Private Shared _presets As New List(Of PacketFilterPreset)
    ''' <summary>Stations whose latest report is an emergency; they pass whatever the filter says.</summary>
    Private Shared ReadOnly EmergencyStations As New HashSet(Of String)(StringComparer.Ordinal)

    Private Sub New()
    End Sub

    ''' <summary>The live filter. Assigning Nothing puts a new, switched-off filter in place.</summary>
    Friend Shared Property Config As PacketFilterConfig
        Get
            SyncLock FilterLock
                Return _config
            End SyncLock
        End Get
        Set(value As PacketFilterConfig)
            SyncLock FilterLock
                _config = If(value, New PacketFilterConfig())
            End SyncLock
        End Set
    End Property

    ''' <summary>Reads the saved filter; a missing or unreadable file leaves the filter off.</summary>
    Friend Shared Sub Load()
        Try
            Dim status As SafeFileLoadStatus
            Dim loaded As PacketFilterConfig = SafeFile.LoadJson(Of PacketFilterConfig)(DataLocationService.GetFilePath(ConfigFileName), status)
            If loaded IsNot Nothing Then Config = loaded
        Catch ex As Exception
            functions.Log("!!PacketFilterService.Load: " & ex.Message)
        End Try
    End Sub

    Friend Shared Sub Save()
        Try
            SyncLock FilterLock
                SafeFile.WriteAllTextSafely(DataLocationService.GetFilePath(ConfigFileName), JsonConvert.SerializeObject(_config, Formatting.Indented), Encoding.UTF8)
            End SyncLock
        Catch ex As Exception
            functions.Log("!!PacketFilterService.Save: " & ex.Message)
        End Try
    End Sub

    Friend Shared Sub LoadPresets()
        Try
            Dim status As SafeFileLoadStatus
            Dim loaded As List(Of PacketFilterPreset) = SafeFile.LoadJson(Of List(Of PacketFilterPreset))(DataLocationService.GetFilePath(PresetsFileName), status)
            If loaded Is Nothing Then Return
            SyncLock FilterLock
                ' Presets without a name or a filter cannot be picked, so they are dropped.
                _presets = loaded.Where(Function(p) p IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(p.Name) AndAlso p.Config IsNot Nothing).ToList()
            End SyncLock
        Catch ex As Exception
            functions.Log("!!PacketFilterService.LoadPresets: " & ex.Message)
        End Try
    End Sub

    Friend Shared Sub SavePresets()
        Try
            SyncLock FilterLock
                SafeFile.WriteAllTextSafely(DataLocationService.GetFilePath(PresetsFileName), JsonConvert.SerializeObject(_presets, Formatting.Indented), Encoding.UTF8)
            End SyncLock
        Catch ex As Exception
            functions.Log("!!PacketFilterService.SavePresets: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The preset names in alphabetical order, ignoring case.</summary>
    Friend Shared Function GetPresetNames() As IEnumerable(Of String)
        SyncLock FilterLock
            Return _presets.Select(Function(p) p.Name).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
        End SyncLock
    End Function

    ''' <summary>The filter saved under the name (case ignored), or Nothing.</summary>
    Friend Shared Function GetPresetConfig(name As String) As PacketFilterConfig
        SyncLock FilterLock
            Return FindPreset(name)?.Config
        End SyncLock
    End Function

    ''' <summary>Stores the filter under the name, replacing a preset of the same name.</summary>
    Friend Shared Sub SavePreset(name As String, cfg As PacketFilterConfig)
        SyncLock FilterLock
            _presets.Remove(FindPreset(name))
            _presets.Add(New PacketFilterPreset With {.Name = name.Trim(), .Config = cfg})
        End SyncLock
        SavePresets()
    End Sub

    Friend Shared Sub DeletePreset(name As String)
        SyncLock FilterLock
            _presets.Remove(FindPreset(name))
        End SyncLock
        SavePresets()
    End Sub

    Private Shared Function FindPreset(name As String) As PacketFilterPreset
        Return _presets.FirstOrDefault(Function(p) String.Equals(p.Name, If(name, "").Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' True when the station is to be shown. It always is while the filter is off, while it has no
    ''' criteria, when it came from a source the filter leaves alone, or while it is in emergency.
    ''' Otherwise it matches when any criterion matches: a callsign or tocall pattern, a path or
    ''' comment word, or a symbol; Include shows the matching stations and Exclude hides them.
    ''' </summary>
    Friend Shared Function PassesFilter(callsign As String, group As String, unprotoPath As String, comment As String,
                                        symbolTable As String, symbolCode As String,
                                        source As Main.dataSource, tncNumber As Integer) As Boolean
        SyncLock FilterLock
            Dim cfg As PacketFilterConfig = _config
            If Not cfg.Enabled OrElse EmergencyStations.Contains(NormalizeCallsign(callsign)) Then Return True
            ' RF heard without a TNC number counts as TNC 1.
            Dim isSourceFiltered As Boolean = If(source = Main.dataSource.APRSIS, cfg.SourceIS,
                                                 If(tncNumber = 2, cfg.IsTnc2Filtered, cfg.IsTnc1Filtered))
            If Not isSourceFiltered Then Return True

            Dim callsignPatterns = SplitList(cfg.Callsigns, True)
            Dim tocallPatterns = SplitList(cfg.Group, True)
            Dim pathWords = SplitList(cfg.PathKeyword, False)
            Dim commentWords = SplitList(cfg.CommentKeyword, False)
            If callsignPatterns.Length + tocallPatterns.Length + pathWords.Length + commentWords.Length + cfg.Symbols.Count = 0 Then Return True

            Dim isMatch As Boolean =
                callsignPatterns.Any(Function(p) IsWildcardMatch(NormalizeCallsign(callsign), p)) OrElse
                tocallPatterns.Any(Function(p) IsWildcardMatch(NormalizeCallsign(group), p)) OrElse
                pathWords.Any(Function(w) If(unprotoPath, "").IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                commentWords.Any(Function(w) If(comment, "").IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                cfg.Symbols.Any(Function(s) s.Table = symbolTable AndAlso s.Code = symbolCode)
            Return If(cfg.Mode = FilterMode.Include, isMatch, Not isMatch)
        End SyncLock
    End Function

    ''' <summary>True when the key is one of the callsign entries (as written, case ignored).</summary>
    Friend Shared Function IsInCallsignFilter(key As String) As Boolean
        SyncLock FilterLock
            Return SplitList(_config.Callsigns, True).Contains(NormalizeCallsign(key))
        End SyncLock
    End Function

    Friend Shared Sub AddToCallsignFilter(key As String)
        SyncLock FilterLock
            Dim entries = SplitList(_config.Callsigns, True).ToList()
            If Not entries.Contains(NormalizeCallsign(key)) Then entries.Add(NormalizeCallsign(key))
            _config.Callsigns = String.Join(", ", entries)
        End SyncLock
        Save()
    End Sub

    Friend Shared Sub RemoveFromCallsignFilter(key As String)
        SyncLock FilterLock
            _config.Callsigns = String.Join(", ", SplitList(_config.Callsigns, True).Where(Function(e) e <> NormalizeCallsign(key)))
        End SyncLock
        Save()
    End Sub

    Friend Shared Sub SetStationEmergency(callsign As String, isEmergency As Boolean)
        SyncLock FilterLock
            If isEmergency Then
                EmergencyStations.Add(NormalizeCallsign(callsign))
            Else
                EmergencyStations.Remove(NormalizeCallsign(callsign))
            End If
        End SyncLock
    End Sub

    Friend Shared Sub ClearStationEmergencies()
        SyncLock FilterLock
            EmergencyStations.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Remembers a custom symbol for the symbol list; for one already known only a new, non-blank
    ''' description is taken.
    ''' </summary>
    Friend Shared Sub AddToCustomSymbolHistory(table As String, code As String, description As String)
        SyncLock FilterLock
            Dim known As SymbolPair = _config.CustomSymbolHistory.FirstOrDefault(Function(s) s.Table = table AndAlso s.Code = code)
            If known Is Nothing Then
                _config.CustomSymbolHistory.Add(New SymbolPair With {.Table = table, .Code = code, .Description = description})
            ElseIf description <> "" Then
                known.Description = description
            End If
        End SyncLock
        Save()
    End Sub

    ''' <summary>Upper case with Ø read as 0, as the context menu builds its filter keys.</summary>
    Private Shared Function NormalizeCallsign(callsign As String) As String
        Return If(callsign, "").Trim().Replace("Ø", "0").ToUpperInvariant()
    End Function

    ''' <summary>
    ''' The entries of a criterion: separated by commas or semicolons, and for callsign lists also by
    ''' spaces; those are normalised like callsigns.
    ''' </summary>
    Private Shared Function SplitList(text As String, isCallsignList As Boolean) As String()
        Dim separators As Char() = If(isCallsignList, {","c, ";"c, " "c, ControlChars.Tab}, {","c, ";"c})
        Return If(text, "").Split(separators, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(e) If(isCallsignList, NormalizeCallsign(e), e.Trim())).Where(Function(e) e <> "").ToArray()
    End Function

    Private Shared Function IsWildcardMatch(value As String, pattern As String) As Boolean
        Return Regex.IsMatch(value, "^" & Regex.Escape(pattern).Replace("\*", ".*").Replace("\?", ".") & "$")
    End Function
End Class
