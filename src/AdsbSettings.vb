Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' One snapshot of the live ADS-B settings, read from My.Settings so the background
''' refresh thread never touches the screen. Numbers are kept within safe ranges.
''' </summary>
Public NotInheritable Class AdsbSettings

    ''' <summary>The shortest refresh interval allowed for the public online sources.</summary>
    Private Const MinOnlineRefreshSeconds As Integer = 10

    ''' <summary>The longest refresh interval allowed.</summary>
    Private Const MaxRefreshSeconds As Integer = 300

    ''' <summary>The shortest refresh interval allowed for a local receiver.</summary>
    Private Const MinLocalRefreshSeconds As Integer = 1

    ''' <summary>The lowest the aircraft limit can be set to.</summary>
    Private Const MinAircraftLimit As Integer = 10

    ''' <summary>The highest the aircraft limit can be set to.</summary>
    Private Const MaxAircraftLimit As Integer = 500

    ''' <summary>The highest an altitude cut off can be set to in feet.</summary>
    Private Const MaxAltitudeLimitFeet As Integer = 60000

    ''' <summary>The highest a speed cut off can be set to in knots.</summary>
    Private Const MaxSpeedLimitKnots As Integer = 1000

    ''' <summary>
    ''' When filled by FromMySettings this is True only while the local receiver is off.
    ''' </summary>
    Public Property IsUsingAdsbLol As Boolean

    ''' <summary>
    ''' When filled by FromMySettings this is True only while both the local receiver and
    ''' IsUsingAdsbLol are off.
    ''' </summary>
    Public Property IsUsingAdsbFi As Boolean

    Public Property IsUsingLocalReceiver As Boolean

    ''' <summary>
    ''' This value is already normalized; an empty string means no address was entered, and
    ''' IsAnySourceEnabled then ignores the local receiver.
    ''' </summary>
    Public Property LocalReceiverUrl As String = String.Empty

    Public Property IsUsing978 As Boolean

    ''' <summary>
    ''' FromMySettings holds this between 10 and 300 seconds.
    ''' </summary>
    Public Property OnlineRefreshSeconds As Integer

    ''' <summary>
    ''' FromMySettings holds this between 1 and 300 seconds.
    ''' </summary>
    Public Property LocalRefreshSeconds As Integer

    Public Property IsUsingAltitudeLimit As Boolean

    ''' <summary>
    ''' Held between 0 and 60000, and applied only while IsUsingAltitudeLimit is on.
    ''' </summary>
    Public Property MaxAltitudeFeet As Integer

    Public Property IsUsingSpeedLimit As Boolean

    Public Property MaxSpeedKnots As Integer

    Public Property IsUsingSquawkFilter As Boolean

    ''' <summary>
    ''' Holds only valid, distinct four-digit squawk codes, in the order they were typed.
    ''' </summary>
    Public Property SquawkCodes As IReadOnlyList(Of String) = New List(Of String)

    Public Property IncludeCallsignPrefixes As IReadOnlyList(Of String) = New List(Of String)

    Public Property IncludeAircraftTypes As IReadOnlyList(Of String) = New List(Of String)

    Public Property IncludeOperators As IReadOnlyList(Of String) = New List(Of String)

    Public Property IsAlertingOnEmergency As Boolean

    Public Property IsAlsoShowingMapView As Boolean

    ''' <summary>
    ''' The filter profile built from the global settings, applied to every aircraft.
    ''' </summary>
    Public ReadOnly Property GlobalProfile As AdsbFilterProfile
        Get
            ' A new profile is built on each read; IsUsingSquawkFilter switches on all four
            ' include lists together, not only the squawk codes.
            Dim profile As New AdsbFilterProfile()
            profile.IsUsingIncludeRules = Me.IsUsingSquawkFilter
            profile.IncludeSquawks = Me.SquawkCodes
            profile.IncludeCallsignPrefixes = Me.IncludeCallsignPrefixes
            profile.IncludeAircraftTypes = Me.IncludeAircraftTypes
            profile.IncludeOperators = Me.IncludeOperators
            profile.IsHidingGroundTraffic = Me.IsHidingGroundTraffic
            ' The CType to Integer? is needed because If(cond, Integer, Nothing) would have
            ' the type Integer and turn Nothing into 0, which would hide every aircraft flying
            ' above 0 feet.
            profile.MaxAltitudeFeet = If(Me.IsUsingAltitudeLimit, CType(Me.MaxAltitudeFeet, Integer?), Nothing)
            profile.MaxSpeedKnots = If(Me.IsUsingSpeedLimit, CType(Me.MaxSpeedKnots, Integer?), Nothing)
            Return profile
        End Get
    End Property

    Public Property IsHidingGroundTraffic As Boolean

    Public Property MaxAircraft As Integer

    ''' <summary>
    ''' True when at least one usable source of aircraft data is chosen.
    ''' </summary>
    Public ReadOnly Property IsAnySourceEnabled As Boolean
        Get
            ' A local receiver counts as a source only when it has an address, so a receiver
            ' that is ticked but has a blank address counts as no source.
            Return Me.IsUsingAdsbLol OrElse Me.IsUsingAdsbFi OrElse
                   (Me.IsUsingLocalReceiver AndAlso LocalReceiverUrl.Length > 0)
        End Get
    End Property

    ''' <summary>
    ''' Reads the settings. A local receiver takes priority over the online sources,
    ''' and adsb.lol over adsb.fi.
    ''' </summary>
    Public Shared Function FromMySettings() As AdsbSettings
        Dim s As AdsbSettings = New AdsbSettings()
        ' Only one source is ever chosen: if all three are ticked, only the local receiver is
        ' used; if both online sources are ticked, only IsUsingAdsbLol is used.
        s.IsUsingAdsbLol = My.Settings.adsbUseAdsbLol AndAlso Not My.Settings.adsbUseLocal
        s.IsUsingAdsbFi = My.Settings.adsbUseAdsbFi AndAlso Not My.Settings.adsbUseLocal AndAlso Not My.Settings.adsbUseAdsbLol
        s.IsUsingLocalReceiver = My.Settings.adsbUseLocal
        ' The address is normalized here too, so IsAnySourceEnabled tests the same text the
        ' receiver class will use; an address of only spaces becomes "".
        s.LocalReceiverUrl = LocalReceiverSource.NormalizeBaseUrl(My.Settings.adsbLocalBaseUrl)
        s.IsUsing978 = My.Settings.adsbLocalUse978
        ' The clamp is written as Min(max, Max(min, value)); for example 5 becomes 10, 900
        ' becomes 300, and 60 stays 60.
        s.OnlineRefreshSeconds = Math.Min(MaxRefreshSeconds, Math.Max(MinOnlineRefreshSeconds, My.Settings.adsbOnlineRefreshSeconds))
        s.LocalRefreshSeconds = Math.Min(MaxRefreshSeconds, Math.Max(MinLocalRefreshSeconds, My.Settings.adsbLocalRefreshSeconds))
        s.IsUsingAltitudeLimit = My.Settings.adsbUseAltitudeLimit
        ' A negative altitude becomes 0 and anything above 60000 becomes 60000; the speed on
        ' the line below is clamped the same way, between 0 and 1000.
        s.MaxAltitudeFeet = Math.Min(MaxAltitudeLimitFeet, Math.Max(0, My.Settings.adsbMaxAltitudeFeet))
        s.IsUsingSpeedLimit = My.Settings.adsbUseSpeedLimit
        s.MaxSpeedKnots = Math.Min(MaxSpeedLimitKnots, Math.Max(0, My.Settings.adsbMaxSpeedKnots))
        s.IsUsingSquawkFilter = My.Settings.adsbUseSquawkFilter
        ' Invalid and repeated codes are dropped without any message.
        s.SquawkCodes = ParseSquawkCodes(My.Settings.adsbSquawkList)
        s.IncludeCallsignPrefixes = ParseWordList(My.Settings.adsbIncludeCallsigns)
        s.IncludeAircraftTypes = ParseWordList(My.Settings.adsbIncludeTypes)
        s.IncludeOperators = ParseWordList(My.Settings.adsbIncludeOperators)
        s.IsAlsoShowingMapView = My.Settings.adsbAlsoShowMapView
        s.IsAlertingOnEmergency = My.Settings.adsbAlertOnEmergency
        s.IsHidingGroundTraffic = My.Settings.adsbHideOnGround
        ' For example 0 becomes 10, 2000 becomes 500, and 250 stays 250.
        s.MaxAircraft = Math.Min(MaxAircraftLimit, Math.Max(MinAircraftLimit, My.Settings.adsbMaxAircraft))
        Return s
    End Function

    ''' <summary>
    ''' Turns the squawk codes typed by the user into a list of valid, distinct codes.
    ''' </summary>
    Public Shared Function ParseSquawkCodes(text As String) As IReadOnlyList(Of String)
        Dim result As List(Of String) = New List(Of String)()
        If String.IsNullOrWhiteSpace(text) Then Return result
        ' Spaces and tabs split the text as well as commas and semicolons, and
        ' RemoveEmptyEntries drops the gaps left by doubled separators.
        Dim parts As String() = text.Split(New Char() {","c, ";"c, " "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        For Each part As String In parts
            Dim squawk As String = part.Trim()
            ' Trim removes other whitespace, such as line breaks, that would otherwise fail
            ' the length check; for example "7700, 7600;7700 8000" gives 7700 and 7600,
            ' because the repeat is skipped and 8 is not octal.
            If IsValidSquawk(squawk) AndAlso Not result.Contains(squawk) Then result.Add(squawk)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Turns a comma separated list typed by the user into a list of distinct words.
    ''' </summary>
    Public Shared Function ParseWordList(text As String) As IReadOnlyList(Of String)
        Dim result As List(Of String) = New List(Of String)()
        If String.IsNullOrWhiteSpace(text) Then Return result
        ' Spaces do not split the text, so an operator name made of several words stays whole;
        ' line breaks do split it, so one entry per line also works.
        Dim parts As String() = text.Split(New Char() {","c, ";"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        For Each part As String In parts
            Dim word As String = part.Trim()
            ' Repeats are found ignoring case and the first spelling is kept, so "BAW, baw;
            ' EZY" gives "BAW" and "EZY"; an entry that is empty after trimming is dropped.
            If word.Length > 0 AndAlso Not result.Contains(word, StringComparer.OrdinalIgnoreCase) Then result.Add(word)
        Next
        Return result
    End Function

    ''' <summary>
    ''' A squawk code is exactly four octal digits (0-7).
    ''' </summary>
    Public Shared Function IsValidSquawk(code As String) As Boolean
        ' Null text, or text of any length other than four, is rejected before the characters
        ' are checked.
        If code Is Nothing OrElse code.Length <> 4 Then Return False
        For Each c As Char In code
            ' Characters are compared by their code, so 8, 9, letters and signs all fail;
            ' "7700" passes and "7800" fails.
            If c < "0"c OrElse c > "7"c Then Return False
        Next
        Return True
    End Function

End Class
