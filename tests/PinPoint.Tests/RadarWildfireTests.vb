Imports System.Drawing
Imports GMap.NET
Imports PinPoint.NexRad
Imports PinPoint.WildfireOverlay

Namespace PinPoint.Tests
    Public Class RadarWildfireTests

        ' ── Radar frames: the scan shown for a set of scan times ──

        Private Shared ReadOnly View As String() = {"6/13/24", "6/14/24"}

        Private Shared Function At(minute As Integer) As Date
            ' Scan times on one fixed UTC day: At(5) is 20:05 UTC.
            Return New Date(2024, 6, 1, 20, minute, 0, DateTimeKind.Utc)
        End Function

        Private Shared Sub Load(frame As NexRadScanFrame, ParamArray keys As String())
            For Each key In keys
                ' A 1x1 bitmap per key, since only the presence of a tile matters here.
                frame.Tiles(key) = New Bitmap(1, 1)
            Next
        End Sub

        <Fact>
        Public Sub TheScanBeforeStaysUpWhileTheNewestLoadsAndTheLoopPlaysWholeScans()
            Dim frames As New NexRadFrameSet()
            Dim discarded As New List(Of Bitmap)
            ' Scan times as the refreshes collect them: unsorted, one reported twice.
            frames.ApplyScanTimes({At(10), At(0), At(5), At(5)}, 4, discarded)
            Assert.Equal({At(0), At(5), At(10)}, frames.Frames.Select(Function(f) f.ScanTimeUtc))
            Load(frames.Frames(0), View)
            Load(frames.Frames(1), View)
            ' 20:10 gets only the first tile, so it is not yet whole.
            Load(frames.Frames(2), View(0))

            ' Not playing, the newest whole frame is shown: 20:05, because 20:10 lacks a tile.
            Assert.Equal(At(5), NexRadOverlayManager.ChooseDisplayFrame(frames, View, False, 0, 4).ScanTimeUtc)
            ' Playing: the whole scans in turn, oldest first, round again.
            Assert.Equal(At(0), NexRadOverlayManager.ChooseDisplayFrame(frames, View, True, 0, 4).ScanTimeUtc)
            Assert.Equal(At(5), NexRadOverlayManager.ChooseDisplayFrame(frames, View, True, 1, 4).ScanTimeUtc)
            Assert.Equal(At(0), NexRadOverlayManager.ChooseDisplayFrame(frames, View, True, 2, 4).ScanTimeUtc)

            ' The newest scan complete is shown; a fourth scan in a window of three drops the oldest.
            Load(frames.Frames(2), View(1))
            Assert.Equal(At(10), NexRadOverlayManager.ChooseDisplayFrame(frames, View, False, 0, 4).ScanTimeUtc)
            ' A window of three over four times drops 20:00 and reports True. Its two tiles go
            ' into discarded, hence the count of 2.
            Assert.True(frames.ApplyScanTimes({At(0), At(5), At(10), At(15)}, 3, discarded))
            Assert.Equal(2, discarded.Count)
            ' 20:15 has no tiles yet, so 20:10 stays the one shown.
            Assert.Equal(At(10), NexRadOverlayManager.ChooseDisplayFrame(frames, View, False, 0, 3).ScanTimeUtc)
        End Sub

        <Fact>
        Public Sub WithNoWholeScanTheNewestIsShownEvenWhilePlaying()
            Dim frames As New NexRadFrameSet()
            ' An empty frame set gives Nothing.
            Assert.Null(NexRadOverlayManager.ChooseDisplayFrame(frames, View, False, 0, 4))
            frames.ApplyScanTimes({At(0), At(5)}, 4, New List(Of Bitmap))
            Load(frames.Frames(0), View(1))
            ' 20:00 has only one of the two tiles, so no frame is whole, and the newest, 20:05, is
            ' shown even at play step 1.
            Assert.Equal(At(5), NexRadOverlayManager.ChooseDisplayFrame(frames, View, True, 1, 4).ScanTimeUtc)
        End Sub

        ' ── Wildfire feed: one WFIGS reply (Esri JSON) ──

        Private Const Reply As String = "{""features"":[" &
            "{""attributes"":{""IncidentName"":""Creek"",""IncidentTypeCategory"":""WF"",""IncidentSize"":1234.4,""PercentContained"":null," &
            """FireDiscoveryDateTime"":1717243200000,""IrwinID"":""{AB12}"",""POOState"":""US-CA"",""POOCounty"":""Fresno""," &
            """POODispatchCenterID"":""CACCCC"",""IncidentShortDescription"":""Near the lake""},""geometry"":{""x"":-119.25,""y"":37.5}}," &
            "{""attributes"":{""poly_IncidentName"":""Oak"",""attr_IncidentTypeCategory"":""RX"",""poly_GISAcres"":250.0," &
            """poly_Acres_AutoCalc"":0,""attr_PercentContained"":95,""poly_MapMethod"":""Infrared"",""poly_DateCurrent"":1717243200000," &
            """poly_IRWINID"":""{CD34}"",""attr_IncidentManagementOrganization"":""Type 3 Team""},""geometry"":{""rings"":[" &
            "[[-120,38],[-120.01,38],[-120.01,38.01],[-120,38]]," &
            "[[-121,39],[-121.2,39],[-121.2,39.2],[-121,39.2],[-121,39]]]}}," &
            "{""attributes"":{""IncidentName"":""No place""},""geometry"":null}]}"

        <Fact>
        Public Sub TheParserReadsAnIncidentAndAPerimeterFromOneReply()
            Dim incidents As New List(Of WildfireIncident)
            Dim perimeters As New List(Of WildfirePerimeter)
            ' The reply has no exceededTransferLimit, so 0 comes back. The feature with a null
            ' geometry yields neither an incident nor a perimeter.
            Assert.Equal(0, WildfireOverlayManager.ParseReply(Reply, incidents, perimeters))

            Dim incident As WildfireIncident = Assert.Single(incidents)
            Assert.Equal("Creek", incident.IncidentName)
            ' "US-CA" becomes "CA".
            Assert.Equal("CA", incident.POOState)
            ' A null PercentContained becomes -1.
            Assert.Equal(-1.0, incident.PercentContained)
            ' 1717243200000 ms after the Unix epoch is 2024-06-01 12:00 UTC.
            Assert.Equal(New Date(2024, 6, 1, 12, 0, 0, DateTimeKind.Utc), incident.FireDiscoveryDateTime)
            ' The point is built as (y, x): latitude 37.5, longitude -119.25.
            Assert.Equal(New PointLatLng(37.5, -119.25), incident.Location)
            Assert.Equal("CACCCC", incident.DispatchCenterID)
            ' The name is upper case and 1234.4 acres shows as 1,234. The culture's group
            ' separator is swapped for a comma so the check holds in any culture.
            Assert.Equal("CREEK 1,234ac", incident.DisplayLabel.Replace(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, ","))

            ' The poly_ and attr_ fields of the perimeter layer; the larger ring is the fire.
            Dim perimeter As WildfirePerimeter = Assert.Single(perimeters)
            Assert.Equal("Oak", perimeter.IncidentName)
            Assert.Equal("RX", perimeter.IncidentTypeCategory)
            ' poly_Acres_AutoCalc is 0 here, and the 250 of poly_GISAcres comes back.
            Assert.Equal(250.0, perimeter.BestAcres)
            Assert.Equal(95.0, perimeter.PercentContained)
            Assert.Equal("{CD34}", perimeter.IrwinId)
            Assert.Equal("Type 3 Team", perimeter.ManagementOrg)
            ' The second ring spans 0.2 by 0.2 degrees against 0.01 by 0.01, so it is kept, with
            ' its five points.
            Assert.Equal(5, perimeter.Polygon.Count)
            ' The third vertex [-121.2, 39.2] comes back as latitude 39.2, longitude -121.2.
            Assert.Equal(New PointLatLng(39.2, -121.2), perimeter.Polygon(2))
        End Sub

        <Fact>
        Public Sub MorePagesAreCountedAndAnErrorReplyThrows()
            ' The flag is added before the closing brace. The 3 returned matches the reply's three
            ' features, the geometry-less one included.
            Dim paged As String = Reply.Substring(0, Reply.Length - 1) & ",""exceededTransferLimit"":true}"
            Assert.Equal(3, WildfireOverlayManager.ParseReply(paged, New List(Of WildfireIncident), New List(Of WildfirePerimeter)))
            ' An error object in the reply throws, carrying the server's message.
            Dim ex = Assert.Throws(Of IO.InvalidDataException)(
                Sub() WildfireOverlayManager.ParseReply("{""error"":{""code"":400,""message"":""Invalid query""}}", New List(Of WildfireIncident), New List(Of WildfirePerimeter)))
            Assert.Contains("Invalid query", ex.Message)
        End Sub

        ' ── Radar status label ──

        <Fact>
        Public Sub TheRadarLabelShowsTheRefreshAndTheNextInLocalTime()
            ' A last refresh of Date.MinValue reads "loading". A next refresh of MinValue leaves
            ' out the "(next …)" part.
            Assert.Equal("NexRad: loading", Main.FormatNexRadLabel(Date.MinValue, Date.MinValue))
            Dim lastUtc As Date = Date.UtcNow
            Dim nextUtc As Date = lastUtc.AddMinutes(5)
            Dim lastText As String = functions.FormatLocalDateTime(lastUtc.ToLocalTime(), False)
            Assert.Equal("NexRad: " & lastText, Main.FormatNexRadLabel(lastUtc, Date.MinValue))
            Assert.Equal("NexRad: " & lastText & " (next " & functions.FormatLocalDateTime(nextUtc.ToLocalTime(), False) & ")",
                         Main.FormatNexRadLabel(lastUtc, nextUtc))
        End Sub

    End Class
End Namespace
