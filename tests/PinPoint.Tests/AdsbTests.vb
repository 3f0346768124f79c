Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks

Namespace PinPoint.Tests
    Public Class AdsbTests

        ''' <summary>
        ''' An HTTP server on 127.0.0.1 (a free port) that answers each request with the next
        ''' canned reply and keeps the request heads.
        ''' </summary>
        Private NotInheritable Class CannedHttpServer
            Implements IDisposable
            Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
            Public ReadOnly Requests As New List(Of String)()
            Public ReadOnly BaseUrl As String

            Public Sub New(ParamArray replies As String())
                _listener.Start()
                BaseUrl = "http://127.0.0.1:" & CType(_listener.LocalEndpoint, IPEndPoint).Port & "/"
                Task.Run(Sub() Serve(replies))
            End Sub

            Public Shared Function Reply(status As String, body As String) As String
                Return "HTTP/1.1 " & status & vbCrLf & "Content-Type: application/json" & vbCrLf &
                       "Content-Length: " & Encoding.UTF8.GetByteCount(body) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body
            End Function

            Private Sub Serve(replies As String())
                Try
                    For Each text As String In replies
                        Using client As TcpClient = _listener.AcceptTcpClient()
                            Dim stream As NetworkStream = client.GetStream()
                            Dim reader As New StreamReader(stream, Encoding.ASCII)
                            Dim head As New StringBuilder()
                            Dim line As String = reader.ReadLine()
                            While Not String.IsNullOrEmpty(line)
                                head.AppendLine(line)
                                line = reader.ReadLine()
                            End While
                            SyncLock Requests
                                Requests.Add(head.ToString())
                            End SyncLock
                            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
                            stream.Write(bytes, 0, bytes.Length)
                        End Using
                    Next
                Catch ex As SocketException
                    ' Dispose stopped the listener while it waited.
                Catch ex As ObjectDisposedException
                End Try
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                _listener.Stop()
            End Sub
        End Class

        <Fact>
        Public Sub ReadsbReplyGivesTheAircraftWithAPosition()
            Dim json As String =
                "{""now"":1700000000.5,""aircraft"":[" &
                "{""hex"":""3C6586"",""flight"":""DLH4AB  "",""lat"":51.5,""lon"":-0.125,""alt_baro"":35000,""gs"":452.3," &
                """track"":271.4,""baro_rate"":-64,""squawk"":""7700"",""category"":""A3"",""seen_pos"":2.0,""dbFlags"":1}," &
                "{""hex"":""a1b2c3"",""lat"":40.25,""lon"":-73.5,""alt_baro"":""ground"",""gs"":12,""squawk"":""1200"",""seen"":1.0}," &
                "{""hex"":""ffffff"",""flight"":""NOPOS""}]}"
            Dim received As New DateTime(2024, 5, 1, 12, 0, 0, DateTimeKind.Utc)
            Dim reportedNow As Double? = Nothing

            Dim aircraft As List(Of AdsbAircraft) =
                AdsbReadsbJson.Parse(json, "Local receiver", "1090", True, received, reportedNow).ToList()

            Assert.Equal(1700000000.5, reportedNow.Value)
            Assert.Equal(2, aircraft.Count)
            Dim first As AdsbAircraft = aircraft(0)
            Assert.Equal("3c6586", first.Hex)
            Assert.Equal("DLH4AB", first.Callsign)
            Assert.Equal(51.5, first.Latitude)
            Assert.Equal(-0.125, first.Longitude)
            Assert.Equal(35000, first.AltitudeFeet.Value)
            Assert.Equal(452.3, first.GroundSpeedKnots.Value)
            Assert.Equal(-64, first.VerticalRateFpm.Value)
            Assert.Equal("EMERGENCY", first.EmergencyName)
            Assert.True(first.IsMilitary)
            Assert.Equal(received.AddSeconds(-2), first.LastPositionUtc)
            Assert.Equal("1090", first.Band)
            Assert.True(first.IsFromLocalReceiver)
            ' The second has no callsign and reports "ground" instead of an altitude.
            Dim second As AdsbAircraft = aircraft(1)
            Assert.Equal(String.Empty, second.Callsign)
            Assert.Equal("A1B2C3", second.DisplayName)
            Assert.True(second.IsOnGround)
            Assert.False(second.AltitudeFeet.HasValue)
            Assert.Equal(12.0, second.GroundSpeedKnots.Value)
            Assert.Equal("1200", second.Squawk)
        End Sub

        <Fact>
        Public Sub ReceiverWhoseNowStandsStillIsStale()
            Dim body As String = "{""now"":1700000000.0,""aircraft"":[]}"
            Using server As New CannedHttpServer(CannedHttpServer.Reply("200 OK", body), CannedHttpServer.Reply("200 OK", body))
                Dim source As New LocalReceiverSource(server.BaseUrl, False)
                Assert.Equal(1, source.GetAircraft(New AdsbQuery()).RequestCount)
                ' The same "now" was first seen a minute ago, past the 45 seconds allowed.
                GetType(LocalReceiverSource).GetField("_lastNowChangedUtc", BindingFlags.NonPublic Or BindingFlags.Instance).
                    SetValue(source, DateTime.UtcNow.AddSeconds(-60))

                Assert.Throws(Of AdsbStaleDataException)(Function() source.GetAircraft(New AdsbQuery()))
                Assert.StartsWith("GET /data/aircraft.json ", server.Requests(1))
            End Using
        End Sub

        <Fact>
        Public Sub HttpErrorStatusBecomesAdsbHttpException()
            Using server As New CannedHttpServer(CannedHttpServer.Reply("429 Too Many Requests", "{}"))
                Dim ex As AdsbHttpException =
                    Assert.Throws(Of AdsbHttpException)(Function() AdsbHttp.GetString(server.BaseUrl & "v2/sqk/7700", 5000, Nothing))

                Assert.Equal(429, ex.StatusCode)
                Assert.Contains("User-Agent: " & Main.HttpUserAgent, server.Requests(0))
            End Using
        End Sub

    End Class
End Namespace
