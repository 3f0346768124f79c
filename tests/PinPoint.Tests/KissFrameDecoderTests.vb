Namespace PinPoint.Tests
    Public Class KissFrameDecoderTests
        <Fact>
        Public Sub FrameSplitAcrossReadsIsJoined()
            Dim decoder As New KissFrameDecoder()
            Dim discarded As Boolean
            ' The 0x41 before the first FEND is dropped, the frame spans both reads, and the
            ' doubled FEND at the end yields no empty frame.
            Dim first = decoder.Append(New Byte() {&H41, &HC0, &H0, &H82, &H84}, 5, discarded)
            Assert.Empty(first)
            Dim second = decoder.Append(New Byte() {&H86, &HC0, &HC0}, 3, discarded)
            Assert.Single(second)
            Assert.Equal(New Byte() {&H0, &H82, &H84, &H86}, second(0))
            Assert.False(discarded)
        End Sub

        <Fact>
        Public Sub OversizedFrameIsDroppedUntilNextFend()
            Dim decoder As New KissFrameDecoder()
            Dim discarded As Boolean
            ' VB array bounds make this MaxFrameBytes + 2 bytes: a FEND, then more bytes than a
            ' frame may hold.
            Dim big(KissFrameDecoder.MaxFrameBytes + 1) As Byte
            big(0) = KissFrameDecoder.Fend
            Assert.Empty(decoder.Append(big, big.Length, discarded))
            Assert.True(discarded)
            ' After the drop, a fresh FEND resynchronises the decoder, and FEND 01 FEND gives one
            ' frame.
            Assert.Single(decoder.Append(New Byte() {&HC0, &H1, &HC0}, 3, discarded))
        End Sub
    End Class
End Namespace
