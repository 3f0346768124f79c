' Part of the web stand-in (see Program.vb): writes the PNG pictures it serves in place of map tiles and radar images.
Imports System.IO.Compression

Friend NotInheritable Class Png

    Private Shared ReadOnly CrcTable As UInteger() = MakeCrcTable()

    ''' <summary>A picture of one colour, as 8-bit RGBA.</summary>
    Public Shared Function Blank(width As Integer, height As Integer, r As Byte, g As Byte, b As Byte, a As Byte) As Byte()
        Dim pixels(width * height * 4 - 1) As Byte
        For i As Integer = 0 To pixels.Length - 1 Step 4
            pixels(i) = r : pixels(i + 1) = g : pixels(i + 2) = b : pixels(i + 3) = a
        Next
        Return Encode(width, height, pixels)
    End Function

    ''' <summary>Encodes rows of RGBA pixels (4 bytes each, top row first).</summary>
    Public Shared Function Encode(width As Integer, height As Integer, rgba As Byte()) As Byte()
        Using output As New MemoryStream()
            output.Write({137, 80, 78, 71, 13, 10, 26, 10}, 0, 8)
            Dim header As New MemoryStream()
            WriteInt(header, CUInt(width)) : WriteInt(header, CUInt(height))
            header.Write({8, 6, 0, 0, 0}, 0, 5)   ' 8 bits, RGBA, deflate, no filter, no interlace
            WriteChunk(output, "IHDR", header.ToArray())

            ' zlib: a 2-byte header, the deflate data of the rows (each row starting with filter 0), the Adler-32 sum.
            Dim raw As New MemoryStream()
            For y As Integer = 0 To height - 1
                raw.WriteByte(0)
                raw.Write(rgba, y * width * 4, width * 4)
            Next
            Dim rows As Byte() = raw.ToArray()
            Dim packed As New MemoryStream()
            packed.WriteByte(&H78) : packed.WriteByte(&H9C)
            Using deflate As New DeflateStream(packed, CompressionLevel.Optimal, True)
                deflate.Write(rows, 0, rows.Length)
            End Using
            Dim s1 As UInteger = 1, s2 As UInteger = 0
            For Each value As Byte In rows
                s1 = (s1 + value) Mod 65521UI
                s2 = (s2 + s1) Mod 65521UI
            Next
            WriteInt(packed, (s2 << 16) Or s1)
            WriteChunk(output, "IDAT", packed.ToArray())
            WriteChunk(output, "IEND", {})
            Return output.ToArray()
        End Using
    End Function

    Private Shared Sub WriteChunk(output As Stream, type As String, data As Byte())
        WriteInt(output, CUInt(data.Length))
        Dim typed As Byte() = Encoding.ASCII.GetBytes(type).Concat(data).ToArray()
        output.Write(typed, 0, typed.Length)
        Dim crc As UInteger = &HFFFFFFFFUI
        For Each value As Byte In typed
            crc = CrcTable(CInt((crc Xor value) And &HFFUI)) Xor (crc >> 8)
        Next
        WriteInt(output, crc Xor &HFFFFFFFFUI)
    End Sub

    Private Shared Sub WriteInt(output As Stream, value As UInteger)
        output.Write({CByte(value >> 24), CByte((value >> 16) And &HFFUI), CByte((value >> 8) And &HFFUI), CByte(value And &HFFUI)}, 0, 4)
    End Sub

    Private Shared Function MakeCrcTable() As UInteger()
        Dim table(255) As UInteger
        For n As Integer = 0 To 255
            Dim c As UInteger = CUInt(n)
            For k As Integer = 0 To 7
                c = If((c And 1UI) <> 0, &HEDB88320UI Xor (c >> 1), c >> 1)
            Next
            table(n) = c
        Next
        Return table
    End Function

End Class
