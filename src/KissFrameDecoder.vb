' Splits a byte stream into frames delimited by Fend bytes. The partial frame and the in-frame
' flag persist across Append calls, so one frame may span several buffers until Reset clears them.
Imports System.Collections.Generic

Friend NotInheritable Class KissFrameDecoder
    Public Const Fend As Byte = &HC0
    Public Const MaxFrameBytes As Integer = 4096

    Private ReadOnly _frameBytes As New List(Of Byte)()
    Private _isInsideFrame As Boolean

    ''' <summary>
    ''' Returns only frames completed during this call. Bytes before the first Fend are ignored, and
    ''' back-to-back Fends yield no empty frame. For example, C0 01 02 C0 returns one two-byte
    ''' frame.
    ''' </summary>
    Public Function Append(buffer() As Byte, count As Integer, ByRef hasDiscardedOversizedData As Boolean) As List(Of Byte())
        If buffer Is Nothing Then Throw New ArgumentNullException(NameOf(buffer))
        If count < 0 OrElse count > buffer.Length Then Throw New ArgumentOutOfRangeException(NameOf(count))

        hasDiscardedOversizedData = False
        Dim frames As New List(Of Byte())()

        For i As Integer = 0 To count - 1
            Dim byteValue As Byte = buffer(i)

            If byteValue = Fend Then
                If _frameBytes.Count > 0 Then
                    frames.Add(_frameBytes.ToArray())
                    _frameBytes.Clear()
                End If

                _isInsideFrame = True
                Continue For
            End If

            If Not _isInsideFrame Then Continue For

            ' With 4096 bytes already held, the next data byte is dropped along with the partial
            ' frame. Bytes are then skipped until the next Fend.
            If _frameBytes.Count >= MaxFrameBytes Then
                _frameBytes.Clear()
                _isInsideFrame = False
                hasDiscardedOversizedData = True
                Continue For
            End If

            _frameBytes.Add(byteValue)
        Next

        Return frames
    End Function

    Public Sub Reset()
        _frameBytes.Clear()
        _isInsideFrame = False
    End Sub
End Class
