Imports System.IO
Imports System.Net

''' <summary>
''' The download used by the aircraft sources and by the ISS, satellite and radar scan code: one
''' GET with a time limit and the program's user agent, giving the body as text. An answer with a
''' status outside 200-299 throws AdsbHttpException with that status; network errors and
''' timeouts reach the caller as they are.
''' </summary>
Public NotInheritable Class AdsbHttp

    Private Sub New()
    End Sub

    ''' <param name="timeoutMs">Limits both the wait for the answer and each read of its body.</param>
    ''' <param name="headers">Extra request headers, or Nothing.</param>
    Public Shared Function GetString(url As String, timeoutMs As Integer, headers As IDictionary(Of String, String)) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "GET"
        request.Timeout = timeoutMs
        request.ReadWriteTimeout = timeoutMs
        request.UserAgent = Main.HttpUserAgent
        ' The aircraft services send large lists, so compressed answers are accepted.
        request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        If headers IsNot Nothing Then
            For Each header As KeyValuePair(Of String, String) In headers
                request.Headers(header.Key) = header.Value
            Next
        End If

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
            ' A 4xx or 5xx answer comes as a WebException that still holds the response.
            Using failed As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Throw New AdsbHttpException(CInt(failed.StatusCode), failed.StatusDescription)
            End Using
        End Try

        Using response
            ' Redirects are followed, so any other status left here outside 2xx is an error too.
            If CInt(response.StatusCode) < 200 OrElse CInt(response.StatusCode) > 299 Then
                Throw New AdsbHttpException(CInt(response.StatusCode), response.StatusDescription)
            End If
            Using reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

End Class
