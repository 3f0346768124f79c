Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Reads aircraft off a local receiver on your own LAN -- for example a Raspberry Pi running
''' PiAware, or any program that serves the same JSON file at data/aircraft.json. Nothing goes
''' over the internet, so the data is as fresh as the receiver's. When turned on, the 978 MHz
''' (UAT) feed is also read from skyaware978/data/aircraft.json, and the two readings are merged.
''' </summary>
Public NotInheritable Class LocalReceiverSource
    Implements IAdsbSource


    ''' <summary>
    ''' The path of the 1090 MHz aircraft file on the receiver.
    ''' </summary>
    Private Const Path1090 As String = "data/aircraft.json"

    ''' <summary>
    ''' The path of the 978 MHz (UAT) aircraft file on the receiver.
    ''' </summary>
    Private Const Path978 As String = "skyaware978/data/aircraft.json"

    ''' <summary>The longest a request to the receiver may take.</summary>
    Private Const RequestTimeoutMs As Integer = 5000

    ''' <summary>
    ''' How long the receiver's reported time may stand still before its data counts as stale.
    ''' </summary>
    Private Const StaleAfterSeconds As Double = 45.0R

    ''' <summary>
    ''' This is always either "" or an address that ends with "/".
    ''' </summary>
    Private ReadOnly _baseUrl As String
    Private ReadOnly _isUsing978 As Boolean
    ''' <summary>
    ''' NaN means no reported time has been seen yet; together with _lastNowChangedUtc these
    ''' fields keep the last distinct time and when it first appeared, across calls, so
    ''' staleness is found only when the same instance is used again.
    ''' </summary>
    Private _lastReportedNow As Double = Double.NaN
    Private _lastNowChangedUtc As DateTime = DateTime.MinValue

    Public Sub New(baseUrl As String, isUsing978 As Boolean)
        ' The address is normalized here so that GetAircraft can add the relative paths
        ' straight to it.
        _baseUrl = NormalizeBaseUrl(baseUrl)
        _isUsing978 = isUsing978
    End Sub

    ''' <summary>
    ''' Turns what the user typed into a base address with a scheme and a trailing slash,
    ''' or "" when nothing was typed.
    ''' </summary>
    Public Shared Function NormalizeBaseUrl(text As String) As String
        ' Null becomes "", and so does text made only of spaces.
        Dim result As String = (If(text, String.Empty)).Trim()
        If result.Length = 0 Then Return String.Empty
        If Not result.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
           Not result.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            result = "http://" + result
        End If
        ' The slash is needed because the file paths are added by plain concatenation; without
        ' it the path would run into the host name or port.
        If Not result.EndsWith("/", StringComparison.Ordinal) Then result = result + "/"
        Return result
    End Function

    Public ReadOnly Property Name As String Implements IAdsbSource.Name
        Get
            Return "Local receiver"
        End Get
    End Property

    Public ReadOnly Property IsLocal As Boolean Implements IAdsbSource.IsLocal
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Not a remote source, so there is no radius limit.
    ''' </summary>
    Public ReadOnly Property MaxRadiusNauticalMiles As Double Implements IAdsbSource.MaxRadiusNauticalMiles
        Get
            ' Double.MaxValue means that no radius can ever go over the limit.
            Return Double.MaxValue
        End Get
    End Property

    ''' <summary>May be read as often as once a second.</summary>
    Public ReadOnly Property MinimumIntervalSeconds As Integer Implements IAdsbSource.MinimumIntervalSeconds
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Throws when the receiver still answers but the time it reports has stopped moving,
    ''' which means its radio software has stopped.
    ''' </summary>
    ''' <param name="reportedNow">The time the receiver reported in its data, if any.</param>
    Private Sub CheckThatFeedIsUpdating(reportedNow As Double?)
        ' When the receiver reports no time, the check is skipped and never throws.
        If Not reportedNow.HasValue Then Return
        Dim utcNow As DateTime = DateTime.UtcNow
        ' The first reading, or any change in the value (compared exactly), records the value
        ' and restarts the clock, and the check passes.
        If _lastNowChangedUtc = DateTime.MinValue OrElse Double.IsNaN(_lastReportedNow) OrElse reportedNow.Value <> _lastReportedNow Then
            _lastReportedNow = reportedNow.Value
            _lastNowChangedUtc = utcNow
            Return
        End If
        ' Example: if the same value is still reported 40 seconds after it last changed, the
        ' check passes; at 50 seconds, 50 > 45, so it throws with the text "50 seconds".
        Dim secondsStopped As Double = (utcNow - _lastNowChangedUtc).TotalSeconds
        If secondsStopped > StaleAfterSeconds Then
            Throw New AdsbStaleDataException(
                "The receiver answers, but its aircraft data has not changed for " & CInt(secondsStopped) & " seconds " &
                "(its radio software may have stopped)")
        End If
    End Sub

    ''' <summary>
    ''' Reads all the aircraft heard on the receiver -- the 1090 MHz feed and, if turned on, the
    ''' 978 MHz (UAT) feed -- as one result. A missing 978 feed shows in the notice rather than
    ''' as an error.
    ''' </summary>
    Public Function GetAircraft(query As AdsbQuery) As AdsbFetchResult Implements IAdsbSource.GetAircraft
        ' Without an address no request is made, and the caller gets this error.
        If _baseUrl.Length = 0 Then
            Throw New InvalidOperationException("No local receiver address has been entered.")
        End If
        Dim result As AdsbFetchResult = New AdsbFetchResult()

        ' Errors from the 1090 MHz request are not caught here, so they reach the caller,
        ' unlike errors from the 978 MHz request.
        Dim json As String = AdsbHttp.GetString(_baseUrl + Path1090, RequestTimeoutMs, Nothing)
        ' This starts as Nothing, so if parsing leaves it unset the staleness check does
        ' nothing.
        Dim reportedNow As Double? = Nothing
        result.Aircraft.AddRange(AdsbReadsbJson.Parse(json, Me.Name, "1090", True, DateTime.UtcNow, reportedNow))
        result.RequestCount += 1
        ' The check runs after the aircraft are added, but a throw discards the whole result,
        ' so the caller gets no aircraft from a stalled receiver.
        Me.CheckThatFeedIsUpdating(reportedNow)

        If _isUsing978 Then
            Try
                ' The request is counted before it is sent, so it is counted even when it
                ' fails.
                result.RequestCount += 1
                Dim json978 As String = AdsbHttp.GetString(_baseUrl + Path978, RequestTimeoutMs, Nothing)
                ' No reported time is passed for this feed, so staleness is judged only from
                ' the 1090 MHz feed.
                result.Aircraft.AddRange(AdsbReadsbJson.Parse(json978, Me.Name, "978", True, DateTime.UtcNow))
            Catch ex As AdsbHttpException When ex.StatusCode = 404
                result.Notice =
                    "The 978 MHz (UAT) feed is not available on the receiver at " & _baseUrl &
                    ". Turn off ""Also read 978 MHz"" in the aircraft settings, or add the 978 MHz receiver to your PiAware."
            Catch ex As Exception
                ' Any other failure, parse errors included, becomes the notice, and the result
                ' is still returned.
                result.Notice = "The 978 MHz (UAT) feed could not be read: " & ex.Message
            End Try
        End If

        Return result
    End Function

End Class
