Imports System.Globalization
Imports Newtonsoft.Json.Linq

Imports PinPoint.functions

''' <summary>
''' The radar scan times from the radar.py scan list, which gives the newest radar
''' scan. See
''' https://mesonet.agron.iastate.edu/json/radar.py?operation=list&amp;radar=CBW&amp;product=N0Q
''' The scans are named by the station identifier without the K - KCBW is returned as
''' CBW.
''' </summary>
Friend NotInheritable Class IemScanTimeService
    Private Sub New()
    End Sub

    Private Const ListUrl As String = "https://mesonet.agron.iastate.edu/json/radar.py"
    ' A scan near the end of a time range is returned last, and the wanted scan is the
    ' newest which is not after now - so only enough of the range to find it is asked for.
    Private Const LookBackMinutes As Integer = 45
    ''' <summary>
    ''' The request spans nowUtc minus 45 minutes to nowUtc plus 5 minutes. TryParseLatest accepts
    ''' scans up to that same 5 minutes ahead.
    ''' </summary>
    Private Const LookAheadMinutes As Integer = 5
    ' A side service which must never hold back the map.
    Private Const RequestTimeoutMs As Integer = 4000
    ' Written in UTC, so the times can be compared to Date.UtcNow directly.
    Private Const TimeFormat As String = "yyyy-MM-dd'T'HH:mm'Z'"
    ' The all sites composite in the list - ?radar=USCOMP&product=N0Q is the national
    ' composite, there being no real 4 letter station code for the USA.
    Friend Const CompositeRadarId As String = "USCOMP"
    ''' <summary>
    ''' ToListRadarId leaves codes that are not four letters unchanged, so USCOMP passes through as
    ''' it is.
    ''' </summary>
    Friend Const CompositeProduct As String = "N0Q"

    ' States the radar id as the scan list names it - the first letter is dropped off the
    ' 4 letter codes, so KCBW becomes CBW. Codes which are not 4 letters are left as they are.
    Friend Shared Function ToListRadarId(siteIcao As String) As String
        ' Nothing becomes an empty string, which TryGetLatestScan then rejects. For example, "
        ' kcbw " becomes CBW.
        Dim id As String = If(siteIcao, String.Empty).Trim().ToUpperInvariant()
        If id.Length <> 4 Then Return id
        Return id.Substring(1)
    End Function

    ''' <summary>
    ''' Asks the scan list for the newest scan the site has produced.
    ''' </summary>
    Friend Shared Function TryGetLatestScan(radarId As String, product As String,
                                            nowUtc As Date, ByRef latestScanUtc As Date) As Boolean
        Try
            ' A blank id or product returns False without any request, and latestScanUtc is then
            ' left as the caller passed it.
            If String.IsNullOrWhiteSpace(radarId) OrElse String.IsNullOrWhiteSpace(product) Then Return False

            ' nowUtc must already be UTC, because the format writes Z without converting. The
            ' invariant culture keeps the digits and separators independent of the user's locale.
            ' For example, at 12:00 UTC the start is 11:15Z and the end is 12:05Z.
            Dim url As String = ListUrl &
                "?operation=list&radar=" & Uri.EscapeDataString(radarId.Trim()) &
                "&product=" & Uri.EscapeDataString(product.Trim().ToUpperInvariant()) &
                "&start=" & nowUtc.AddMinutes(-LookBackMinutes).ToString(TimeFormat, CultureInfo.InvariantCulture) &
                "&end=" & nowUtc.AddMinutes(LookAheadMinutes).ToString(TimeFormat, CultureInfo.InvariantCulture)

            ' The cut-off passed on is the request's end, not nowUtc, so a scan up to five minutes
            ' ahead of nowUtc is still accepted.
            Return TryParseLatest(AdsbHttp.GetString(url, RequestTimeoutMs, Nothing), nowUtc.AddMinutes(LookAheadMinutes), latestScanUtc)

        Catch ex As Exception
            ' Any network, timeout or other failure is logged and reported as False.
            Log("IemScanTimeService: scan list for " & radarId & " " & product & " could not be read: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the scan times in the list response and gives back the newest one which
    ''' is not after "notAfterUtc" - a scan near the end of the requested range is
    ''' returned, so it has to be ignored until it is no longer in the future.
    ''' </summary>
    Friend Shared Function TryParseLatest(json As String, notAfterUtc As Date, ByRef latestScanUtc As Date) As Boolean
        Try
            ' TryCast gives Nothing when "scans" is missing or is not an array, and the result is
            ' then False. JObject.Parse throws on text that is not a JSON object, and the Catch
            ' reports that as False.
            Dim scans = TryCast(JObject.Parse(json)("scans"), JArray)
            If scans IsNot Nothing Then
                Dim latest As Date = Date.MinValue
                For Each scan As JToken In scans
                    ' Entries without a ts string are skipped.
                    Dim ts As String = scan.Value(Of String)("ts")
                    Dim scanUtc As Date
                    ' AssumeUniversal reads a time without a zone as UTC, and AdjustToUniversal
                    ' keeps the result in UTC. Only scans not after the cut-off and newer than the
                    ' best so far are kept, so the order of the list does not matter.
                    If ts IsNot Nothing AndAlso
                       Date.TryParse(ts, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, scanUtc) AndAlso
                       scanUtc <= notAfterUtc AndAlso scanUtc > latest Then
                        latest = scanUtc
                    End If
                Next

                ' MinValue means no entry qualified, so latestScanUtc is set only on success.
                If latest <> Date.MinValue Then
                    ' The result is marked as Utc so that later comparisons and conversions treat
                    ' it as UTC.
                    latestScanUtc = DateTime.SpecifyKind(latest, DateTimeKind.Utc)
                    Return True
                End If
            End If
        Catch ex As Exception
            Log("IemScanTimeService: the scan list could not be parsed: " & ex.Message)
        End Try
        Return False
    End Function

End Class
