Imports System.Drawing

Namespace PinPoint.Tests
    Public Class FunctionsTests
        ''' <summary>
        ''' KISS frame delimiter 0xC0; Trim(Fend) gives the network form without it.
        ''' </summary>
        Private Const Fend As Char = ChrW(&HC0)

        ' ── KISS / TNC2 ──

        <Fact>
        Public Sub KissFrameRoundTripKeepsSsidAndDigipeatedPath()
            Const line As String = "N0CALL-9>APRS,WIDE1-1*,WIDE2-1:!4903.50N/07201.75W>Test"
            Dim frame As String = functions.ConvertTNC2toKISS(line, 0)

            Assert.Equal(Fend, frame(0))
            Assert.Equal(Fend, frame(frame.Length - 1))
            ' KISS puts the port in the high nibble and the command in the low one, so port 0
            ' carrying data gives a zero byte.
            Assert.Equal(ChrW(0), frame(1))
            ' Destination "APRS" shifted left one bit, then its SSID byte with the C bit.
            Assert.Equal(New Integer() {&H82, &HA0, &HA4, &HA6, &H40, &H40, &HE0}, frame.Substring(2, 7).Select(Function(c) AscW(c)).ToArray())
            ' Source N0CALL-9: SSID 9 in bits 1-4; WIDE1-1 repeated (H bit), WIDE2-1 last (end bit).
            Assert.Equal(&H60 Or (9 << 1), AscW(frame(15)))
            ' Each address takes seven bytes after the command byte: destination 2–8, source 9–15,
            ' WIDE1-1 16–22. Here 0x60, plus the repeated bit 0x80, plus SSID 1 << 1, gives 0xE2.
            Assert.Equal(&HE0 Or (1 << 1), AscW(frame(22)))
            ' WIDE2-1 (bytes 23–29) is the last address, so it sets the end bit 0x01: 0x60 | 0x01
            ' | 0x02 = 0x63.
            Assert.Equal(&H61 Or (1 << 1), AscW(frame(29)))
            ' Control byte 3 (UI) is at 30 and protocol byte 0xF0 at 31, then 9 characters of
            ' information: 11 in all.
            Assert.Equal(ChrW(3) & ChrW(&HF0) & "!4903.50N", frame.Substring(30, 11))

            ' The readers pass the frame without its FENDs (network) or with them (serial).
            Assert.Equal(line, functions.ConvertKISStoTNC2(frame.Trim(Fend)))
            Assert.Equal(line, functions.ConvertKISStoTNC2(frame))
        End Sub

        <Fact>
        Public Sub KissEscapesFendAndFescAndTheTxPort()
            Dim line As String = "N0CALL>APRS:" & ChrW(&HC0) & ChrW(&HDB)
            Dim frame As String = functions.ConvertTNC2toKISS(line, 12)

            ' Port 12 makes the command byte 0xC0 itself, so it is escaped too.
            Assert.Equal(ChrW(&HDB) & ChrW(&HDC), frame.Substring(1, 2))
            ' In the data, FEND becomes DB DC and FESC becomes DB DD.
            Assert.EndsWith(ChrW(&HDB) & ChrW(&HDC) & ChrW(&HDB) & ChrW(&HDD) & Fend, frame)
            Assert.DoesNotContain(CStr(Fend), frame.Substring(1, frame.Length - 2))
            ' Only data frames (command 0) hold a packet; port 12 decodes to the same line.
            Assert.Equal(line, functions.ConvertKISStoTNC2(frame))
        End Sub

        ''' <summary>
        ''' The cases, in order: no colon, a seven-letter callsign, SSID above 15, nine digipeaters
        ''' where AX.25 allows eight, and an underscore the encoder refuses.
        ''' </summary>
        <Theory>
        <InlineData("N0CALL>APRS")>
        <InlineData("TOOLONGCALL>APRS:x")>
        <InlineData("N0CALL-16>APRS:x")>
        <InlineData("N0CALL>APRS,A,B,C,D,E,F,G,H,I:x")>
        <InlineData("N0_CL>APRS:x")>
        Public Sub UnencodableTnc2LinesGiveEmptyFrames(line As String)
            Assert.Equal("", functions.ConvertTNC2toKISS(line, 0))
        End Sub

        <Fact>
        Public Sub NonUiOrBrokenKissFramesGiveEmptyText()
            Dim frame As String = functions.ConvertTNC2toKISS("N0CALL>APRS:hello", 0).Trim(Fend)
            ' Command byte 1 instead of 0 makes this a non-data frame.
            Assert.Equal("", functions.ConvertKISStoTNC2(ChrW(1) & frame.Substring(1)))
            ' Control byte 0x3F instead of 3 makes this a non-UI frame.
            Assert.Equal("", functions.ConvertKISStoTNC2(frame.Replace(ChrW(3) & ChrW(&HF0), ChrW(&H3F) & ChrW(&HF0))))
            ' Ten bytes stop inside the source address.
            Assert.Equal("", functions.ConvertKISStoTNC2(frame.Substring(0, 10)))
            ' A trailing FESC leaves an escape unfinished.
            Assert.Equal("", functions.ConvertKISStoTNC2(frame & ChrW(&HDB)))
        End Sub

        ' ── Maidenhead, great circle ──

        <Theory>
        <InlineData(41.714775, -72.72726, "FN31pr")>
        <InlineData(48.14666, 11.60833, "JN58td")>
        <InlineData(-34.91, -56.21166, "GF15vc")>
        <InlineData(90.0, 180.0, "RR99xx")>
        Public Sub GridLocatorOfKnownPoints(lat As Double, lon As Double, grid As String)
            ' At the corner, (180 + 180) / 20 = 18 would fall past field R, so the last cell,
            ' RR99xx, has to hold the point.
            Assert.Equal(grid, functions.ConvertLatLonToGrid(lat, lon))
        End Sub

        <Fact>
        Public Sub CourseAndDistanceFromLondonToParis()
            Dim course As Double
            Dim miles As Double
            functions.getCourseAndDistance(51.5074, -0.1278, 0, 48.8566, 2.3522, 0, course, miles)

            ' This is an exact Double match, so the course must come back rounded to whole
            ' degrees.
            Assert.Equal(148.0, course)
            Assert.InRange(functions.ComputeGreatCircleDistanceKm(51.5074, -0.1278, 48.8566, 2.3522), 343.4, 343.7)
            Assert.InRange(functions.convertMilesToKilometers(miles), 343.4, 343.7)

            ' Back the other way, and 5280 ft straight up adds a mile to a one-degree hop of 69.09 mi.
            functions.getCourseAndDistance(48.8566, 2.3522, 0, 51.5074, -0.1278, 0, course, miles)
            ' The result is not 148 + 180 = 328, because a great circle's bearing changes along
            ' the route.
            Assert.Equal(330.0, course)
            functions.getCourseAndDistance(0, 0, 0, 0, 1, 5280, course, miles)
            Assert.Equal(90.0, course)
            ' A one-mile climb taken at right angles gives √(69.09² + 1²) ≈ 69.097, which fits
            ' this range; a plain sum of 70.09 would not.
            Assert.InRange(miles, 69.09, 69.11)
        End Sub

        ' ── Symbols ──

        <Theory>
        <InlineData("/", ">", 90)>
        <InlineData("\", "#", 90)>
        <InlineData("S", "#", 90)>
        <InlineData("/", ">", 225)>
        <InlineData("|", "0", 0)>
        Public Sub SymbolLookupGivesAnIconOfTheMapIconSize(table As String, code As String, heading As Integer)
            ' The size comes from the user settings, so the test passes for whatever icon size is
            ' configured.
            Dim size As Integer = Global.PinPoint.My.MySettings.Default.mapIconSizeInPixels
            Using icon As Bitmap = functions.getIcon(table, code, heading)
                Assert.Equal(New Size(size, size), icon.Size)
            End Using
        End Sub

        <Fact>
        Public Sub OverlayCharacterIsDrawnOnTheAlternateSymbol()
            ' Code and heading are the same, with the plain alternate table set against overlay S,
            ' so any differing pixels come from the overlay.
            Using plain As Bitmap = functions.getIcon("\", "#", 90), overlay As Bitmap = functions.getIcon("S", "#", 90)
                Dim changed As Integer = 0
                For x As Integer = 0 To plain.Width - 1
                    For y As Integer = 0 To plain.Height - 1
                        If plain.GetPixel(x, y) <> overlay.GetPixel(x, y) Then changed += 1
                    Next
                Next
                Assert.True(changed > 0)
            End Using
        End Sub
    End Class
End Namespace
