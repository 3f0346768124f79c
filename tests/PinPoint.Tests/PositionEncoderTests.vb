Namespace PinPoint.Tests
    Public Class PositionEncoderTests
        ' Mic-E carries the status in the first three destination characters: P-Y for a standard 1 bit,
        ' A-J for a custom 1 bit. Off Duty and Custom 0 both set all three bits, in their own ranges.
        <Theory>
        <InlineData(MicEStatus.OffDuty, "PPP")>
        <InlineData(MicEStatus.EnRoute, "PP0")>
        <InlineData(MicEStatus.Custom0, "AAA")>
        <InlineData(MicEStatus.Custom1, "AA0")>
        Public Sub MicEStatusSetsTheMessageBits(statusValue As Integer, bitClasses As String)
            Dim report As New PositionReportData With {.Latitude = 33.4275, .Longitude = -112.1}
            Dim destination As String = PositionEncoder.EncodeMicE(report, CType(statusValue, MicEStatus)).Destination
            For i As Integer = 0 To 2
                Dim c As Char = destination(i)
                Dim actual As Char = If(c >= "P"c AndAlso c <= "Y"c, "P"c, If(c >= "A"c AndAlso c <= "J"c, "A"c, "0"c))
                Assert.Equal(bitClasses(i), actual)
            Next
        End Sub

        ' With course and speed switched off, Mic-E sends no speed or course, as the other formats leave them out.
        <Fact>
        Public Sub MicELeavesOutSpeedAndCourseWhenTheyAreOff()
            Dim moving As New PositionReportData With {.Latitude = 33.4275, .Longitude = -112.1, .SpeedKnots = 30, .CourseDegrees = 90}
            Dim standing As New PositionReportData With {.Latitude = 33.4275, .Longitude = -112.1}
            Assert.Equal(PositionEncoder.EncodeMicE(standing, MicEStatus.EnRoute).InfoField, PositionEncoder.EncodeMicE(moving, MicEStatus.EnRoute).InfoField)
        End Sub
    End Class
End Namespace
