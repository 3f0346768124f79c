' A search dialog that sends the typed query to the public Nominatim geocoding service, lists the
' places it returns, and moves the given map to the chosen one. RunSearch cancels any earlier
' request, fetches the JSON, and passes it to DeserializeResults, whose regular expressions pull
' out the few fields used. The parsed list is kept in _results in the same order as the list box
' rows. NavigateToSelected reads the selected row back through that shared index, picks a zoom
' with ZoomFromResult, and updates the map on its own thread. SetBusy and SetStatus marshal to the
' UI thread, so any continuation can call them.
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports GMap.NET
Imports GMap.NET.WindowsForms

Public Class AddressSearchForm
    Inherits Form

    Private ReadOnly _map As GMapControl
    Private ReadOnly _http As HttpClient
    ''' <summary>
    ''' Belongs only to the newest search; RunSearch replaces it on each search, and OnFormClosed
    ''' cancels it so a late response is dropped.
    ''' </summary>
    Private _cts As Threading.CancellationTokenSource
    ''' <summary>
    ''' Parallel to lstResults.Items, where row i shows the DisplayName of element i; it is set to
    ''' Nothing while a search is running.
    ''' </summary>
    Private _results As List(Of NominatimResult)

    ''' <summary>
    ''' {0} receives the URL-escaped query, and limit asks the service for at most eight matches.
    ''' </summary>
    Private Const NominatimUrl As String =
        "https://nominatim.openstreetmap.org/search?format=json&limit=8&q={0}"

    ''' <summary>
    ''' Shown as real text in the box, so RunSearch has to treat an exact match with it as empty
    ''' input.
    ''' </summary>
    Private Const PlaceholderText As String = "Enter address, place name, or ZIP code…"

    ''' <summary>
    ''' Matches lazily from an opening brace to the first closing brace, so each flat result object
    ''' becomes one match.
    ''' </summary>
    Private Shared ReadOnly _reObject As New Regex("\{.+?\}",
        RegexOptions.Compiled Or RegexOptions.Singleline)
    ''' <summary>
    ''' Captures "key":"value" pairs whose value is a quoted string, allowing backslash escapes
    ''' inside it; numbers and arrays are not matched, which is why the bounding box has its own
    ''' pattern.
    ''' </summary>
    Private Shared ReadOnly _reString As New Regex("""(?<k>[^""]+)""\s*:\s*""(?<v>(?:[^""\\]|\\.)*)""",
        RegexOptions.Compiled)
    ''' <summary>
    ''' Captures the raw inside of the boundingbox array, for example
    ''' "40.70","40.72","-74.02","-73.99".
    ''' </summary>
    Private Shared ReadOnly _reBBox As New Regex("""boundingbox""\s*:\s*\[(?<v>[^\]]+)\]",
        RegexOptions.Compiled)

    Public Sub New(mapControl As GMapControl)
        If mapControl Is Nothing Then Throw New ArgumentNullException(NameOf(mapControl))
        _map = mapControl
        _http = New HttpClient()
        _http.DefaultRequestHeaders.Add("User-Agent", Main.HttpUserAgent)
        ' A timeout shows up as a cancellation exception while the search token is still
        ' uncancelled, so RunSearch reports it through its general catch.
        _http.Timeout = TimeSpan.FromSeconds(10)
        InitializeComponent()
        ApplyPlaceholder()
    End Sub

    Private Sub NavigateToSelected(andClose As Boolean)
        If _results Is Nothing Then Exit Sub
        Dim idx = lstResults.SelectedIndex
        ' The bounds check guards against a selection left over from a list whose _results has
        ' since been cleared or replaced.
        If idx < 0 OrElse idx >= _results.Count Then Exit Sub

        Dim r = _results(idx)
        Dim pos = New PointLatLng(r.LatD, r.LonD)
        Dim zoom = ZoomFromResult(r)

        ' Map changes run through Invoke so that they happen on the map control's thread.
        _map.Invoke(Sub()
                        _map.Position = pos
                        _map.Zoom = zoom
                        AddressMarker.PlaceMarker(_map, pos, r.DisplayName)
                    End Sub)

        If andClose Then
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private Shared Function ZoomFromResult(r As NominatimResult) As Integer
        ' The larger of the latitude and longitude spans picks the zoom. For example, 40.70 to
        ' 40.72 and -74.02 to -73.99 give spans of 0.02 and 0.03; the maximum, 0.03, is under
        ' 0.05, so the zoom is 15.
        If r.BoundingBox IsNot Nothing AndAlso r.BoundingBox.Length = 4 Then
            Dim south, north, west, east As Double
            Dim ic = Globalization.CultureInfo.InvariantCulture
            If Double.TryParse(r.BoundingBox(0), Globalization.NumberStyles.Any, ic, south) AndAlso
               Double.TryParse(r.BoundingBox(1), Globalization.NumberStyles.Any, ic, north) AndAlso
               Double.TryParse(r.BoundingBox(2), Globalization.NumberStyles.Any, ic, west) AndAlso
               Double.TryParse(r.BoundingBox(3), Globalization.NumberStyles.Any, ic, east) Then
                Dim deltaLat = Math.Abs(north - south)
                Dim deltaLon = Math.Abs(east - west)
                Dim maxDelta = Math.Max(deltaLat, deltaLon)
                If maxDelta < 0.002 Then Return 18  ' building
                If maxDelta < 0.01 Then Return 17  ' single block / street corner
                If maxDelta < 0.05 Then Return 15  ' street segment
                If maxDelta < 0.2 Then Return 13  ' neighborhood / suburb
                If maxDelta < 1.0 Then Return 11  ' town / district
                If maxDelta < 5.0 Then Return 9   ' county / metro
                If maxDelta < 15.0 Then Return 7   ' state / region
                Return 6                            ' country
            End If
        End If
        ' Reached when the box is missing, does not have four entries, or cannot be parsed; an
        ' unknown or missing type falls to the close-up zoom 17.
        Select Case (If(r.PlaceType, "")).ToLowerInvariant()
            Case "house", "building", "amenity" : Return 17
            Case "road", "pedestrian" : Return 16
            Case "suburb", "neighbourhood" : Return 14
            Case "city", "town", "village" : Return 13
            Case "county", "state_district" : Return 9
            Case "state", "country" : Return 6
            Case Else : Return 17
        End Select
    End Function

    Private Shared Function DeserializeResults(json As String) As List(Of NominatimResult)
        Dim results As New List(Of NominatimResult)()

        For Each objMatch As Match In _reObject.Matches(json)
            Dim objText = objMatch.Value
            Dim item As New NominatimResult()

            For Each p As Match In _reString.Matches(objText)
                Dim key = p.Groups("k").Value
                ' Only escaped quotes are unescaped; other backslash sequences stay as written.
                Dim val = p.Groups("v").Value.Replace("\""", """")
                Select Case key
                    Case "display_name" : item.DisplayName = val
                    Case "lat" : item.Lat = val
                    Case "lon" : item.Lon = val
                    Case "type" : item.PlaceType = val
                End Select
            Next

            Dim bbm = _reBBox.Match(objText)
            If bbm.Success Then
                Dim bbRaw = bbm.Groups("v").Value.Split(","c)
                Dim cleaned As New List(Of String)()
                For Each s In bbRaw
                    ' Each piece is trimmed of spaces and then of its quotes, and empty pieces are
                    ' dropped, so exactly four pieces must survive for the box to be kept.
                    Dim t = s.Trim().Trim(""""c)
                    If t.Length > 0 Then cleaned.Add(t)
                Next
                If cleaned.Count = 4 Then item.BoundingBox = cleaned.ToArray()
            End If

            ' Objects without both coordinates are skipped, so every kept result has text for LatD
            ' and LonD to parse.
            If Not String.IsNullOrEmpty(item.Lat) AndAlso Not String.IsNullOrEmpty(item.Lon) Then
                results.Add(item)
            End If
        Next

        Return results
    End Function

    Private Sub SetBusy(busy As Boolean)
        If InvokeRequired Then
            Invoke(Sub() SetBusy(busy)) : Exit Sub
        End If
        ' Clearing busy keeps the current text, so a message that SetStatus set just before stays
        ' visible.
        lblStatus.Text = If(busy, "Searching…", lblStatus.Text)
        If busy Then lblStatus.ForeColor = SystemColors.GrayText
        btnSearch.Enabled = Not busy
        picSpinner.Visible = busy
    End Sub

    Private Sub SetStatus(message As String, isError As Boolean)
        If InvokeRequired Then
            Invoke(Sub() SetStatus(message, isError)) : Exit Sub
        End If
        lblStatus.Text = message
        lblStatus.ForeColor = If(isError, Color.Firebrick, Color.FromArgb(0, 128, 0))
        picSpinner.Visible = False
    End Sub

    Private Sub ApplyPlaceholder()
        txtAddress.Text = PlaceholderText
        txtAddress.ForeColor = System.Drawing.SystemColors.GrayText
    End Sub

    Private Sub txtAddress_Enter(sender As Object, e As EventArgs) Handles txtAddress.Enter
        ' Only the exact placeholder is cleared, so real input survives focus changes.
        If txtAddress.Text = PlaceholderText Then
            txtAddress.Text = String.Empty
            txtAddress.ForeColor = SystemColors.WindowText
        End If
    End Sub

    Private Sub txtAddress_Leave(sender As Object, e As EventArgs) Handles txtAddress.Leave
        If String.IsNullOrWhiteSpace(txtAddress.Text) Then ApplyPlaceholder()
    End Sub

    Private Sub txtAddress_KeyDown(sender As Object, e As KeyEventArgs) Handles txtAddress.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key press keeps the Enter from reaching the text box itself.
            e.SuppressKeyPress = True
            RunSearch()
        End If
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        RunSearch()
    End Sub

    Private Sub lstResults_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstResults.SelectedIndexChanged
        Dim hasSelection = lstResults.SelectedIndex >= 0
        btnNavigate.Enabled = hasSelection
        btnOK.Enabled = hasSelection
    End Sub

    Private Sub lstResults_DoubleClick(sender As Object, e As EventArgs) Handles lstResults.DoubleClick
        NavigateToSelected(andClose:=True)
    End Sub

    Private Sub btnNavigate_Click(sender As Object, e As EventArgs) Handles btnNavigate.Click
        NavigateToSelected(andClose:=False)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        NavigateToSelected(andClose:=True)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Cancelling before disposing lets a pending RunSearch see its token cancelled and skip
        ' the UI updates after its await.
        _cts?.Cancel()
        _cts?.Dispose()
        _http.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

    Private Class NominatimResult
        Public Property DisplayName As String
        Public Property Lat As String
        Public Property Lon As String
        Public Property PlaceType As String
        Public Property BoundingBox As String()     ' [south, north, west, east]

        Public ReadOnly Property LatD As Double
            Get
                Dim v As Double
                ' Text that cannot be parsed yields 0 rather than an exception.
                Return If(Double.TryParse(Lat, Globalization.NumberStyles.Any,
                    Globalization.CultureInfo.InvariantCulture, v), v, 0)
            End Get
        End Property

        Public ReadOnly Property LonD As Double
            Get
                Dim v As Double
                Return If(Double.TryParse(Lon, Globalization.NumberStyles.Any,
                    Globalization.CultureInfo.InvariantCulture, v), v, 0)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Declared Async Sub because event handlers start it; every exception is caught inside, so
    ''' none reach the message loop.
    ''' </summary>
    Private Async Sub RunSearch()
        Dim query = txtAddress.Text.Trim()
        If String.IsNullOrEmpty(query) OrElse query = PlaceholderText Then
            SetStatus("Please enter an address to search.", True) : Exit Sub
        End If

        ' Cancelling the previous source marks its search as stale. That search checks its token
        ' after its await and leaves the list and the busy state to this one.
        _cts?.Cancel()
        _cts?.Dispose()
        _cts = New Threading.CancellationTokenSource()
        Dim token = _cts.Token

        SetBusy(True)
        lstResults.Items.Clear()
        _results = Nothing
        btnNavigate.Enabled = False
        btnOK.Enabled = False

        Try
            Dim url = String.Format(NominatimUrl, Uri.EscapeDataString(query))
            Dim json = Await _http.GetStringAsync(url)

            ' Exit Try skips parsing but still runs Finally, where the cancelled token also skips
            ' SetBusy(False).
            If token.IsCancellationRequested Then Exit Try

            _results = DeserializeResults(json)

            If _results Is Nothing OrElse _results.Count = 0 Then
                SetStatus("No results found. Try a more specific address.", True)
                ' Return still runs Finally, which clears the busy state.
                Return
            End If

            For Each r In _results
                lstResults.Items.Add(r.DisplayName)
            Next

            ' Selecting the first row raises SelectedIndexChanged, which enables the navigate and
            ' OK buttons.
            lstResults.SelectedIndex = 0
            SetStatus(String.Format("{0} result(s) found.", _results.Count), False)

        Catch ex As OperationCanceledException When token.IsCancellationRequested
        Catch ex As HttpRequestException
            ' A cancellation caused by a newer search or by closing the form is swallowed by the
            ' filtered catch above. Other cancellations, such as the client timeout, fall through
            ' to the general catch.
            SetStatus(String.Format("Network error: {0}", ex.Message), True)
        Catch ex As Exception
            SetStatus(String.Format("Unexpected error: {0}", ex.Message), True)
        Finally
            ' Only the search that still holds a live token resets busy; a cancelled search leaves
            ' the controls to the newer search that replaced it.
            If Not token.IsCancellationRequested Then SetBusy(False)
        End Try
    End Sub

End Class
