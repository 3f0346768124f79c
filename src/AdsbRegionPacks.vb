Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
'''  One named group of callsign / aircraft / operator words inside a region pack.
'''  Picking a preset in the options window fills in its words as include rules.
''' </summary>
Public NotInheritable Class AdsbPreset
    Public Property Name As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property Squawks As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Words are kept exactly as given: neither the built-in packs nor LoadFile trim them or change
    ''' their case.
    ''' </summary>
    Public Property CallsignPrefixes As List(Of String) = New List(Of String)()
    Public Property AircraftTypes As List(Of String) = New List(Of String)()
    Public Property Operators As List(Of String) = New List(Of String)()
End Class

''' <summary>
'''  Country or group specific ADS-B words: default squawks and named presets.
'''  The United States uses option code <see cref="UnitedStatesCode"/> and starts with the
'''  firefighting squawk (1255) plus named presets. Any other country defaults to
'''  <see cref="OtherCode"/> so no country specific hints are added. More packs can be added
'''  by placing JSON files into an AdsbRegions folder next to the application or
'''  under the data folder.
''' </summary>
Public NotInheritable Class AdsbRegionPack
    Public Const UnitedStatesCode As String = "US"
    Public Const OtherCode As String = "OTHER"
    ''' <summary>
    ''' Folder name appended to both search roots in GetRegionFolders.
    ''' </summary>
    Friend Const RegionFolderName As String = "AdsbRegions"

    Public Property Code As String = String.Empty
    Public Property Label As String = String.Empty
    ''' <summary>
    ''' Stays empty for the built-in Other pack and for any file pack whose default squawks all fail
    ''' AdsbSettings.IsValidSquawk.
    ''' </summary>
    Public Property DefaultSquawks As List(Of String) = New List(Of String)()
    Public Property Presets As List(Of AdsbPreset) = New List(Of AdsbPreset)()

    ''' <summary>
    '''  Find a preset by name in this pack, or returns null if it is not found.
    ''' </summary>
    Public Function FindPreset(name As String) As AdsbPreset
        ' Returns Nothing for a blank name before any search. If two presets share a name, the
        ' loop returns the first one, whatever the case.
        If String.IsNullOrWhiteSpace(name) = True Then Return Nothing
        For Each preset As AdsbPreset In Presets
            If String.Equals(preset.Name, name, StringComparison.OrdinalIgnoreCase) = True Then Return preset
        Next
        Return Nothing
    End Function

    ''' <summary>
    '''  Makes sure an ADS-B region and filter settings are in place (called when options are
    '''  used). Does nothing once the user has already made a choice. When no region has
    '''  been chosen the player's current position is used: inside the United States the
    '''  firefighting filter is turned on, anywhere else the region is set to "Other" and the
    '''  squawk filter is turned off so every aircraft is shown. The returned message (when
    '''  one is returned) should be shown to the player.
    ''' </summary>
    Public Shared Function EnsureRegionInitialized() As String
        ' Any non-blank value, including a code no pack has, counts as a choice, so the position
        ' check below runs only while the setting is blank.
        If String.IsNullOrWhiteSpace(My.Settings.adsbRegion) = False Then Return Nothing
        Dim inUnitedStates As Boolean = True
        ' Latitude 0 with longitude 0 counts as an unknown position, so the lookup is skipped and
        ' the region stays US.
        If Main._myLatitude <> 0.0R OrElse Main._myLongitude <> 0.0R Then
            inUnitedStates = UsLocationHelper.IsInUnitedStates(Main._myLatitude, Main._myLongitude)
        End If
        ' Both the region and the squawk changes below are written in the single Save call at the
        ' end.
        My.Settings.adsbRegion = If(inUnitedStates = True, UnitedStatesCode, OtherCode)

        Dim notice As String = Nothing
        ' The US branch leaves the squawk settings alone and returns Nothing, so the caller gets a
        ' message only in the Other case.
        If inUnitedStates = False Then
            My.Settings.adsbUseSquawkFilter = False
            My.Settings.adsbSquawkList = String.Empty
            notice = "ADS-B: your position is outside the United States, so the firefighting squawk filter (1255) was switched off and all aircraft in the map view are shown. You can choose a region and filters in Tools > Options > ADS-B."
        End If
        My.Settings.Save()
        Return notice
    End Function

    ''' <summary>
    '''  Every region pack: the built in ones plus optional JSON files found under
    '''  AdsbRegions in the application folder or the data folder.
    ''' </summary>
    Public Shared Function GetAll() As List(Of AdsbRegionPack)
        ' The built-in packs go in first so that file packs with the same code can replace them
        ' below.
        Dim all As New List(Of AdsbRegionPack) From {BuildUnitedStates(), BuildOther()}
        ' Folders are read in GetRegionFolders order, so a data folder pack replaces an
        ' application folder pack with the same code. Within one folder, a later file from
        ' GetFiles replaces an earlier one.
        For Each folder As String In GetRegionFolders()
            ' A failing folder is logged and the next folder is still searched. Packs already
            ' added from it stay in the list.
            Try
                If Directory.Exists(folder) = False Then Continue For
                For Each file As String In Directory.GetFiles(folder, "*.json")
                    Dim pack As AdsbRegionPack = LoadFile(file)
                    If pack Is Nothing = False Then
                        ' Codes match without regard to case, so removing before adding keeps at
                        ' most one pack per code.
                        all.RemoveAll(Function(existing As AdsbRegionPack) String.Equals(existing.Code, pack.Code, StringComparison.OrdinalIgnoreCase))
                        all.Add(pack)
                    End If
                Next
            Catch ex As Exception
                functions.Log("AdsbRegionPack.GetAll: could not read the folder " & folder & ": " & ex.Message)
            End Try
        Next
        Return all
    End Function

    ''' <summary>
    '''  Find the pack for a country code, or "Other" when the code is not known.
    '''  User defined packs in the AdsbRegions folder (next to the application or
    '''  under the data folder) are checked before the built in fallback, so an
    '''  <see cref="OtherCode"/> pack supplied this way overrides the built in one.
    ''' </summary>
    Public Shared Function Find(code As String) As AdsbRegionPack
        ' Each call rebuilds the built-in packs and reads every JSON file again, so results follow
        ' file changes without a restart.
        Dim packs As List(Of AdsbRegionPack) = GetAll()
        For Each pack As AdsbRegionPack In packs
            If String.Equals(pack.Code, code, StringComparison.OrdinalIgnoreCase) = True Then Return pack
        Next
        ' An OTHER pack is always in the list, either built in or a file pack replacing it.
        ' LoadFile upper-cases file codes, so First never runs out. A null or unknown code ends
        ' here too.
        Return packs.First(Function(pack As AdsbRegionPack) pack.Code = OtherCode)
    End Function

    ''' <summary>
    '''  The folders that are searched for extra region pack JSON files.
    ''' </summary>
    Public Shared Function GetRegionFolders() As List(Of String)
        ' The order matters: the data folder comes second, so its packs win over those next to the
        ' application.
        Return New List(Of String) From {Path.Combine(Main._applicationPath, RegionFolderName), Path.Combine(DataLocationService.DataFolder, RegionFolderName)}
    End Function

    Private Shared Function LoadFile(filePath As String) As AdsbRegionPack
        Try
            ' Keys missing from the JSON keep the PackFile initial values, so absent lists read as
            ' empty. Malformed JSON throws, is logged below, and the file is skipped.
            Dim loaded As PackFile = JsonConvert.DeserializeObject(Of PackFile)(File.ReadAllText(filePath, Encoding.UTF8))
            ' A file holding only JSON null deserializes to Nothing and is skipped here, as is one
            ' without a code or label.
            If loaded Is Nothing OrElse String.IsNullOrWhiteSpace(loaded.Code) = True OrElse String.IsNullOrWhiteSpace(loaded.Label) = True Then
                functions.Log("AdsbRegionPack: skipped " & filePath & " (it needs a ""code"" and a ""label"")")
                Return Nothing
            End If

            ' The code is trimmed and upper-cased, so a file with " us " becomes "US" and replaces
            ' the built-in United States pack in GetAll.
            Dim pack As New AdsbRegionPack With {.Code = loaded.Code.Trim().ToUpperInvariant(), .Label = loaded.Label.Trim()}
            ' Squawks that AdsbSettings.IsValidSquawk rejects are dropped without a log entry.
            pack.DefaultSquawks.AddRange(loaded.DefaultSquawks.Where(Function(code As String) AdsbSettings.IsValidSquawk(code)))

            For Each presetEntry As PresetFile In loaded.Presets
                ' Presets without a name are dropped, because FindPreset could never reach them.
                ' Duplicate names are kept, and FindPreset returns the first.
                If String.IsNullOrWhiteSpace(presetEntry.Name) = True Then Continue For
                ' A null description becomes empty, so callers never see Nothing there.
                Dim preset As New AdsbPreset With {.Name = presetEntry.Name.Trim(), .Description = If(presetEntry.Description, String.Empty)}
                preset.Squawks.AddRange(presetEntry.Squawks.Where(Function(code As String) AdsbSettings.IsValidSquawk(code)))
                ' Only blank entries are removed from the word lists. The rest are copied without
                ' trimming.
                preset.CallsignPrefixes.AddRange(presetEntry.CallsignPrefixes.Where(Function(word As String) String.IsNullOrWhiteSpace(word) = False))
                preset.AircraftTypes.AddRange(presetEntry.AircraftTypes.Where(Function(word As String) String.IsNullOrWhiteSpace(word) = False))
                preset.Operators.AddRange(presetEntry.Operators.Where(Function(word As String) String.IsNullOrWhiteSpace(word) = False))
                pack.Presets.Add(preset)
            Next
            Return pack
        Catch ex As Exception
            functions.Log("AdsbRegionPack: could not read " & filePath & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Shared Function BuildUnitedStates() As AdsbRegionPack
        Dim pack As New AdsbRegionPack With {.Code = UnitedStatesCode, .Label = "United States"}
        ' The default squawk list and the Firefighting preset both hold 1255, so choosing that
        ' preset keeps the default squawk and adds the callsign words.
        pack.DefaultSquawks.Add("1255")
        Dim firefighting As New AdsbPreset With {.Name = "Firefighting", .Description = "Squawk 1255 plus common air tanker and air attack callsigns"}
        firefighting.Squawks.Add("1255")
        firefighting.CallsignPrefixes.AddRange({"TANKER", "AIRATTACK", "BRAVO"})
        pack.Presets.Add(firefighting)
        Dim airAmbulance As New AdsbPreset With {.Name = "Air ambulance", .Description = "Medical flights (callsigns such as LIFEGUARD and MEDEVAC)"}
        airAmbulance.CallsignPrefixes.AddRange({"LIFEGUARD", "MEDEVAC", "AIRMED"})
        pack.Presets.Add(airAmbulance)
        Dim lawEnforcement As New AdsbPreset With {.Name = "Law enforcement", .Description = "Police, sheriff, state patrol and border patrol callsigns"}
        lawEnforcement.CallsignPrefixes.AddRange({"POLICE", "SHERIFF", "TROOPER", "CBP"})
        pack.Presets.Add(lawEnforcement)
        Dim searchRescue As New AdsbPreset With {.Name = "Search and rescue", .Description = "Rescue flights and Civil Air Patrol (callsigns RESCUE and CAP)"}
        searchRescue.CallsignPrefixes.AddRange({"RESCUE", "CAP"})
        pack.Presets.Add(searchRescue)
        Return pack
    End Function

    ''' <summary>
    ''' The Other pack has no default squawks and no presets, so it adds no country hints.
    ''' </summary>
    Private Shared Function BuildOther() As AdsbRegionPack
        Return New AdsbRegionPack With {.Code = OtherCode, .Label = "Other (no country settings)"}
    End Function

    ' ------------------------------------------------------------------ on file format
    ' These classes are only the shape of a region pack JSON file; they are converted to
    ' the public types above as soon as they are read.
    Friend NotInheritable Class PackFile
        ''' <summary>
        ''' These initial values are what a JSON file gets for any key it leaves out.
        ''' </summary>
        Public Property Code As String = String.Empty
        Public Property Label As String = String.Empty
        Public Property DefaultSquawks As List(Of String) = New List(Of String)()
        Public Property Presets As List(Of PresetFile) = New List(Of PresetFile)()
    End Class

    Friend NotInheritable Class PresetFile
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Squawks As List(Of String) = New List(Of String)()
        Public Property CallsignPrefixes As List(Of String) = New List(Of String)()
        Public Property AircraftTypes As List(Of String) = New List(Of String)()
        Public Property Operators As List(Of String) = New List(Of String)()
    End Class

End Class

''' <summary>
'''  A small, immutable copy of the words and limits that decide which aircraft are shown. It freezes
'''  the settings while the map is drawing so, for example, the first and second halves of a
'''  non-core-region search cannot use different settings if the player changes them part way through.
''' </summary>
Public NotInheritable Class AdsbFilterProfile
    ''' <summary>
    ''' The on/off switch only. HasIncludeRules also needs at least one word before the include
    ''' rules take effect.
    ''' </summary>
    Public Property IsUsingIncludeRules As Boolean
    Public Property IncludeSquawks As IReadOnlyList(Of String) = New List(Of String)()
    Public Property IncludeCallsignPrefixes As IReadOnlyList(Of String) = New List(Of String)()
    Public Property IncludeAircraftTypes As IReadOnlyList(Of String) = New List(Of String)()
    Public Property IncludeOperators As IReadOnlyList(Of String) = New List(Of String)()
    Public Property IsHidingGroundTraffic As Boolean
    ''' <summary>
    ''' Nothing means no altitude cap. FromPreset and WithAltitude replace it only when an override
    ''' has a value.
    ''' </summary>
    Public Property MaxAltitudeFeet As Integer?
    Public Property MaxSpeedKnots As Integer?

    ''' <summary>True when the player wants to show only flights that match at least one include rule.</summary>
    Public ReadOnly Property HasIncludeRules As Boolean
        Get
            ' The switch turned on with every list empty counts as having no include rules.
            Return Me.IsUsingIncludeRules = True AndAlso (
                Me.IncludeSquawks.Count > 0 OrElse Me.IncludeCallsignPrefixes.Count > 0 OrElse
                Me.IncludeAircraftTypes.Count > 0 OrElse Me.IncludeOperators.Count > 0)
        End Get
    End Property

    ''' <summary>True when the only include rules are squawk codes, so the cheap code path applies.</summary>
    Public ReadOnly Property IsSquawkOnly As Boolean
        Get
            ' Squawks {"1255"} and nothing else gives True. Adding the callsign prefix "TANKER"
            ' gives False, because words beyond squawks are then present.
            Return Me.HasIncludeRules = True AndAlso Me.IncludeSquawks.Count > 0 AndAlso
                Me.IncludeCallsignPrefixes.Count = 0 AndAlso Me.IncludeAircraftTypes.Count = 0 AndAlso Me.IncludeOperators.Count = 0
        End Get
    End Property

    ''' <summary>Builds an immutable copy of the given preset's include rules.</summary>
    Public Shared Function FromPreset(preset As AdsbPreset, baseProfile As AdsbFilterProfile, maxAltitudeOverrideFeet As Integer?) As AdsbFilterProfile
        ' The preset alone decides whether include rules are on: a preset with no words gives a
        ' profile whose HasIncludeRules is False, whatever the base profile held.
        Dim hasWords As Boolean = preset.Squawks.Count > 0 OrElse preset.CallsignPrefixes.Count > 0 OrElse
            preset.AircraftTypes.Count > 0 OrElse preset.Operators.Count > 0
        ' The preset lists are copied into new lists, so later changes to the preset do not reach
        ' this profile. The ground, altitude and speed limits come from the base profile.
        Return New AdsbFilterProfile With {
            .IsUsingIncludeRules = hasWords,
            .IncludeSquawks = New List(Of String)(preset.Squawks),
            .IncludeCallsignPrefixes = New List(Of String)(preset.CallsignPrefixes),
            .IncludeAircraftTypes = New List(Of String)(preset.AircraftTypes),
            .IncludeOperators = New List(Of String)(preset.Operators),
            .IsHidingGroundTraffic = baseProfile.IsHidingGroundTraffic,
            .MaxAltitudeFeet = If(maxAltitudeOverrideFeet.HasValue = True, maxAltitudeOverrideFeet, baseProfile.MaxAltitudeFeet),
            .MaxSpeedKnots = baseProfile.MaxSpeedKnots
        }
    End Function

    ''' <summary>
    '''  Returns the same profile but capped to the given altitude (or the base profile when there is none),
    '''  which makes it easy to search the core region and the rest of the area with different caps.
    ''' </summary>
    Public Shared Function WithAltitude(baseProfile As AdsbFilterProfile, maxAltitudeOverrideFeet As Integer?) As AdsbFilterProfile
        ' With no override, the very same base instance is returned, not a copy.
        If Not maxAltitudeOverrideFeet.HasValue = True Then Return baseProfile
        ' The word lists are shared with the base profile, not copied. Only the altitude cap
        ' differs.
        Return New AdsbFilterProfile With {
            .IsUsingIncludeRules = baseProfile.IsUsingIncludeRules,
            .IncludeSquawks = baseProfile.IncludeSquawks,
            .IncludeCallsignPrefixes = baseProfile.IncludeCallsignPrefixes,
            .IncludeAircraftTypes = baseProfile.IncludeAircraftTypes,
            .IncludeOperators = baseProfile.IncludeOperators,
            .IsHidingGroundTraffic = baseProfile.IsHidingGroundTraffic,
            .MaxAltitudeFeet = maxAltitudeOverrideFeet,
            .MaxSpeedKnots = baseProfile.MaxSpeedKnots
        }
    End Function
End Class
