' Stand-in for GMap.NET, written for PinPoint from the calls the program makes: the tile cache on
' disk. Despite the class name it uses no SQLite: it keeps its own plain format (below).
Imports System.IO
Imports System.Text
Imports GMap.NET.MapProviders

Namespace Global.GMap.NET.CacheProviders

    ''' <summary>
    ''' Tiles in one text file, GtileCache\&lt;language&gt;\Data.gmdb: a header line, then one line
    ''' per stored tile, "key ticks base64", appended as tiles arrive (a later line for the same key
    ''' wins). An index of where each tile's data starts is read once and kept in memory.
    ''' Safe on any thread.
    ''' </summary>
    Public Class SQLitePureImageCache
        Private Const Header As String = "GMAP.NET-STAND-IN-TILES 1"

        Private Structure Entry
            Public Offset As Long
            Public Length As Integer
            Public Ticks As Long
        End Structure

        Private ReadOnly _lock As New Object()
        Private _folder As String
        Private _index As Dictionary(Of String, Entry)
        Private _usable As Boolean

        Friend Sub New(folder As String)
            _folder = folder
        End Sub

        ''' <summary>The cache's root folder.</summary>
        Public ReadOnly Property GtileCache As String
            Get
                Return _folder
            End Get
        End Property

        Friend Sub SetFolder(folder As String)
            SyncLock _lock
                _folder = folder
                _index = Nothing
            End SyncLock
        End Sub

        Private ReadOnly Property DataFile As String
            Get
                Return Path.Combine(_folder, GMapProvider.LanguageStr, "Data.gmdb")
            End Get
        End Property

        ''' <summary>Reads the index on first use. A file that is not in this format is left alone and unused.</summary>
        Private Function Index() As Dictionary(Of String, Entry)
            If _index IsNot Nothing Then Return _index
            _index = New Dictionary(Of String, Entry)
            _usable = True
            Try
                If Not File.Exists(DataFile) Then Return _index
                Dim offset As Long = 0
                For Each line In File.ReadLines(DataFile, Encoding.ASCII)
                    If offset = 0 AndAlso line <> Header Then
                        _usable = False
                        Exit For
                    End If
                    Dim parts = line.Split(" "c)
                    Dim ticks As Long
                    If parts.Length = 3 AndAlso Long.TryParse(parts(1), ticks) Then
                        _index(parts(0)) = New Entry With {.Offset = offset + parts(0).Length + parts(1).Length + 2, .Length = parts(2).Length, .Ticks = ticks}
                    End If
                    offset += line.Length + 1
                Next
            Catch ex As Exception
                _usable = False
            End Try
            Return _index
        End Function

        Friend Function GetTile(key As String) As Byte()
            SyncLock _lock
                Dim e As Entry
                If Not Index().TryGetValue(key, e) Then Return Nothing
                Try
                    Using stream As New FileStream(DataFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Return Convert.FromBase64String(ReadPayload(stream, e))
                    End Using
                Catch ex As Exception
                    Return Nothing
                End Try
            End SyncLock
        End Function

        Friend Sub PutTile(key As String, data As Byte())
            Append({Tuple.Create(key, DateTime.Now.Ticks, Convert.ToBase64String(data))})
        End Sub

        ''' <summary>Appends tiles (key, ticks, base64) to the file and the index.</summary>
        Private Function Append(tiles As IEnumerable(Of Tuple(Of String, Long, String))) As Boolean
            SyncLock _lock
                Dim idx = Index()
                If Not _usable Then Return False
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(DataFile))
                    Using stream As New FileStream(DataFile, FileMode.Append, FileAccess.Write, FileShare.Read)
                        If stream.Length = 0 Then
                            ' A new file (or one deleted from outside): nothing indexed is in it.
                            idx.Clear()
                            WriteAscii(stream, Header & vbLf)
                        End If
                        For Each t In tiles
                            Dim prefix = t.Item1 & " " & t.Item2 & " "
                            idx(t.Item1) = New Entry With {.Offset = stream.Position + prefix.Length, .Length = t.Item3.Length, .Ticks = t.Item2}
                            WriteAscii(stream, prefix & t.Item3 & vbLf)
                        Next
                    End Using
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Deletes every tile stored before the date and returns how many went. The stand-in keeps no
        ''' provider number per tile, so a type narrows nothing: all providers' tiles are tested.
        ''' </summary>
        Public Function DeleteOlderThan(date1 As DateTime, type As Integer?) As Integer
            SyncLock _lock
                Dim old = Index().Where(Function(kv) kv.Value.Ticks < date1.Ticks).Select(Function(kv) kv.Key).ToList()
                If old.Count = 0 Then Return 0
                If Not Rewrite(Index().Keys.Except(old).ToList()) Then Return 0
                Return old.Count
            End SyncLock
        End Function

        ''' <summary>Rewrites the file with one line per tile, dropping replaced lines.</summary>
        Friend Function Compact() As Boolean
            SyncLock _lock
                If Not File.Exists(DataFile) Then Return True
                Dim idx = Index()
                Return _usable AndAlso Rewrite(idx.Keys.ToList())
            End SyncLock
        End Function

        ''' <summary>Adds the tiles of an exported cache file's text; False when it is not one.</summary>
        Friend Function ImportText(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            Dim lines = text.Split({vbLf}, StringSplitOptions.None)
            If lines(0).TrimEnd(ChrW(13)) <> Header Then Return False
            Dim tiles As New List(Of Tuple(Of String, Long, String))
            For Each raw In lines.Skip(1)
                Dim parts = raw.TrimEnd(ChrW(13)).Split(" "c)
                Dim ticks As Long
                If parts.Length <> 3 OrElse Not Long.TryParse(parts(1), ticks) Then Continue For
                Try
                    Convert.FromBase64String(parts(2))
                Catch ex As FormatException
                    Return False
                End Try
                tiles.Add(Tuple.Create(parts(0), ticks, parts(2)))
            Next
            Return Append(tiles)
        End Function

        ''' <summary>Writes the kept tiles to a new file that then replaces the old one.</summary>
        Private Function Rewrite(keep As List(Of String)) As Boolean
            Dim fresh As New Dictionary(Of String, Entry)
            Dim temp = DataFile & ".tmp"
            Try
                Using source As New FileStream(DataFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                      target As New FileStream(temp, FileMode.Create, FileAccess.Write)
                    WriteAscii(target, Header & vbLf)
                    For Each key In keep
                        Dim e = _index(key)
                        Dim prefix = key & " " & e.Ticks & " "
                        fresh(key) = New Entry With {.Offset = target.Position + prefix.Length, .Length = e.Length, .Ticks = e.Ticks}
                        WriteAscii(target, prefix & ReadPayload(source, e) & vbLf)
                    Next
                End Using
                File.Delete(DataFile)
                File.Move(temp, DataFile)
                _index = fresh
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function ReadPayload(stream As Stream, e As Entry) As String
            Dim buffer(e.Length - 1) As Byte
            stream.Seek(e.Offset, SeekOrigin.Begin)
            Dim done = 0
            Do While done < e.Length
                Dim n = stream.Read(buffer, done, e.Length - done)
                If n = 0 Then Throw New EndOfStreamException()
                done += n
            Loop
            Return Encoding.ASCII.GetString(buffer)
        End Function

        Private Shared Sub WriteAscii(stream As Stream, text As String)
            Dim bytes = Encoding.ASCII.GetBytes(text)
            stream.Write(bytes, 0, bytes.Length)
        End Sub
    End Class

End Namespace
