Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports PinPointForms = PinPoint.My.MyProject
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    ''' <summary>
    ''' Working on the map: address search, base map, the station menu, clearing stations,
    ''' waypoints, drawing and measuring, the scale bar and saving the map as a picture, each
    ''' through the main window's own menu or map handler.
    ''' </summary>
    <Collection("Main window")>
    Public Class MapTests
        ''' <summary>
        ''' Every reflected handler and field here is a private instance member of Main or a dialog.
        ''' The waypoint test builds its own flags for the dialog's shared fields.
        ''' </summary>
        Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

        ' The handler is chosen by its arguments: the map's Click has a second, empty handler in Main.RadarAndIss.vb.
        Private Shared Sub Invoke(mainForm As Main, handler As String, ParamArray args As Object())
            ' Each argument's runtime type is passed to GetMethod, and a Nothing argument counts
            ' as Object. So (Nothing, MouseEventArgs) picks a handler declared with MouseEventArgs
            ' over one declared with plain EventArgs. If no private instance method fits,
            ' GetMethod returns Nothing and the next line fails with a NullReferenceException.
            Dim types As Type() = args.Select(Function(arg) If(arg Is Nothing, GetType(Object), arg.GetType())).ToArray()
            ' Reflection wraps any exception the handler throws in a TargetInvocationException, so
            ' a failing handler shows up that way in the test output.
            GetType(Main).GetMethod(handler, Flags, Nothing, types, Nothing).Invoke(mainForm, args)
        End Sub

        ''' <summary>
        ''' Builds a single left-button click at map-relative pixel coordinates with no wheel
        ''' movement, which is all the map's click handlers read.
        ''' </summary>
        Private Shared Function LeftClickAt(x As Integer, y As Integer) As MouseEventArgs
            Return New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        End Function

        ''' <summary>Plays the search service: answers each request with the reply and keeps the address asked.</summary>
        Private NotInheritable Class SearchService
            Inherits HttpMessageHandler
            ''' <summary>
            ''' Returned unchanged as the body of every response, whatever was asked.
            ''' </summary>
            Private ReadOnly _reply As String
            ''' <summary>
            ''' Only the most recent request is kept, because each send overwrites it.
            ''' </summary>
            Public Asked As Uri

            Public Sub New(reply As String)
                _reply = reply
            End Sub

            ''' <summary>
            ''' Answers synchronously with status 200, and the cancellation token is ignored. The
            ''' dialog's HttpClient therefore gets its reply without any connection being made.
            ''' </summary>
            Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
                Asked = request.RequestUri
                Return Task.FromResult(New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(_reply)})
            End Function
        End Class

        ''' <summary>Keeps every web address asked for and refuses it, so no tile request leaves the machine.</summary>
        Private NotInheritable Class RecordingProxy
            Implements IWebProxy
            ''' <summary>
            ''' A concurrent queue is used because the map's tile threads add to it while the test
            ''' thread counts and reads it.
            ''' </summary>
            Public ReadOnly Asked As New Concurrent.ConcurrentQueue(Of String)

            ''' <summary>
            ''' Holds whatever the caller sets; the proxy itself never uses it.
            ''' </summary>
            Public Property Credentials As ICredentials Implements IWebProxy.Credentials

            ''' <summary>
            ''' The URL is queued before throwing, so each tile address is kept even though its
            ''' download fails at once.
            ''' </summary>
            Public Function GetProxy(destination As Uri) As Uri Implements IWebProxy.GetProxy
                Asked.Enqueue(destination.AbsoluteUri)
                Throw New WebException("No network in the tests.")
            End Function

            ''' <summary>
            ''' Returning False routes every request through GetProxy, so none escape being
            ''' recorded.
            ''' </summary>
            Public Function IsBypassed(host As Uri) As Boolean Implements IWebProxy.IsBypassed
                Return False
            End Function
        End Class

        <Fact>
        Public Sub AddressSearchListsThePlacesOfTheReplyAndAsksForAQuery()
            ' The service's address is fixed, so the dialog's HttpClient is swapped for one whose
            ' handler answers with a reply in the service's JSON format.
            Dim service As New SearchService(
                "[{""place_id"":1,""lat"":""42.3554"",""lon"":""-71.0605"",""display_name"":""Boston, Suffolk County, Massachusetts, United States"",""type"":""city"",""boundingbox"":[""42.2279"",""42.3969"",""-71.1912"",""-70.8044""]}," &
                "{""place_id"":2,""lat"":""52.9789"",""lon"":""-0.0266"",""display_name"":""Boston, Lincolnshire, England, United Kingdom"",""type"":""town"",""boundingbox"":[""52.95"",""53.01"",""-0.07"",""0.01""]}]")
            ' A fresh Main is used, so disposing it in Finally leaves the shared default window
            ' untouched.
            Dim mainForm As New Main()
            ' While this stays Nothing, the callback has not yet done its first round of clicks;
            ' it doubles as the phase marker.
            Dim emptyQueryStatus As String = Nothing
            Dim listed As List(Of String) = Nothing
            Dim status As String = Nothing
            Try
                ' The callback returns False until the results have arrived, so it must be offered
                ' the dialog again. It finishes by closing the dialog and returning True.
                FormsTests.WithDialogs(
                    Function(form)
                        Dim dialog = TryCast(form, AddressSearchForm)
                        If dialog Is Nothing Then Return False
                        If emptyQueryStatus Is Nothing Then
                            ' The box still holds its placeholder text.
                            dialog.btnSearch.PerformClick()
                            emptyQueryStatus = dialog.lblStatus.Text
                            ' The client lives in a private instance field. The old one is
                            ' disposed before the replacement is stored so it is not left open.
                            Dim http As FieldInfo = GetType(AddressSearchForm).GetField("_http", Flags)
                            CType(http.GetValue(dialog), HttpClient).Dispose()
                            http.SetValue(dialog, New HttpClient(service))
                            dialog.txtAddress.Text = "Boston"
                            ' The second search runs against the swapped client and returns False,
                            ' since the list is filled only after the reply is handled.
                            dialog.btnSearch.PerformClick()
                            Return False
                        End If
                        ' An empty list means the reply has not been processed yet, so the
                        ' callback waits for another turn.
                        If dialog.lstResults.Items.Count = 0 Then Return False
                        ' Each list item's ToString is compared, which must be the reply's
                        ' display_name in the reply's order.
                        listed = dialog.lstResults.Items.Cast(Of Object)().Select(Function(item) item.ToString()).ToList()
                        status = dialog.lblStatus.Text
                        dialog.Close()
                        Return True
                    End Function,
                    Sub() mainForm.AddressSearchToolStripMenuItem.PerformClick())

                Assert.Equal("Please enter an address to search.", emptyQueryStatus)
                ' Only the start of the URL is pinned, up to the query value, so anything after
                ' "Boston" is not checked.
                Assert.StartsWith("https://nominatim.openstreetmap.org/search?format=json&limit=8&q=Boston", service.Asked.AbsoluteUri)
                Assert.Equal({"Boston, Suffolk County, Massachusetts, United States", "Boston, Lincolnshire, England, United Kingdom"}, listed)
                Assert.Equal("2 result(s) found.", status)
            Finally
                ' Disposed in Finally so a failed assertion does not leave the window alive.
                mainForm.Dispose()
            End Try
        End Sub

        <Fact>
        Public Sub ProviderChosenInOptionsIsTheMapsAndItsTilesCarryTheKey()
            ' The Carto providers join the list when the map loads (MapControl1_Load).
            Dim settings As PinPointSettings = PinPointSettings.Default
            ' The dialog is filled with a callsign, a key and a provider, so those three settings
            ' are kept and written back in Finally.
            Dim saved As Object() = {settings.mapProvider, settings.mapCartoApiKey, settings.aprsMyCallsign}
            ' The default instance's map is the one the OK button is expected to change, as the
            ' assertion below checks.
            Dim map As GMapControl = PinPointForms.Forms.Main.MapControl1
            Dim savedProvider As GMapProvider = map.MapProvider
            ' The provider is added only if absent, and the flag records that, so Finally removes
            ' only what this test added.
            Dim addedProvider As Boolean = Not GMapProviders.List.Contains(CartoPositronProvider.Instance)
            If addedProvider Then GMapProviders.List.Add(CartoPositronProvider.Instance)
            ' Saved before the recording proxy replaces it during painting.
            Dim savedProxy As IWebProxy = WebRequest.DefaultWebProxy
            Dim proxy As New RecordingProxy()
            Try
                ' Using disposes the Options form once OK has been clicked.
                Using dialog As New Global.PinPoint.Options()
                    FormsTests.WithDialogs(Function(form) False,
                        Sub()
                            dialog.Show()
                            dialog.CallsignTextbox.Text = "K1ABC-7"
                            dialog.CartoAPIKeyTextBox.Text = "carto-test-key"
                            dialog.MapProviderComboBox.SelectedItem = CartoPositronProvider.Instance
                            dialog.OptionsOKButton.PerformClick()
                        End Sub)
                End Using
                ' Reference identity is required: the map must hold the same provider instance
                ' that was selected.
                Assert.Same(CartoPositronProvider.Instance, map.MapProvider)

                ' Painting the map asks its tile threads for the tiles in view.
                WebRequest.DefaultWebProxy = proxy
                Using picture As New Bitmap(map.Width, map.Height)
                    ' Drawing paints the map, and the tiles it needs are fetched on background
                    ' threads, so the queue fills later.
                    map.DrawToBitmap(picture, New Rectangle(0, 0, picture.Width, picture.Height))
                End Using
                ' Polls every 20 ms for up to 5 seconds. If nothing arrives, FirstOrDefault gives
                ' Nothing and the pattern match fails.
                Dim deadline As Date = Date.Now.AddSeconds(5)
                While proxy.Asked.IsEmpty AndAlso Date.Now < deadline
                    Thread.Sleep(20)
                End While
                Dim tile As String = proxy.Asked.FirstOrDefault()
                ' The pattern requires a subdomain from a to d, a zoom/x/y path and a key query
                ' exactly equal to the text typed into the dialog.
                Assert.Matches("^https://[a-d]\.basemaps\.cartocdn\.com/light_all/\d+/\d+/\d+\.png\?key=carto-test-key$", tile)
            Finally
                ' The tile thread asks for the rest of the view before the proxy is put back.
                Dim asked As Integer = -1
                ' Waits until the count stays the same across a 300 ms sleep, and the -1 start
                ' forces at least one sleep even with no requests. For example, counts 3, then 7,
                ' then 7 end the loop on the third check.
                While asked <> proxy.Asked.Count
                    asked = proxy.Asked.Count
                    Thread.Sleep(300)
                End While
                ' The proxy is put back only once requests have stopped, so late tile requests do
                ' not reach the network.
                WebRequest.DefaultWebProxy = savedProxy
                settings.mapProvider = saved(0)
                settings.mapCartoApiKey = saved(1)
                settings.aprsMyCallsign = saved(2)
                ' Saving writes the restored values back, since the OK button may have persisted
                ' the test's ones.
                settings.Save()
                map.MapProvider = savedProvider
                If addedProvider Then GMapProviders.List.Remove(CartoPositronProvider.Instance)
            End Try
        End Sub

        <Fact>
        Public Sub StationMenuGivesDistanceAndBearingAndQrzOpensTheCallWithoutSsid()
            ' The URL the program opens reaches xdg-open (through the shim scripts/test.sh preloads,
            ' as a desktop would), so an xdg-open first on PATH records the URL.
            Dim folder As String = Path.Combine(Path.GetTempPath(), "browser-" & Guid.NewGuid().ToString("N"))
            Dim opened As String = Path.Combine(folder, "opened")
            Dim browser As String = Path.Combine(folder, "xdg-open")
            Directory.CreateDirectory(folder)
            ' The script writes its first argument to the opened file. Lines end with vbLf only,
            ' because a shell would read a carriage return as part of the command.
            System.IO.File.WriteAllText(browser, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & opened & """" & vbLf)
            ' Waits for chmod to finish so the script is executable before the menu can run it.
            Process.Start("chmod", "+x """ & browser & """").WaitForExit()
            Dim savedPath As String = Environment.GetEnvironmentVariable("PATH")
            ' These shared fields are changed below and restored in Finally.
            Dim saved As Object() = {Main._myLatitude, Main._myLongitude, Main._myAltitude, Main._metric}
            ' The marker sits at the same position stored in the station's report.
            Dim marker As New MapIcon(New PointLatLng(49.058333, -72.029167), "/", "-", "K1ABC-9", 0)
            ' The station is keyed by its callsign in the shared collection, and Finally removes
            ' it by that same key.
            Main.stations.Add(New Main.Report With {.callsign = "K1ABC-9", .symbol = marker, .latitude = 49.058333, .longitude = -72.029167,
                                                    .lastHeard = Date.Now, .source = Main.dataSource.RF}, "K1ABC-9")
            Dim mainForm As New Main()
            ' The menu's Closed handler posts to the main window, which is shown (has a handle) in use.
            Dim handle As IntPtr = mainForm.Handle
            Try
                ' Prepending the folder makes its xdg-open the first one found on PATH.
                Environment.SetEnvironmentVariable("PATH", folder & ":" & savedPath)
                Main._myLatitude = 48.5
                Main._myLongitude = -72.8
                Main._myAltitude = 0
                Main._metric = False
                ' The marker's runtime type, MapIcon, together with MouseEventArgs, selects the
                ' marker-click overload.
                Invoke(mainForm, "MapControl1_OnMarkerClick", marker, LeftClickAt(10, 10))
                Assert.Equal("K1ABC-9", mainForm.ContextMenuStrip1.Items(0).Text)
                ' From 48.5 N 72.8 W to 49.058333 N 72.029167 W is about 62 km north and 56 km
                ' east, which gives 84 km. That is 52.15 miles on a bearing of 42°, in the NE
                ' sector. Contains is used because the item may carry more text.
                Assert.Contains("52.15 mi  @  042°  NE", mainForm.ContextMenuStrip1.Items(1).Text)

                ' The station is K1ABC-9, but the expected URL drops the -9 suffix.
                mainForm.QRZCallSignLookupToolStripMenuItem.PerformClick()
                ' The browser is started as a separate process, so the file is polled for up to 5
                ' seconds.
                Dim deadline As Date = Date.Now.AddSeconds(5)
                While Not System.IO.File.Exists(opened) AndAlso Date.Now < deadline
                    Thread.Sleep(20)
                End While
                Assert.True(System.IO.File.Exists(opened), "http://www.qrz.com/db/K1ABC was not opened")
                ' Trim removes the newline that echo appends.
                Assert.Equal("http://www.qrz.com/db/K1ABC", System.IO.File.ReadAllText(opened).Trim())
            Finally
                Environment.SetEnvironmentVariable("PATH", savedPath)
                Main._myLatitude = saved(0)
                Main._myLongitude = saved(1)
                Main._myAltitude = saved(2)
                Main._metric = saved(3)
                Main.stations.Remove("K1ABC-9")
                marker.Dispose()
                mainForm.Dispose()
                ' A recursive delete removes both the script and the opened file.
                Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub ClearStationsLeavesOnlyMyMarkerAndEmptiesLastHeardPositions()
            ' The station is heard as the receive path hears it, set up as MapControl1_Load does.
            Dim settings As PinPointSettings = PinPointSettings.Default
            ' These values are changed by the test or emptied by clearing, so they are copied
            ' first.
            Dim savedShowMyPosition As Boolean = settings.mapShowMyPosition
            Dim savedStations As Collection = Main.stations
            Dim savedOverlay As GMapOverlay = Main.iconOverlay
            Dim tree As TreeView = PinPointForms.Forms.LastHeard.TreeView1
            ' Both sections are found by key anywhere in the tree. Index 0 takes the first match
            ' and throws if a section is missing.
            Dim sections As TreeNode() = {"REP:POS", "TCP:POS"}.Select(Function(key) tree.Nodes.Find(key, True)(0)).ToArray()
            ' The child nodes are copied into arrays because clearing removes them from the tree.
            Dim savedNodes As TreeNode()() = sections.Select(Function(section) section.Nodes.Cast(Of TreeNode)().ToArray()).ToArray()
            Dim mainForm As New Main()
            Try
                ' With my position shown, the clear must keep exactly the marker tagged mypos.
                settings.mapShowMyPosition = True
                ' A fresh collection keeps the real shared station list out of the clear.
                Main.stations = New Collection()
                ReceivePathTests.PrepareReceivePath(mainForm)
                ' 4903.50N is 49°03.50′, or 49.058333, and 07201.75W is 72°01.75′ west, or
                ' -72.029167.
                mainForm.processSerialDataWorker("K1ABC-9>APRS,WIDE1-1:!4903.50N/07201.75W-Home")
                Assert.True(Main.stations.Contains("K1ABC-9"))
                ' Tree cache keys join the section key and the callsign.
                Assert.True(mainForm._treeNodeCache.ContainsKey("REP:POS:K1ABC-9"))

                mainForm.ClearStationsToolStripMenuItem.PerformClick()

                ' Assert.Single both checks that exactly one marker is left and returns it for the
                ' tag check.
                Assert.Equal("mypos", Assert.Single(Main.iconOverlay.Markers).Tag)
                Assert.Equal(0, Main.stations.Count)
                Assert.All(sections, Sub(section) Assert.Empty(section.Nodes))
                Assert.DoesNotContain("REP:POS:K1ABC-9", mainForm._treeNodeCache.Keys)
            Finally
                settings.mapShowMyPosition = savedShowMyPosition
                Main.stations = savedStations
                Main.iconOverlay = savedOverlay
                ' Each section is emptied before the saved nodes are re-added, so nothing is
                ' duplicated.
                For i As Integer = 0 To sections.Length - 1
                    sections(i).Nodes.Clear()
                    sections(i).Nodes.AddRange(savedNodes(i))
                Next
                mainForm.Dispose()
            End Try
        End Sub

        <Fact>
        Public Sub AddedWaypointIsOnTheMapWithItsNameAndIcon()
            ' The dialog's shared icon choice carries over, so it is put back afterwards.
            Dim mainForm As Main = PinPointForms.Forms.Main
            ' The icon choice is held in private shared fields of waypointEdit, which need static
            ' flags.
            Dim tableField As FieldInfo = GetType(waypointEdit).GetField("symbolTable", BindingFlags.NonPublic Or BindingFlags.Static)
            Dim codeField As FieldInfo = GetType(waypointEdit).GetField("symbolID", BindingFlags.NonPublic Or BindingFlags.Static)
            ' Saves the values that adding a waypoint can change: icon table and code, waypoint
            ' counter, routes overlay and the content flag.
            Dim saved As Object() = {tableField.GetValue(Nothing), codeField.GetValue(Nothing), Main._GPXwaypointCounter, Main.routesOverlay,
                                     GetType(Main).GetField("_isMapContentChanged", Flags).GetValue(mainForm)}
            Dim chosenIcon As String = Nothing
            Try
                ' A fresh overlay makes the new waypoint its only marker.
                Main.routesOverlay = New GMapOverlay("routesOverlay")
                ' The waypoint is placed at the stored mouse position, which the last assertion
                ' checks.
                Main._mouseLatitude = 49.25
                Main._mouseLongitude = -72.5
                FormsTests.WithDialogs(Function(form)
                                           Dim dialog = TryCast(form, waypointEdit)
                                           If dialog Is Nothing Then Return False
                                           dialog.TextBox1.Text = "Summit"
                                           ' The icon is stepped once and then read back from the
                                           ' dialog, so the test does not depend on which icon
                                           ' comes next.
                                           dialog.rightIconButton.PerformClick()
                                           chosenIcon = dialog.TextBox6.Text
                                           ' Button1 confirms the dialog, which adds the waypoint.
                                           dialog.Button1.PerformClick()
                                           Return True
                                       End Function,
                                       Sub() mainForm.AddWaypointToolStripMenuItem.PerformClick())

                Dim waypoint As MapIcon = Assert.IsType(Of MapIcon)(Assert.Single(Main.routesOverlay.Markers))
                Assert.Equal("Summit", waypoint.ToolTipText)
                ' The shown icon text is the symbol table followed by the symbol code.
                Assert.Equal(chosenIcon, waypoint.SymbolTable & waypoint.SymbolCode)
                Assert.Equal(New PointLatLng(49.25, -72.5), waypoint.Position)
            Finally
                tableField.SetValue(Nothing, saved(0))
                codeField.SetValue(Nothing, saved(1))
                Main._GPXwaypointCounter = saved(2)
                Main.routesOverlay = saved(3)
                GetType(Main).GetField("_isMapContentChanged", Flags).SetValue(mainForm, saved(4))
            End Try
        End Sub

        <Fact>
        Public Sub DrawnPointsMakeANamedTrackAndMeasureShowsTheGreatCircleDistance()
            ' The map context items "Start Drawing Track" and "Measure Distance" (added by
            ' MapControl1_Load) run these handlers; clicks and moves reach the map's handlers.
            Dim savedOverlay As GMapOverlay = Main.routesOverlay
            Dim saved As Object() = {Main._mouseLatitude, Main._mouseLongitude, Main._metric}
            Dim mainForm As New Main()
            Dim map As GMapControl = mainForm.MapControl1
            Try
                Main.routesOverlay = New GMapOverlay("routesOverlay")
                Main._metric = False
                ' MaxZoom is raised before Zoom so that 16 falls within the allowed range.
                map.MaxZoom = 18
                map.Zoom = 16
                map.Position = New PointLatLng(49.5, -71.5)
                ' The stored mouse position becomes the first point of the drawn track.
                Main._mouseLatitude = 49
                Main._mouseLongitude = -72
                Invoke(mainForm, "StartDrawingTrack_Click", Nothing, EventArgs.Empty)
                ' Two clicks add two points, and a double-click at the second spot ends the track
                ' without adding a third.
                Invoke(mainForm, "MapControl1_Click", Nothing, LeftClickAt(100, 100))
                Invoke(mainForm, "MapControl1_Click", Nothing, LeftClickAt(200, 150))
                Invoke(mainForm, "MapControl1_DoubleClick", Nothing, LeftClickAt(200, 150))

                Dim track As GMapRoute = Assert.Single(Main.routesOverlay.Routes)
                ' The name's number is 1 because the overlay starts empty.
                Assert.Equal("Drawn Track 1", track.Name)
                ' The expected points come from the map's own pixel conversion, so the check does
                ' not rely on projection arithmetic.
                Assert.Equal({New PointLatLng(49, -72), map.FromLocalToLatLng(100, 100), map.FromLocalToLatLng(200, 150)}, track.Points)

                ' From 49 N 72 W to 50 N 71 W is 82.38 miles on the great circle.
                Invoke(mainForm, "MeasureDistance_Click", Nothing, EventArgs.Empty)
                ' One degree of latitude is about 111.2 km, and one of longitude at 49.5° is about
                ' 72.2 km. Together these give about 132.6 km, or 82.38 miles.
                Dim target As GPoint = map.FromLatLngToLocal(New PointLatLng(50, -71))
                ' A move with no button pressed only updates the measured text.
                Invoke(mainForm, "MapControl1_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, CInt(target.X), CInt(target.Y), 0))
                Assert.Equal("82.38 mi", GetType(Main).GetField("_measureDistanceText", Flags).GetValue(mainForm))
                ' Clicking ends the measurement, and the single track must remain the only route.
                Invoke(mainForm, "MapControl1_Click", Nothing, LeftClickAt(CInt(target.X), CInt(target.Y)))
                Assert.Equal({track}, Main.routesOverlay.Routes)
            Finally
                Main.routesOverlay = savedOverlay
                Main._mouseLatitude = saved(0)
                Main._mouseLongitude = saved(1)
                Main._metric = saved(2)
                mainForm.Dispose()
            End Try
        End Sub

        <Fact>
        Public Sub ScaleBarAtZoom10AndLatitude45Shows10KmOver93Pixels()
            ' MapControl1_Load adds DrawMapScale to the map's Paint event. 150 px at zoom 10 and
            ' latitude 45 span 16.2 km, so the bar shows 10 km: 150 * 10 / 16.2 = 93 px from x = 14.
            Dim settings As PinPointSettings = PinPointSettings.Default
            Dim savedShowScale As Boolean = settings.mapShowScale
            Dim savedMetric As Boolean = Main._metric
            Dim mainForm As New Main()
            Dim map As GMapControl = mainForm.MapControl1
            Try
                ' Starting from False makes the menu click toggle the scale on.
                settings.mapShowScale = False
                Main._metric = True
                map.MaxZoom = 18
                map.Zoom = 10
                map.Position = New PointLatLng(45, 0)
                ' The handler is attached by name because this new window has not run its Load.
                ' Without it, the paint would draw no bar.
                AddHandler map.Paint, CType([Delegate].CreateDelegate(GetType(PaintEventHandler), mainForm, "DrawMapScale"), PaintEventHandler)
                mainForm.MapScaleToolStripMenuItem.PerformClick()
                Assert.True(settings.mapShowScale)

                Using picture As New Bitmap(map.Width, map.Height)
                    map.DrawToBitmap(picture, New Rectangle(0, 0, picture.Width, picture.Height))
                    ' The bar is a white line 23 px above the bottom, between two ticks.
                    Dim barRow As Integer = picture.Height - 23
                    ' The first 300 columns of the bar's row are scanned for pure white.
                    Dim white As List(Of Integer) = Enumerable.Range(0, 300).Where(Function(x) picture.GetPixel(x, barRow).ToArgb() = Color.White.ToArgb()).ToList()
                    Assert.InRange(white.Min(), 13, 14)
                    ' The bar's end may be off by one pixel from 14 + 93 − 1 because of rounding.
                    Assert.InRange(white.Max(), 14 + 93 - 1, 14 + 93 + 1)
                End Using
            Finally
                settings.mapShowScale = savedShowScale
                ' Saving writes the restored flag back, since the menu may have persisted the
                ' change.
                settings.Save()
                Main._metric = savedMetric
                mainForm.Dispose()
            End Try
        End Sub

        <Fact>
        Public Sub SaveMapAsImageWritesAPngOfTheMap()
            ' The save dialog is answered with a file name and Save.
            Dim folder As String = Path.Combine(Path.GetTempPath(), "mapimage-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(folder)
            ' The folder is unique per run and is deleted together with the image in Finally.
            Dim file As String = Path.Combine(folder, "map.png")
            Dim mainForm As New Main()
            Try
                FormsTests.WithDialogs(Function(form)
                                           ' Only the save dialog, identified by its title, is
                                           ' handled.
                                           If form.Text <> "Save an Image File" Then Return False
                                           ' The editable file-name box is the plain ComboBox that
                                           ' is not a DropDownList, which rules out the file-type
                                           ' list. Single throws unless exactly one matches.
                                           form.Controls.OfType(Of ComboBox)().Single(Function(box) box.GetType() Is GetType(ComboBox) AndAlso box.DropDownStyle <> ComboBoxStyle.DropDownList).Text = file
                                           form.Controls.OfType(Of Button)().Single(Function(button) button.Text = "Save").PerformClick()
                                           Return True
                                       End Function,
                                       Sub() mainForm.SaveCurrentMapAsImageToolStripMenuItem.PerformClick())

                ' Using releases the file before the folder is deleted.
                Using picture As New Bitmap(file)
                    Assert.Equal(ImageFormat.Png.Guid, picture.RawFormat.Guid)
                    ' The saved picture must match the map control's size exactly.
                    Assert.Equal(mainForm.MapControl1.Size, picture.Size)
                    ' No tiles here: the map paints its empty-tile colour.
                    Assert.Equal(mainForm.MapControl1.EmptyTileColor.ToArgb(), picture.GetPixel(0, 0).ToArgb())
                End Using
            Finally
                mainForm.Dispose()
                Directory.Delete(folder, True)
            End Try
        End Sub
    End Class
End Namespace
