Imports System.Globalization
Imports System.Threading

''' <summary>
''' The shared part of the internet sources whose answers have the API v2 form (the "ac" list).
''' A subclass gives its name and how its area and squawk addresses are formed; this class sends
''' the requests and reads the answers.
''' </summary>
Public MustInherit Class AdsbOnlineSource
    Implements IAdsbSource

    ''' <summary>The longest one request to the service may take.</summary>
    Private Const RequestTimeoutMs As Integer = 15000

    ''' <summary>
    ''' The pause between the requests for several squawk codes, because the services allow
    ''' about one request a second.
    ''' </summary>
    Private Const PauseBetweenRequestsMs As Integer = 1100

    Public MustOverride ReadOnly Property Name As String Implements IAdsbSource.Name

    Public ReadOnly Property IsLocal As Boolean Implements IAdsbSource.IsLocal
        Get
            Return False
        End Get
    End Property

    ''' <summary>The services answer area queries up to 250 nautical miles.</summary>
    Public ReadOnly Property MaxRadiusNauticalMiles As Double Implements IAdsbSource.MaxRadiusNauticalMiles
        Get
            Return 250.0R
        End Get
    End Property

    Public Overridable ReadOnly Property MinimumIntervalSeconds As Integer Implements IAdsbSource.MinimumIntervalSeconds
        Get
            Return 10
        End Get
    End Property

    ''' <summary>The address of the aircraft within radiusNm nautical miles of the position.</summary>
    Protected MustOverride Function BuildAreaUrl(latitude As String, longitude As String, radiusNm As Integer) As String

    ''' <summary>The address of all the aircraft showing the squawk code.</summary>
    Protected MustOverride Function BuildSquawkUrl(squawk As String) As String

    ''' <summary>
    ''' One request per squawk code when the query has codes, otherwise one request for the area.
    ''' Any failed request fails the whole fetch.
    ''' </summary>
    Public Function GetAircraft(query As AdsbQuery) As AdsbFetchResult Implements IAdsbSource.GetAircraft
        Dim urls As New List(Of String)()
        If query.SquawkCodes IsNot Nothing AndAlso query.SquawkCodes.Count > 0 Then
            For Each code As String In query.SquawkCodes
                urls.Add(BuildSquawkUrl(code))
            Next
        Else
            ' The radius is rounded up to whole miles, from 1 up to what the service accepts; the
            ' position is written with a dot and at most four decimals, for example "51.5".
            Dim radius As Integer = CInt(Math.Min(MaxRadiusNauticalMiles, Math.Max(1.0R, Math.Ceiling(query.RadiusNauticalMiles))))
            urls.Add(BuildAreaUrl(query.CenterLatitude.ToString("0.####", CultureInfo.InvariantCulture),
                                  query.CenterLongitude.ToString("0.####", CultureInfo.InvariantCulture), radius))
        End If

        Dim result As New AdsbFetchResult()
        For i As Integer = 0 To urls.Count - 1
            If i > 0 Then Thread.Sleep(PauseBetweenRequestsMs)
            Dim json As String = AdsbHttp.GetString(urls(i), RequestTimeoutMs, Nothing)
            result.RequestCount += 1
            ' The services do not say which band they heard an aircraft on, so Band stays "".
            result.Aircraft.AddRange(AdsbReadsbJson.Parse(json, Me.Name, String.Empty, False, DateTime.UtcNow))
        Next
        Return result
    End Function

End Class
