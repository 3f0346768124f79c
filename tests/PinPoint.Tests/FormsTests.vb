Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports GMap.NET.WindowsForms
Imports PinPoint.WeatherWarnings
Imports PinPointForms = PinPoint.My.MyProject
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    ''' <summary>
    ''' The dialogs the main window opens, each driven the way a user would: a timer ticking in the
    ''' dialog's message loop fills it in and presses OK, then the job's result is checked.
    ''' </summary>
    <Collection("Main window")>
    Public Class FormsTests
        ''' <summary>
        ''' Non-public instance members. The tests use these flags to invoke Main's private methods
        ''' and read its private fields.
        ''' </summary>
        Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

        ''' <summary>
        ''' Runs the action while every modal form that shows up is offered once to answer, which
        ''' returns True when it dealt with the form. Message boxes it leaves alone are closed, and
        ''' after 15 s every dialog is, so a failure cannot hang the run.
        ''' </summary>
        Friend Shared Sub WithDialogs(answer As Func(Of Form, Boolean), action As Action)
            ' Forms that answer has already dealt with are remembered, so later ticks don't offer
            ' them again while they close.
            Dim handled As New HashSet(Of Form)
            Dim ticks As Integer = 0
            ' A Windows Forms timer ticks on the UI thread, including inside the modal loop of any
            ' dialog that action opens.
            Using timer As New Timer With {.Interval = 100}
                AddHandler timer.Tick,
                    Sub()
                        ticks += 1
                        ' The open forms are copied first, because answering or closing a form
                        ' changes Application.OpenForms.
                        For Each open As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                            ' Forms of other threads (tests running beside these) are left alone.
                            If open.InvokeRequired OrElse Not open.Visible OrElse Not open.Modal Then Continue For
                            ' 150 ticks of 100 ms is 15 s. After that, each visible modal form of
                            ' this thread is closed on every tick.
                            If ticks > 150 Then
                                open.Close()
                            ElseIf handled.Contains(open) Then
                                Continue For
                            ElseIf answer(open) Then
                                handled.Add(open)
                            ElseIf IsMessageBox(open) Then
                                handled.Add(open)
                                open.Close()
                            End If
                        Next
                    End Sub
                timer.Start()
                ' action runs synchronously on this thread. Each dialog it opens returns once a
                ' tick has answered or closed it, and the timer is disposed when action ends.
                action()
            End Using
        End Sub

        ' MsgBox shows a MessageBoxForm under Mono; CenteredMessageBox shows a plain Form.
        Friend Shared Function IsMessageBox(form As Form) As Boolean
            ' The exact type Form counts, not a subclass, so the test's own dialogs don't match
            ' here.
            Return form.GetType().Name = "MessageBoxForm" OrElse form.GetType() Is GetType(Form)
        End Function

        ''' <summary>
        ''' Texts collects depth-first: the control's own text, then each child's texts in turn.
        ''' Empty strings are included.
        ''' </summary>
        Friend Shared Function Texts(control As Control) As List(Of String)
            Dim found As New List(Of String) From {control.Text}
            For Each child As Control In control.Controls
                found.AddRange(Texts(child))
            Next
            Return found
        End Function

        Private Shared Function WriteGpx() As String
            ' Each call writes a fresh, uniquely named GPX file holding one track of two points.
            Dim file As String = Path.Combine(Path.GetTempPath(), "walk-" & Guid.NewGuid().ToString("N") & ".gpx")
            System.IO.File.WriteAllText(file, "<gpx version=""1.1"" creator=""test"" xmlns=""http://www.topografix.com/GPX/1/1""><trk><name>Walk</name><trkseg>" &
                                        "<trkpt lat=""49.0"" lon=""-72.0""/><trkpt lat=""49.1"" lon=""-72.1""/></trkseg></trk></gpx>")
            Return file
        End Function

        Private Shared Sub ImportGpx(file As String, isSilent As Boolean)
            ' The import runs on the shared default Main instance. Tests pass isSilent False when
            ' they answer the track-style dialog and True when no dialog is handled.
            GetType(Main).GetMethod("ImportGpxFile", Flags).Invoke(PinPointForms.Forms.Main, {file, isSilent, Nothing})
        End Sub

        <Fact>
        Public Sub SimulationReplaysTheChosenFileUpToTheLineLimitMuted()
            Dim file As String = Path.GetTempFileName()
            System.IO.File.WriteAllLines(file, {"# recorded", "K1SIMA>APRS:>first", "K1SIMB>APRS:>second", "K1SIMC>APRS:>third"})
            Dim mainForm As New Main()
            Dim savedDelay As Integer = PinPointSettings.Default.SimulationDelaymsec
            Dim isMutedAtEnd As Boolean
            Try
                ' The shared flags start from a known state: not connected, not muted. The mute
                ' assertions then show what the run itself did.
                Main._APRSISConnected = False
                Main._mute = False
                WithDialogs(Function(form)
                                Dim dialog = TryCast(form, loadSimulation)
                                If dialog IsNot Nothing Then
                                    ' The dialog's fields are filled directly, then OK is pressed,
                                    ' just as a user would do it.
                                    dialog.FileTextBox.Text = file
                                    dialog.LinesUpDown.Value = 3
                                    ' A delay of 0 lets the replay finish without waiting between
                                    ' lines.
                                    dialog.DelayUpDown.Value = 0
                                    dialog.MuteCheckBox.Checked = True
                                    dialog.OKButton.PerformClick()
                                    Return True
                                End If
                                ' The message box appears at the end of the replay. The mute flag
                                ' read there must still be True; after the box closes it must be
                                ' back to False.
                                If IsMessageBox(form) Then isMutedAtEnd = Main._mute
                                Return False
                            End Function,
                            Sub() mainForm.LoadSimulationToolStripMenuItem.PerformClick())

                ' The comment line counts towards the limit, so the third line read is the last.
                Dim monitor As String = PinPointForms.Forms.CommMonitor.CommTextBox.Text
                Assert.Contains("K1SIMA>APRS:>first", monitor)
                Assert.Contains("K1SIMB>APRS:>second", monitor)
                Assert.DoesNotContain("K1SIMC", monitor)
                Assert.True(isMutedAtEnd)
                Assert.False(Main._mute)
            Finally
                ' The delay is put back after the run, since the dialog's 0 may have been kept in
                ' settings.
                PinPointSettings.Default.SimulationDelaymsec = savedDelay
                mainForm.Dispose()
                System.IO.File.Delete(file)
            End Try
        End Sub

        <Fact>
        Public Sub NewObjectFromTheDialogIsStoredAndBeaconed()
            ' The listener accepts a single loopback connection and then stops. client becomes
            ' Main's APRS-IS link, and server reads what Main sends over it.
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim client As New TcpClient()
            client.Connect(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
            Dim server As TcpClient = listener.AcceptTcpClient()
            listener.Stop()
            ' With a receive timeout, ReadLine below fails after 5 s instead of hanging when
            ' nothing is sent.
            server.ReceiveTimeout = 5000
            Dim savedFile As String = APRSObjectPersistence.GetDefaultFilePath()
            Dim savedObjects As Byte() = If(System.IO.File.Exists(savedFile), System.IO.File.ReadAllBytes(savedFile), Nothing)
            Dim savedCallsign As String = PinPointSettings.Default.aprsMyCallsign
            Dim savedSendObjects As Boolean = TncSettings.AprsIsSendObjects
            Try
                ' These Shared fields fake an open, logged-in APRS-IS session on the loopback
                ' link.
                Main.APRSISclient = client
                Main.APRSISstream = client.GetStream()
                Main._APRSIScontinue = True
                Main._APRSISConnected = True
                Main._iGateLoggedIn = True
                Main._myLatitude = 49
                Main._myLongitude = -72
                PinPointSettings.Default.aprsMyCallsign = "K1ME-9"
                TncSettings.AprsIsSendObjects = True
                ' A fresh object overlay means the marker assertion sees only the object created
                ' here.
                Main.objectOverlay = New GMapOverlay("objectOverlay")
                ' The new object goes where the mouse was. 49.0583° gives 49°03.50'N, and
                ' -72.0292° gives 72°01.75'W, matching the position asserted below.
                Main._mouseLatitude = 49.0583
                Main._mouseLongitude = -72.0292

                WithDialogs(Function(form)
                                Dim dialog = TryCast(form, ObjectEdit)
                                If dialog Is Nothing Then Return False
                                dialog.TextBox1.Text = "TOWER"
                                dialog.TextBox2.Text = "Repeater site"
                                ' The interval entered here, "15", should come back as
                                ' intervalMinutes 15.
                                dialog.TextBox3.Text = "15"
                                ' The symbol "/r" puts "/" between latitude and longitude and "r"
                                ' after the longitude in the sent line.
                                dialog.TextBox6.Text = "/r"
                                dialog.AprsIsCheckBox.Checked = True
                                dialog.Button1.PerformClick()
                                Return True
                            End Function,
                            Sub() PinPointForms.Forms.Main.AddAPRSObjectToolStripMenuItem.PerformClick())

                Dim line As String = New StreamReader(server.GetStream()).ReadLine()
                Assert.StartsWith("K1ME-9>", line)
                ' The object name is padded to nine characters and followed by "*", the mark of a
                ' live object.
                Assert.Contains(":;TOWER    *", line)
                Assert.EndsWith("z4903.50N/07201.75WrRepeater site", line)
                Dim stored As Main.APRSObject = Main.objects.Single(Function(o) o.objectName = "TOWER")
                Assert.Equal(15, stored.intervalMinutes)
                Assert.Contains(stored.symbol, Main.objectOverlay.Markers)
            Finally
                ' Main.objects is Shared, so the test's object is removed from it even when an
                ' assertion fails.
                Main.objects.RemoveAll(Function(o) o.objectName = "TOWER")
                If savedObjects IsNot Nothing Then System.IO.File.WriteAllBytes(savedFile, savedObjects) Else System.IO.File.Delete(savedFile)
                PinPointSettings.Default.aprsMyCallsign = savedCallsign
                TncSettings.AprsIsSendObjects = savedSendObjects
                Main._APRSIScontinue = False
                Main._APRSISConnected = False
                Main._iGateLoggedIn = False
                client.Close()
                server.Close()
            End Try
        End Sub

        <Fact>
        Public Sub SetAsMyPositionStoresTheAltitudeEnteredInMetresAsFeet()
            Dim settings As PinPointSettings = PinPointSettings.Default
            Dim saved As Object() = {settings.mapDefaultPositionLatitude, settings.mapDefaultPositionLongitude, settings.mapDefaultHeading, settings.mapDefaultPositionAltitude, settings.mapShowMyPosition}
            Dim mainForm As New Main()
            Dim shownMetres As Decimal
            Try
                settings.mapShowMyPosition = False
                ' With metric on, the altitude dialog works in metres, while Main keeps feet.
                ' 328.084 ft is 100 m.
                Main._metric = True
                Main._myAltitude = 328.084
                WithDialogs(Function(form)
                                Dim dialog = TryCast(form, AltitudeInputForm)
                                If dialog Is Nothing Then Return False
                                shownMetres = dialog.AltitudeUpDown.Value
                                ' Entering 1000 m must be stored as 3280.84 ft, both in Main and
                                ' in the saved default position.
                                dialog.AltitudeUpDown.Value = 1000
                                dialog.OKButton.PerformClick()
                                Return True
                            End Function,
                            Sub() mainForm.MoveMyPositionToolStripMenuItem.PerformClick())

                Assert.Equal(100D, shownMetres)
                ' The precision of 2 decimal places absorbs rounding in the metre-to-foot
                ' conversion.
                Assert.Equal(3280.84, Main._myAltitude, 2)
                Assert.Equal(3280.84, settings.mapDefaultPositionAltitude, 2)
            Finally
                settings.mapDefaultPositionLatitude = saved(0)
                settings.mapDefaultPositionLongitude = saved(1)
                settings.mapDefaultHeading = saved(2)
                settings.mapDefaultPositionAltitude = saved(3)
                settings.mapShowMyPosition = saved(4)
                settings.Save()
                mainForm.Dispose()
            End Try
        End Sub

        <Fact>
        Public Sub ChosenTrackStyleColoursTheImportedTrack()
            Dim file As String = WriteGpx()
            Main.routesOverlay = New GMapOverlay("routesOverlay")
            Try
                WithDialogs(Function(form)
                                Dim dialog = TryCast(form, TrackStyleDialog)
                                If dialog Is Nothing Then Return False
                                dialog.ColorButton.BackColor = Color.Red
                                dialog.WidthUpDown.Value = 4
                                ' An opacity of 40% becomes an alpha of 102, which is 40% of 255.
                                ' That is the alpha the route's red is compared with below.
                                dialog.OpacityUpDown.Value = 40
                                dialog.OKButton.PerformClick()
                                Return True
                            End Function,
                            Sub() ImportGpx(file, False))

                ' FindByPath returns the import registered for this file. Its single route is the
                ' two-point track from WriteGpx.
                Dim route As GMapRoute = GisImportRegistry.FindByPath(file).Routes.Single()
                Assert.Equal(Color.FromArgb(102, Color.Red).ToArgb(), route.Stroke.Color.ToArgb())
                Assert.Equal(4.0F, route.Stroke.Width)
                Assert.Contains(route, Main.routesOverlay.Routes)
            Finally
                ' The import is removed from the registry so later tests don't see this track.
                GisImportRegistry.Remove(GisImportRegistry.FindByPath(file))
                System.IO.File.Delete(file)
            End Try
        End Sub

        <Fact>
        Public Sub UntickingAnImportedFileHidesItsTracks()
            Dim file As String = WriteGpx()
            Main.routesOverlay = New GMapOverlay("routesOverlay")
            Dim filesForm As ImportedFilesForm = Nothing
            Try
                ' The import is silent, so no track-style dialog appears and WithDialogs isn't
                ' needed.
                ImportGpx(file, True)
                Dim session As GisImport = GisImportRegistry.FindByPath(file)
                GetType(Main).GetMethod("ShowImportedFilesForm", Flags).Invoke(PinPointForms.Forms.Main, Nothing)
                filesForm = Application.OpenForms.OfType(Of ImportedFilesForm)().Single()
                ' The list item is found by the import session stored in its Tag.
                Dim item As ListViewItem = filesForm.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Single(Function(i) i.Tag Is session)
                Assert.True(item.Checked)

                ' Unchecking the item alone, with no button press, must hide the session and take
                ' its route off the overlay.
                item.Checked = False

                Assert.True(session.IsHidden)
                Assert.DoesNotContain(session.Routes.Single(), Main.routesOverlay.Routes)
            Finally
                ' The null-conditional call covers a failure that happens before the form is
                ' found.
                filesForm?.Close()
                GisImportRegistry.Remove(GisImportRegistry.FindByPath(file))
                System.IO.File.Delete(file)
            End Try
        End Sub

        <Fact>
        Public Sub ClickOnAWarningShowsItsDetails()
            Dim mainForm As New Main()
            ' VTEC phenomena "TO" with significance "W" must be shown as "TORNADO WARNING". The
            ' wind and hail tags must appear with their units, "60 mph" and 1.75".
            Dim warning As New WeatherWarning With {.VtecCode = "TO.W", .Phenomena = "TO", .Significance = "W", .Wfo = "BOX",
                                                   .ExpireUtc = Date.UtcNow.AddHours(1), .WindTag = "60", .HailTag = "1.75", .TornadoTag = "POSSIBLE"}
            Dim shown As New List(Of String)
            Try
                WithDialogs(Function(form)
                                If TypeOf form IsNot WarningDetailForm Then Return False
                                ' The details form is read and closed by the answer itself. It
                                ' returns True so WithDialogs leaves it alone.
                                shown.AddRange(Texts(form))
                                form.Close()
                                Return True
                            End Function,
                            Sub() GetType(Main).GetMethod("OnWarningClicked", Flags).Invoke(mainForm, {Nothing, New WarningClickedEventArgs(warning)}))

                Assert.Contains("TORNADO WARNING", shown)
                Assert.Contains("BOX", shown)
                Assert.Contains("60 mph", shown)
                Assert.Contains("1.75""", shown)
                Assert.Contains("POSSIBLE", shown)
            Finally
                mainForm.Dispose()
            End Try
        End Sub

        <Fact>
        Public Sub AreaAddedInTheAreasDialogIsStoredAtTheMapCentre()
            Dim mainForm As Main = PinPointForms.Forms.Main
            ' The area store is Main's private one, and its current areas are copied. Finally puts
            ' them back with ReplaceAll.
            Dim store As AdsbAreaStore = CType(GetType(Main).GetField("_adsbAreas", Flags).GetValue(mainForm), AdsbAreaStore)
            Dim savedAreas As List(Of AdsbArea) = store.GetAreas()
            Dim savedMapView As Boolean = PinPointSettings.Default.adsbAlsoShowMapView
            Try
                ' The map centre is set here because a new area is expected to take its position
                ' from it.
                mainForm.MapControl1.Position = New GMap.NET.PointLatLng(42.5, -71.25)
                WithDialogs(Function(form)
                                ' The New Area form opens from inside the Areas form's "Add..."
                                ' click. It is answered on a later tick, which fills in the name
                                ' and accepts.
                                If TypeOf form Is AdsbNewAreaForm Then
                                    form.Controls.OfType(Of TextBox)().Single().Text = "Ridge"
                                    CType(form.AcceptButton, Button).PerformClick()
                                    Return True
                                End If
                                If TypeOf form IsNot AdsbAreasForm Then Return False
                                Dim buttons = form.Controls.OfType(Of Button)()
                                ' The clicks are posted, so this tick returns True and the Areas
                                ' form is marked handled first. "Add..." then runs its nested
                                ' dialog, and the Areas form's Accept button is clicked only after
                                ' that dialog closes.
                                form.BeginInvoke(New Action(Sub()
                                                                buttons.Single(Function(b) b.Text = "Add...").PerformClick()
                                                                CType(form.AcceptButton, Button).PerformClick()
                                                            End Sub))
                                Return True
                            End Function,
                            Sub() mainForm.ShowAdsbAreasDialog(Nothing))

                Dim added As AdsbArea = store.GetAreas().Single(Function(area) area.Name = "Ridge")
                Assert.Equal(42.5, added.Latitude)
                Assert.Equal(-71.25, added.Longitude)
                ' No radius is entered, so the new area must take the default radius.
                Assert.Equal(AdsbArea.DefaultRadiusNauticalMiles, added.RadiusNauticalMiles)
            Finally
                store.ReplaceAll(savedAreas)
                PinPointSettings.Default.adsbAlsoShowMapView = savedMapView
                PinPointSettings.Default.Save()
            End Try
        End Sub

        <Fact>
        Public Sub NotesWindowOpensOnTheNewestUnreadNoteAndMarksItRead()
            ' The notes state file lives in the user's Personal folder. Its old contents are kept
            ' and put back in Finally.
            Dim stateFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "PinPointAuthorMessages.json")
            Dim savedState As Byte() = If(System.IO.File.Exists(stateFile), System.IO.File.ReadAllBytes(stateFile), Nothing)
            ' The two cached notes differ in date. "t-new" is the newer one, so it is the one the
            ' window should open on.
            System.IO.File.WriteAllText(stateFile, "{""CachedMessages"":[" &
                "{""Id"":""t-old"",""Date"":""2024-01-01"",""Title"":""Older note"",""Body"":""First""}," &
                "{""Id"":""t-new"",""Date"":""2024-06-01"",""Title"":""Newer note"",""Body"":""Second"",""Link"":{""Text"":""Read more"",""Url"":""https://notes.example/more""}}]}")
            Dim mainForm As New Main()
            ' The service is built after the state file is written. It is then put into Main's
            ' private field, so the status-label click works with these two notes.
            Dim service As New AuthorMessageService()
            Try
                GetType(Main).GetField("_authorMessages", Flags).SetValue(mainForm, service)
                GetType(Main).GetMethod("AuthorStatusLabel_Click", Flags).Invoke(mainForm, {Nothing, EventArgs.Empty})

                Dim reader As AuthorMessagesForm = CType(GetType(Main).GetField("_authorMessagesForm", Flags).GetValue(mainForm), AuthorMessagesForm)
                Dim shown As List(Of String) = Texts(reader)
                Assert.Contains("Newer note", shown)
                Assert.Contains("Second", shown)
                Assert.Contains("Read more", shown)
                ' Only the older note is still unread afterwards, which shows that opening the
                ' window marked the shown note as read.
                Assert.Equal({"t-old"}, service.GetVisibleMessages().Where(Function(m) m.IsUnread).Select(Function(m) m.Id))
                reader.Close()
            Finally
                ' The test created this service itself, so it disposes of it separately from Main.
                service.Dispose()
                mainForm.Dispose()
                If savedState IsNot Nothing Then System.IO.File.WriteAllBytes(stateFile, savedState) Else System.IO.File.Delete(stateFile)
            End Try
        End Sub
    End Class
End Namespace
