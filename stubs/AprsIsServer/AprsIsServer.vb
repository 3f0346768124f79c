' Stand-in for an APRS-IS server (the Tier 2 servers such as noam.aprs2.net that PinPoint logs in to; settings
' aprsISdefaultServer and aprsISUDPport). It listens on 127.0.0.1, reads each client's login line
' "user CALL pass N vers SOFTWARE VERSION [filter ...]", checks the passcode against the public APRS-IS hash of the
' callsign and answers "# logresp CALL verified|unverified, server T2LOCAL". It sends a "#" keep-alive line every 20 s,
' relays every packet a verified client sends to the other clients with the q-construct APRS-IS adds, and feeds the
' TNC2 lines of a file (but blank and # lines) to each client after its login, one every few seconds, so stations
' arrive as from the network.
' Everything it receives and sends is logged to stdout.
'
'   mono AprsIsServer.exe [--port 14580] [--feed FILE] [--delay SECONDS]
'   mono AprsIsServer.exe --passcode CALL      prints the passcode of CALL (for Tools > Options > APRS-IS)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module AprsIsServer

    Private Const ServerName As String = "T2LOCAL"
    Private Const KeepAliveSeconds As Integer = 20

    ' ISO-8859-1 maps each byte to one character and back, so relayed packets keep their bytes.
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding("ISO-8859-1")
    Private ReadOnly Clients As New List(Of Client)
    Private ReadOnly LogLock As New Object
    Private _feedLines As String() = {}
    Private _feedDelayMs As Integer = 3000
    Private _keepAliveTimer As Timer

    Private Class Client
        Public ReadOnly Tcp As TcpClient
        Public ReadOnly Writer As StreamWriter
        Public ReadOnly Endpoint As String
        Public Callsign As String = ""
        Public IsLoggedIn As Boolean
        Public IsVerified As Boolean
        Public IsClosed As Boolean

        ' The client's address, and its callsign once it has logged in, for the log.
        Public ReadOnly Property Name As String
            Get
                Return If(Callsign = "", Endpoint, Endpoint & " " & Callsign)
            End Get
        End Property

        Public Sub New(tcp As TcpClient)
            Me.Tcp = tcp
            Endpoint = tcp.Client.RemoteEndPoint.ToString()
            Writer = New StreamWriter(tcp.GetStream(), Latin1) With {.NewLine = vbCrLf, .AutoFlush = True}
        End Sub

        ' Writes one line; a client that cannot be written to is closed.
        Public Sub Send(line As String)
            SyncLock Me
                If IsClosed Then Return
                Try
                    Writer.WriteLine(line)
                Catch ex As Exception
                    Close()
                End Try
            End SyncLock
        End Sub

        Public Sub Close()
            SyncLock Me
                If IsClosed Then Return
                IsClosed = True
                Tcp.Close()
            End SyncLock
            SyncLock Clients
                Clients.Remove(Me)
            End SyncLock
            Log(Name & " disconnected")
        End Sub
    End Class

    Function Main(args As String()) As Integer
        Dim port As Integer = 14580
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i)
                Case "--port" : i += 1 : port = Integer.Parse(args(i))
                Case "--feed" : i += 1 : _feedLines = File.ReadAllLines(args(i), Latin1).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).ToArray()
                Case "--delay" : i += 1 : _feedDelayMs = CInt(Double.Parse(args(i), Globalization.CultureInfo.InvariantCulture) * 1000)
                Case "--passcode" : i += 1 : Console.WriteLine(Passcode(args(i))) : Return 0
                Case Else
                    Console.Error.WriteLine("usage: AprsIsServer.exe [--port N] [--feed FILE] [--delay SECONDS] | --passcode CALL")
                    Return 2
            End Select
            i += 1
        End While

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Log("APRS-IS stand-in " & ServerName & " listening on 127.0.0.1:" & port & ", " & _feedLines.Length & " line(s) to feed")
        _keepAliveTimer = New Timer(AddressOf SendKeepAlive, Nothing, KeepAliveSeconds * 1000, KeepAliveSeconds * 1000)
        Do
            Dim tcp As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(tcp)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Function

    ''' <summary>The public APRS-IS passcode: a 15-bit hash of the callsign without its SSID.</summary>
    Function Passcode(callsign As String) As Integer
        Dim baseCall As String = callsign.ToUpperInvariant().Split("-"c)(0)
        Dim hash As Integer = &H73E2
        For i As Integer = 0 To baseCall.Length - 1 Step 2
            hash = hash Xor (AscW(baseCall(i)) << 8)
            If i + 1 < baseCall.Length Then hash = hash Xor AscW(baseCall(i + 1))
        Next
        Return hash And &H7FFF
    End Function

    ''' <summary>
    ''' The q-construct APRS-IS adds to a packet from a verified client: qAC and the server's name when the client sends
    ''' its own packet, qAO and the client's login when it passes on another station's. A packet that already carries a
    ''' q-construct (an iGate's qAR) is relayed as it stands. Nothing for a line that is not a TNC2 packet.
    ''' </summary>
    Function WithQConstruct(line As String, login As String) As String
        Dim colon As Integer = line.IndexOf(":"c)
        Dim arrow As Integer = line.IndexOf(">"c)
        If arrow < 1 OrElse colon < arrow + 2 Then Return Nothing
        Dim header As String = line.Substring(0, colon)
        If header.Split(","c).Any(Function(hop) hop.StartsWith("qA")) Then Return line
        Dim source As String = header.Substring(0, arrow)
        Dim q As String = If(String.Equals(source, login, StringComparison.OrdinalIgnoreCase), ",qAC," & ServerName, ",qAO," & login)
        Return header & q & line.Substring(colon)
    End Function

    Private Sub Serve(tcp As TcpClient)
        Dim client As Client
        Try
            client = New Client(tcp)
        Catch ex As Exception
            tcp.Close()
            Return
        End Try
        SyncLock Clients
            Clients.Add(client)
        End SyncLock
        Log(client.Endpoint & " connected")
        client.Send("# APRS-IS stand-in " & ServerName)

        Try
            Dim reader As New StreamReader(tcp.GetStream(), Latin1)
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                If line = "" Then Continue Do
                Log(client.Name & " < " & line)
                If Not client.IsLoggedIn Then
                    If line.StartsWith("user ", StringComparison.OrdinalIgnoreCase) Then Login(client, line)
                ElseIf line.StartsWith("#") Then
                    ' A comment or a "#filter" command; the stand-in sends every station to every client.
                ElseIf Not client.IsVerified Then
                    Log("  dropped: " & client.Callsign & " is not verified")
                Else
                    Relay(client, line)
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        client.Close()
    End Sub

    Private Sub Login(client As Client, line As String)
        Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim callsign As String = If(words.Length > 1, words(1).ToUpperInvariant(), "")
        Dim passIndex As Integer = Array.FindIndex(words, Function(w) w.Equals("pass", StringComparison.OrdinalIgnoreCase))
        Dim given As Integer
        Dim verified As Boolean = callsign <> "" AndAlso passIndex > 0 AndAlso passIndex + 1 < words.Length AndAlso
            Integer.TryParse(words(passIndex + 1), given) AndAlso given = Passcode(callsign)
        Dim filterIndex As Integer = Array.FindIndex(words, Function(w) w.Equals("filter", StringComparison.OrdinalIgnoreCase))

        client.Callsign = callsign
        client.IsVerified = verified
        client.IsLoggedIn = True
        Log("  login " & callsign & If(verified, " verified", " unverified") &
            If(filterIndex > 0, ", filter " & String.Join(" ", words.Skip(filterIndex + 1)), ""))
        client.Send("# logresp " & callsign & If(verified, " verified", " unverified") & ", server " & ServerName)

        If _feedLines.Length > 0 Then
            Dim feeder As New Thread(Sub() Feed(client)) With {.IsBackground = True}
            feeder.Start()
        End If
    End Sub

    Private Sub Relay(sender As Client, line As String)
        Dim packet As String = WithQConstruct(line, sender.Callsign)
        If packet Is Nothing Then
            Log("  dropped: not a TNC2 packet")
            Return
        End If
        Dim others As Client()
        SyncLock Clients
            others = Clients.Where(Function(c) c IsNot sender AndAlso c.IsLoggedIn).ToArray()
        End SyncLock
        Log("  relayed to " & others.Length & " client(s): " & packet)
        For Each other As Client In others
            other.Send(packet)
        Next
    End Sub

    ' Sends the feed file's lines to one client, a delay before each, as long as the client stays connected.
    Private Sub Feed(client As Client)
        For Each line As String In _feedLines
            Thread.Sleep(_feedDelayMs)
            If client.IsClosed Then Return
            client.Send(line)
            Log(client.Name & " > " & line)
        Next
    End Sub

    Private Sub SendKeepAlive(state As Object)
        Dim line As String = "# " & ServerName & " " & DateTime.UtcNow.ToString("dd MMM yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & " GMT " & ServerName & " 127.0.0.1"
        Dim all As Client()
        SyncLock Clients
            all = Clients.ToArray()
        End SyncLock
        For Each client As Client In all
            client.Send(line)
        Next
    End Sub

    Private Sub Log(text As String)
        SyncLock LogLock
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & " " & text)
            Console.Out.Flush()
        End SyncLock
    End Sub

End Module
