' Stand-in for the fixed web services PinPoint calls: an HTTP proxy on 127.0.0.1. The program
' runs with https_proxy/http_proxy pointing here; for "CONNECT host:443" this answers 200, takes the TLS handshake
' itself with the certificate of the PKCS#12 file (its names cover every host; the start command makes it with a test
' CA that cert-sync trusts), then reads the requests inside the tunnel and answers them as that host (Services.vb).
' Plain http requests through the proxy are answered the same way.
' Usage: mono WebStandIn.exe --port PORT --cert site.p12   (a PKCS#12 file without password; data/ beside the program)
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Module Program

    Private _certificate As X509Certificate2

    Function Main(args As String()) As Integer
        Dim port As Integer = CInt(Val(Argument(args, "--port")))
        If port <= 0 OrElse Argument(args, "--cert") = "" Then
            Console.Error.WriteLine("usage: mono WebStandIn.exe --port PORT --cert site.p12")
            Return 2
        End If
        _certificate = New X509Certificate2(Argument(args, "--cert"), "")
        Services.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("WebStandIn: proxy listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Function

    Private Function Argument(args As String(), name As String) As String
        Dim i As Integer = Array.IndexOf(args, name)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), "")
    End Function

    ''' <summary>One client connection: a CONNECT tunnel or plain proxied requests, kept alive until it closes.</summary>
    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream As Stream = client.GetStream()
                Dim request As HttpRequest = HttpRequest.Read(stream, Nothing)
                Dim tunnelHost As String = Nothing
                If request IsNot Nothing AndAlso request.Method = "CONNECT" Then
                    tunnelHost = request.Target.Split(":"c)(0).ToLowerInvariant()
                    WriteAscii(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Dim tls As New SslStream(stream, False)
                    tls.AuthenticateAsServer(_certificate, False, SslProtocols.Tls12, False)
                    stream = tls
                    request = HttpRequest.Read(stream, tunnelHost)
                End If
                Do While request IsNot Nothing
                    Dim reply As Reply
                    Try
                        reply = Services.Answer(request)
                    Catch ex As Exception
                        reply = Reply.Text(500, "stand-in error: " & ex.Message)
                    End Try
                    Console.WriteLine(request.Method & " " & If(tunnelHost Is Nothing, "http", "https") & "://" &
                                      request.Host & request.Target & " -> " & reply.Status & " (" & reply.Body.Length & " bytes)")
                    reply.WriteTo(stream, request.Method = "HEAD")
                    If request.WantsClose Then Exit Do
                    request = HttpRequest.Read(stream, tunnelHost)
                Loop
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is AuthenticationException OrElse TypeOf ex Is SocketException
                Console.WriteLine("WebStandIn: connection ended: " & ex.Message)
            End Try
        End Using
    End Sub

    Friend Sub WriteAscii(stream As Stream, text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

End Module

''' <summary>One HTTP request: the host it is for, the path and the query (names compared without case), the headers.</summary>
Friend NotInheritable Class HttpRequest
    Public Method As String
    Public Host As String
    ''' <summary>Path and query as sent, e.g. "/search?q=Denver".</summary>
    Public Target As String
    Public Path As String
    Public Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property WantsClose As Boolean
        Get
            Dim value As String = Nothing
            Return (Headers.TryGetValue("Connection", value) OrElse Headers.TryGetValue("Proxy-Connection", value)) AndAlso
                   value.Equals("close", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>Reads the next request, Nothing at the end of the stream. The host is the tunnel's, else from the URL or Host header.</summary>
    Public Shared Function Read(stream As Stream, tunnelHost As String) As HttpRequest
        Dim line As String = ReadLine(stream)
        Do While line IsNot Nothing AndAlso line.Length = 0
            line = ReadLine(stream)
        Loop
        If line Is Nothing Then Return Nothing
        Dim parts As String() = line.Split(" "c)
        If parts.Length < 3 Then Throw New IOException("bad request line: " & line)
        Dim request As New HttpRequest With {.Method = parts(0).ToUpperInvariant(), .Target = parts(1), .Host = tunnelHost}
        line = ReadLine(stream)
        Do While Not String.IsNullOrEmpty(line)
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then request.Headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            line = ReadLine(stream)
        Loop
        Dim length As String = Nothing
        If request.Headers.TryGetValue("Content-Length", length) Then
            Dim body(CInt(length) - 1) As Byte
            Dim got As Integer = 0
            Do While got < body.Length
                Dim n As Integer = stream.Read(body, got, body.Length - got)
                If n <= 0 Then Exit Do
                got += n
            Loop
        End If
        If request.Method = "CONNECT" Then Return request

        ' A proxied plain request names the whole URL; a request in a tunnel names only the path.
        If request.Target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
           request.Target.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            Dim url As New Uri(request.Target)
            request.Host = url.Host.ToLowerInvariant()
            request.Target = url.PathAndQuery
        ElseIf request.Host Is Nothing Then
            Dim hostHeader As String = Nothing
            request.Headers.TryGetValue("Host", hostHeader)
            request.Host = If(hostHeader, "").Split(":"c)(0).ToLowerInvariant()
        End If
        Dim question As Integer = request.Target.IndexOf("?"c)
        request.Path = Uri.UnescapeDataString(If(question < 0, request.Target, request.Target.Substring(0, question)))
        If question >= 0 Then
            For Each pair As String In request.Target.Substring(question + 1).Split("&"c)
                If pair.Length = 0 Then Continue For
                Dim eq As Integer = pair.IndexOf("="c)
                Dim name As String = If(eq < 0, pair, pair.Substring(0, eq))
                Dim value As String = If(eq < 0, "", pair.Substring(eq + 1))
                request.Query(Uri.UnescapeDataString(name.Replace("+", " "))) = Uri.UnescapeDataString(value.Replace("+", " "))
            Next
        End If
        Return request
    End Function

    Public Function Param(name As String) As String
        Dim value As String = Nothing
        Return If(Query.TryGetValue(name, value), value, "")
    End Function

    ''' <summary>A line ending in CRLF, read byte by byte so that nothing after the headers is taken from the stream.</summary>
    Private Shared Function ReadLine(stream As Stream) As String
        Dim bytes As New List(Of Byte)()
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return If(bytes.Count = 0, Nothing, Encoding.UTF8.GetString(bytes.ToArray()))
            If b = 10 Then Exit Do
            If b <> 13 Then bytes.Add(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function
End Class

''' <summary>An answer: status, content type, body and any extra headers.</summary>
Friend NotInheritable Class Reply
    Public Status As Integer = 200
    Public ContentType As String = "text/plain; charset=utf-8"
    Public Body As Byte() = {}
    Public Headers As New Dictionary(Of String, String)()

    Public Shared Function Text(status As Integer, content As String, Optional contentType As String = "text/plain; charset=utf-8") As Reply
        Return New Reply With {.Status = status, .ContentType = contentType, .Body = Encoding.UTF8.GetBytes(content)}
    End Function

    Public Shared Function Json(content As Newtonsoft.Json.Linq.JToken, Optional contentType As String = "application/json") As Reply
        Return Text(200, content.ToString(Newtonsoft.Json.Formatting.None), contentType)
    End Function

    Public Shared Function Png(content As Byte()) As Reply
        Return New Reply With {.ContentType = "image/png", .Body = content}
    End Function

    Public Sub WriteTo(stream As Stream, headOnly As Boolean)
        Dim head As New StringBuilder()
        head.Append("HTTP/1.1 ").Append(Status).Append(" ").Append(Reason(Status)).Append(vbCrLf)
        head.Append("Content-Type: ").Append(ContentType).Append(vbCrLf)
        head.Append("Content-Length: ").Append(Body.Length).Append(vbCrLf)
        head.Append("Date: ").Append(DateTime.UtcNow.ToString("R")).Append(vbCrLf)
        For Each header As KeyValuePair(Of String, String) In Headers
            head.Append(header.Key).Append(": ").Append(header.Value).Append(vbCrLf)
        Next
        head.Append(vbCrLf)
        Program.WriteAscii(stream, head.ToString())
        If Not headOnly AndAlso Body.Length > 0 Then stream.Write(Body, 0, Body.Length)
        stream.Flush()
    End Sub

    Private Shared Function Reason(status As Integer) As String
        Select Case status
            Case 200 : Return "OK"
            Case 304 : Return "Not Modified"
            Case 400 : Return "Bad Request"
            Case 404 : Return "Not Found"
            Case Else : Return "Error"
        End Select
    End Function
End Class
