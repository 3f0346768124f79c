''' <summary>
''' The APRS upload settings used while the program is running.
''' </summary>
Public NotInheritable Class AdsbAprsRelaySettings
    ''' <summary>
    ''' The most aircraft that may be sent to APRS at one time.
    ''' </summary>
    Public Const MaxAircraft As Integer = 5

    ''' <summary>
    ''' Bounds applied by FromMySettings: a saved 0 becomes 1 and a saved 45 becomes 30.
    ''' </summary>
    Public Const MinIntervalMinutes As Integer = 1
    Public Const MaxIntervalMinutes As Integer = 30
    ''' <summary>
    ''' Also the interval of a newly created instance.
    ''' </summary>
    Public Const DefaultIntervalMinutes As Integer = 2

    ''' <summary>
    ''' The most entries a path can keep, such as WIDE1-1,WIDE2-1
    ''' </summary>
    Private Const MaxPathEntries As Integer = 8

    ''' <summary>
    ''' Path entries that belong to APRS-IS rather than to radio,
    ''' and so may not be used in a path for radio.
    ''' </summary>
    Private Shared ReadOnly ForbiddenPathEntries As String() = {"TCPIP", "TCPXX", "NOGATE", "RFONLY", "QAR", "QAO", "QAC", "QAX", "QAS", "QAU"}

    Public Property IsAllowed As Boolean
    Public Property IntervalMinutes As Integer = DefaultIntervalMinutes

    ''' <summary>
    ''' When false, GetDestinations ignores the three selections below and uses whichever TNCs are
    ''' connected.
    ''' </summary>
    Public Property AreChannelsChosen As Boolean
    Public Property IsTnc1Selected As Boolean
    Public Property IsTnc2Selected As Boolean
    Public Property IsAprsIsSelected As Boolean

    ''' <summary>
    ''' FromMySettings fills this with a normalized path, or empty for no path. A value set directly
    ''' is not checked here.
    ''' </summary>
    Public Property RfPath As String = String.Empty

    Public Property IsNoticeAccepted As Boolean

    ''' <summary>
    ''' How often any one object is reported to APRS, as a span of time.
    ''' </summary>
    Public ReadOnly Property Interval As TimeSpan
        Get
            ' Example: the default of 2 gives a two-minute span, which the relay compares with the
            ' time since its last send.
            Return TimeSpan.FromMinutes(IntervalMinutes)
        End Get
    End Property

    ''' <summary>
    ''' Reads the saved APRS upload settings into a new instance of this class,
    ''' or the defaults when nothing has been saved. A saved path that is no
    ''' longer a valid path is dropped, rather than kept in a broken state.
    ''' </summary>
    Public Shared Function FromMySettings() As AdsbAprsRelaySettings
        Dim normalizedPath = String.Empty
        Dim reason As String = Nothing
        ' An invalid saved path yields an empty path rather than an error; the reason is not used.
        If Not TryNormalizePath(My.Settings.adsbAprsPath, normalizedPath, reason) Then
            normalizedPath = String.Empty
        End If

        Return New AdsbAprsRelaySettings With {
            .IsAllowed = My.Settings.adsbAprsAllowed,
            .IntervalMinutes = Math.Min(MaxIntervalMinutes, Math.Max(MinIntervalMinutes, My.Settings.adsbAprsIntervalMinutes)),
            .AreChannelsChosen = My.Settings.adsbAprsChannelsChosen,
            .IsTnc1Selected = My.Settings.adsbAprsSendTnc1,
            .IsTnc2Selected = My.Settings.adsbAprsSendTnc2,
            .IsAprsIsSelected = My.Settings.adsbAprsSendAprsIs,
            .RfPath = normalizedPath,
            .IsNoticeAccepted = My.Settings.adsbAprsNoticeAccepted
        }
    End Function

    ''' <summary>
    ''' The destinations that APRS upload uses. When the user
    ''' chooses channels themselves, the selection made is used; otherwise this just follows
    ''' whichever TNCs are actually connected. APRS-IS is only ever used when it is chosen.
    ''' </summary>
    Public Function GetDestinations(isTnc1Connected As Boolean, isTnc2Connected As Boolean) As List(Of BeaconDestination)
        Dim destinations As New List(Of BeaconDestination)()

        ' The order is always TNC1, TNC2, then APRS-IS. If channels are chosen but none is
        ' selected, the list is empty.
        If AreChannelsChosen Then
            If IsTnc1Selected Then destinations.Add(BeaconDestination.Tnc1)
            If IsTnc2Selected Then destinations.Add(BeaconDestination.Tnc2)
            If IsAprsIsSelected Then destinations.Add(BeaconDestination.AprsIs)
        Else
            ' Example: with channels not chosen and only TNC2 connected, the result is just Tnc2.
            If isTnc1Connected Then destinations.Add(BeaconDestination.Tnc1)
            If isTnc2Connected Then destinations.Add(BeaconDestination.Tnc2)
        End If

        Return destinations
    End Function

    ''' <summary>
    ''' Makes a path safe for an APRS upload: spaces removed and letters written in capitals.
    ''' It can be empty, meaning no path; otherwise it has at most MaxPathEntries entries
    ''' of at most 9 characters each, and none that belongs to APRS-IS, since such an
    ''' entry has no meaning over radio.
    ''' </summary>
    Public Shared Function TryNormalizePath(text As String, ByRef normalized As String, ByRef reason As String) As Boolean
        ' Both outputs are reset first, so any failure leaves normalized empty.
        normalized = String.Empty
        reason = Nothing

        ' Null counts as empty; for example, " wide1-1, wide2-1" becomes "WIDE1-1,WIDE2-1" before
        ' any check.
        Dim path = (If(text, String.Empty)).Replace(" ", String.Empty).ToUpperInvariant()
        ' An empty or blank path is valid and normalizes to the empty string.
        If path.Length = 0 Then Return True

        If Not Options.IsValidPathCharacters(path) Then
            reason = "A path can only contain letters, digits, dashes and commas, for example WIDE1-1."
            Return False
        End If

        ' Empty pieces from doubled or trailing commas are dropped, so "WIDE1-1,,WIDE2-1," keeps
        ' two entries.
        Dim entries = path.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        ' The count is taken after empty pieces are dropped.
        If entries.Length > MaxPathEntries Then
            reason = "A path can have at most " & MaxPathEntries & " entries."
            Return False
        End If

        For Each entry In entries
            If entry.Length > 9 Then
                reason = "The path entry " & entry & " is too long."
                Return False
            End If
            ' Entries are compared exactly after being raised to capitals, so "tcpip" is refused
            ' as TCPIP.
            If Array.IndexOf(ForbiddenPathEntries, entry) >= 0 Then
                reason = entry & " cannot be used in a path for radio."
                Return False
            End If
        Next

        ' The joined result has no spaces, empty entries or trailing comma.
        normalized = String.Join(",", entries)
        Return True
    End Function
End Class
