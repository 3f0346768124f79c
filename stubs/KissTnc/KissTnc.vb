' Stand-in for a TNC (radio modem) reached as KISS over TCP, such as a software TNC on 127.0.0.1:8001 (PinPoint's
' network KISS mode, settings networkTNCnode:networkTNCUDPport and tnc2NetworkNode:tnc2NetworkPort). Its clients
' share one radio channel: every KISS data frame a client transmits is heard by the other clients and logged as TNC2
' text. After a client connects, the TNC2 lines of a file (but blank and # lines) reach it one every few seconds as
' AX.25 UI frames, as stations heard on the air. Everything it hears and sends is logged to stdout.
'
'   mono KissTnc.exe [--port 8001] [--feed FILE] [--delay SECONDS]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module KissTnc

    ' KISS framing: a frame is FEND, a command byte, the data, FEND; FEND and FESC inside are sent as FESC TFEND and
    ' FESC TFESC.
    Private Const Fend As Byte = &HC0
    Private Const Fesc As Byte = &HDB
    Private Const Tfend As Byte = &HDC
    Private Const Tfesc As Byte = &HDD

    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding("ISO-8859-1")
    Private ReadOnly Clients As New List(Of Client)
    Private ReadOnly LogLock As New Object
    Private ReadOnly FeedFrames As New List(Of Byte())
    Private _feedDelayMs As Integer = 3000

    Private Class Client
        Public ReadOnly Tcp As TcpClient
        Public ReadOnly Endpoint As String
        Public IsClosed As Boolean

        Public Sub New(tcp As TcpClient)
            Me.Tcp = tcp
            Endpoint = tcp.Client.RemoteEndPoint.ToString()
        End Sub

        ' Sends one KISS frame (command byte and data); a client that cannot be written to is closed.
        Public Sub Send(frame As Byte())
            Dim bytes As Byte() = Escape(frame)
            SyncLock Me
                If IsClosed Then Return
                Try
                    Tcp.GetStream().Write(bytes, 0, bytes.Length)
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
            Log(Endpoint & " disconnected")
        End Sub
    End Class

    Function Main(args As String()) As Integer
        Dim port As Integer = 8001
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i)
                Case "--port" : i += 1 : port = Integer.Parse(args(i))
                Case "--feed" : i += 1 : LoadFeed(args(i))
                Case "--delay" : i += 1 : _feedDelayMs = CInt(Double.Parse(args(i), Globalization.CultureInfo.InvariantCulture) * 1000)
                Case Else
                    Console.Error.WriteLine("usage: KissTnc.exe [--port N] [--feed FILE] [--delay SECONDS]")
                    Return 2
            End Select
            i += 1
        End While

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Log("KISS TNC stand-in listening on 127.0.0.1:" & port & ", " & FeedFrames.Count & " frame(s) to feed")
        Do
            Dim tcp As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(tcp)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Function

    Private Sub LoadFeed(path As String)
        For Each line As String In File.ReadAllLines(path, Latin1)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim ax25 As Byte() = EncodeAx25(line)
            If ax25 Is Nothing Then
                Log("feed line skipped, not a TNC2 packet with AX.25 callsigns: " & line)
            Else
                ' Command byte 0: a data frame on port 0.
                FeedFrames.Add(New Byte() {0}.Concat(ax25).ToArray())
            End If
        Next
    End Sub

    Private Sub Serve(tcp As TcpClient)
        Dim client As New Client(tcp)
        SyncLock Clients
            Clients.Add(client)
        End SyncLock
        Log(client.Endpoint & " connected")
        If FeedFrames.Count > 0 Then
            Dim feeder As New Thread(Sub() Feed(client)) With {.IsBackground = True}
            feeder.Start()
        End If

        Dim frame As New List(Of Byte)
        Dim isEscaped As Boolean = False
        Dim buffer(4095) As Byte
        Try
            Dim stream As NetworkStream = tcp.GetStream()
            Do
                Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                For k As Integer = 0 To count - 1
                    Dim b As Byte = buffer(k)
                    If b = Fend Then
                        If frame.Count > 0 Then Heard(client, frame.ToArray())
                        frame.Clear()
                        isEscaped = False
                    ElseIf isEscaped Then
                        frame.Add(If(b = Tfend, Fend, If(b = Tfesc, Fesc, b)))
                        isEscaped = False
                    ElseIf b = Fesc Then
                        isEscaped = True
                    Else
                        frame.Add(b)
                    End If
                Next
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        client.Close()
    End Sub

    ' A frame a client transmitted: data frames go on the air to every other client, commands set the radio.
    Private Sub Heard(sender As Client, frame As Byte())
        Dim command As Integer = frame(0) And &HF
        Dim port As Integer = frame(0) >> 4
        If command <> 0 Then
            Log(sender.Endpoint & " KISS command " & command & " on port " & port & ": " & BitConverter.ToString(frame, 1))
            Return
        End If
        Dim text As String = DecodeAx25(frame, 1)
        Dim others As Client()
        SyncLock Clients
            others = Clients.Where(Function(c) c IsNot sender).ToArray()
        End SyncLock
        Log(sender.Endpoint & " TX port " & port & " (heard by " & others.Length & "): " &
            If(text, "not an AX.25 UI frame: " & BitConverter.ToString(frame, 1)))
        For Each other As Client In others
            other.Send(frame)
        Next
    End Sub

    Private Sub Feed(client As Client)
        For Each frame As Byte() In FeedFrames
            Thread.Sleep(_feedDelayMs)
            If client.IsClosed Then Return
            client.Send(frame)
            Log(client.Endpoint & " RX: " & DecodeAx25(frame, 1))
        Next
    End Sub

    Function Escape(frame As Byte()) As Byte()
        Dim bytes As New List(Of Byte) From {Fend}
        For Each b As Byte In frame
            If b = Fend Then
                bytes.Add(Fesc) : bytes.Add(Tfend)
            ElseIf b = Fesc Then
                bytes.Add(Fesc) : bytes.Add(Tfesc)
            Else
                bytes.Add(b)
            End If
        Next
        bytes.Add(Fend)
        Return bytes.ToArray()
    End Function

    ''' <summary>
    ''' The AX.25 UI frame of a TNC2 line "SOURCE>DEST,DIGI1,DIGI2*:info": destination, source and up to 8
    ''' digipeaters, each 6 shifted characters and an SSID byte (the digipeaters up to the starred one marked as
    ''' repeated, the last address marked as last), then control 03 and PID F0 and the info bytes. Nothing when the
    ''' line is not such a packet.
    ''' </summary>
    Function EncodeAx25(tnc2 As String) As Byte()
        Dim arrow As Integer = tnc2.IndexOf(">"c)
        Dim colon As Integer = tnc2.IndexOf(":"c)
        If arrow < 1 OrElse colon < arrow + 2 Then Return Nothing
        Dim path As String() = tnc2.Substring(arrow + 1, colon - arrow - 1).Split(","c)
        If path.Length > 9 Then Return Nothing
        Dim lastRepeated As Integer = Array.FindLastIndex(path, Function(hop) hop.EndsWith("*"))

        Dim bytes As New List(Of Byte)
        If Not AddAddress(bytes, path(0), &H80, False) Then Return Nothing
        If Not AddAddress(bytes, tnc2.Substring(0, arrow), 0, path.Length = 1) Then Return Nothing
        For i As Integer = 1 To path.Length - 1
            If Not AddAddress(bytes, path(i).TrimEnd("*"c), If(i <= lastRepeated, &H80, 0), i = path.Length - 1) Then Return Nothing
        Next
        bytes.Add(&H3)
        bytes.Add(&HF0)
        bytes.AddRange(Latin1.GetBytes(tnc2.Substring(colon + 1)))
        Return bytes.ToArray()
    End Function

    Private Function AddAddress(bytes As List(Of Byte), callsign As String, highBit As Integer, isLast As Boolean) As Boolean
        Dim parts As String() = callsign.ToUpperInvariant().Split("-"c)
        Dim ssid As Integer = 0
        If parts.Length > 2 OrElse parts(0).Length < 1 OrElse parts(0).Length > 6 Then Return False
        If parts(0).Any(Function(c) Not ((c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c))) Then Return False
        If parts.Length = 2 AndAlso Not (Integer.TryParse(parts(1), ssid) AndAlso ssid >= 0 AndAlso ssid <= 15) Then Return False
        For i As Integer = 0 To 5
            bytes.Add(CByte(AscW(If(i < parts(0).Length, parts(0)(i), " "c)) << 1))
        Next
        bytes.Add(CByte(highBit Or &H60 Or (ssid << 1) Or If(isLast, 1, 0)))
        Return True
    End Function

    ''' <summary>The TNC2 text of the AX.25 UI frame that starts at offset start; Nothing for any other frame.</summary>
    Function DecodeAx25(frame As Byte(), start As Integer) As String
        Dim calls As New List(Of String)
        Dim repeated As New List(Of Boolean)
        Dim pos As Integer = start
        Do
            If pos + 7 > frame.Length OrElse calls.Count = 10 Then Return Nothing
            Dim name As New StringBuilder
            For k As Integer = pos To pos + 5
                name.Append(ChrW(frame(k) >> 1))
            Next
            Dim ssid As Integer = (frame(pos + 6) >> 1) And &HF
            calls.Add(name.ToString().TrimEnd() & If(ssid = 0, "", "-" & ssid))
            repeated.Add((frame(pos + 6) And &H80) <> 0)
            pos += 7
        Loop Until (frame(pos - 1) And 1) = 1
        ' Control 03 (or 13 with the poll bit) is a UI frame; the PID byte follows.
        If calls.Count < 2 OrElse pos + 2 > frame.Length OrElse (frame(pos) And &HEF) <> 3 Then Return Nothing

        Dim lastRepeated As Integer = -1
        For i As Integer = 2 To calls.Count - 1
            If repeated(i) Then lastRepeated = i
        Next
        Dim header As New StringBuilder(calls(1) & ">" & calls(0))
        For i As Integer = 2 To calls.Count - 1
            header.Append("," & calls(i) & If(i = lastRepeated, "*", ""))
        Next
        Return header.ToString() & ":" & Latin1.GetString(frame, pos + 2, frame.Length - pos - 2)
    End Function

    Private Sub Log(text As String)
        SyncLock LogLock
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & " " & text)
            Console.Out.Flush()
        End SyncLock
    End Sub

End Module
