Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Windows.Forms
Imports GMap.NET.WindowsForms
Imports PinPointForms = PinPoint.My.MyProject
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    ''' <summary>
    ''' The map-file jobs, driven through Main's menus and the Options dialog: a timer ticking in each
    ''' dialog's message loop picks the file, answers the question or reads what is shown.
    ''' </summary>
    <Collection("Main window")>
    Public Class GisTests
        ''' <summary>
        ''' These flags serve both Main's private members and the private fields of Mono's dialog
        ''' forms.
        ''' </summary>
        Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

        ' A KMZ's or GeoJSON file's point, line and polygon land on the map and are counted;
        ' a KMZ that is no zip, or a GeoJSON file that is no JSON, gives its error.
        <Theory>
        <InlineData("KMZ/KML", "KMZ Import Error|Error loading KMZ/KML file:")>
        <InlineData("GeoJSON", "GeoJSON Import Error|The file does not contain valid JSON:")>
        Public Sub ImportPutsPointLineAndPolygonOnTheMapAndABrokenFileGivesItsMessage(kind As String, brokenMessage As String)
            ' Each run gets a fresh temporary folder, and the Finally block deletes it with
            ' everything written there.
            Dim folder As String = NewFolder()
            Dim isKmz As Boolean = kind = "KMZ/KML"
            Dim good As String = Path.Combine(folder, If(isKmz, "area.kmz", "area.geojson"))
            Dim broken As String = Path.Combine(folder, If(isKmz, "broken.kmz", "broken.geojson"))
            If isKmz Then
                ' A KMZ is a zip with the KML in an entry. The nested Using closes the writer and
                ' then the archive, so the zip is complete on disk before the import opens it.
                Using zip As New ZipArchive(File.Create(good), ZipArchiveMode.Create),
                      writer As New StreamWriter(zip.CreateEntry("doc.kml").Open())
                    ' One placemark per geometry kind gives each count of 1; the line and the
                    ' polygon share the style s.
                    writer.Write("<kml xmlns=""http://www.opengis.net/kml/2.2""><Document>" &
                                 "<Style id=""s""><LineStyle><color>ff0000ff</color><width>3</width></LineStyle><PolyStyle><color>800000ff</color></PolyStyle></Style>" &
                                 "<Placemark><name>Summit</name><Point><coordinates>-72.0,49.0,0</coordinates></Point></Placemark>" &
                                 "<Placemark><name>Trail</name><styleUrl>#s</styleUrl><LineString><coordinates>-72.0,49.0 -72.1,49.1</coordinates></LineString></Placemark>" &
                                 "<Placemark><name>Lake</name><styleUrl>#s</styleUrl><Polygon><outerBoundaryIs><LinearRing><coordinates>-72,49 -72.1,49 -72.1,49.1 -72,49</coordinates></LinearRing></outerBoundaryIs></Polygon></Placemark>" &
                                 "</Document></kml>")
                End Using
                ' This is plain text, so opening it as a zip fails.
                File.WriteAllText(broken, "not a zip archive")
            Else
                ' These are the same three features as the KML, with names in properties and
                ' stroke and fill colours on the line and polygon.
                File.WriteAllText(good, "{""type"":""FeatureCollection"",""features"":[" &
                                  "{""type"":""Feature"",""properties"":{""name"":""Summit""},""geometry"":{""type"":""Point"",""coordinates"":[-72.0,49.0]}}," &
                                  "{""type"":""Feature"",""properties"":{""name"":""Trail"",""stroke"":""#ff0000""},""geometry"":{""type"":""LineString"",""coordinates"":[[-72.0,49.0],[-72.1,49.1]]}}," &
                                  "{""type"":""Feature"",""properties"":{""name"":""Lake"",""stroke"":""#0000ff"",""fill"":""#0000ff""},""geometry"":{""type"":""Polygon"",""coordinates"":[[[-72,49],[-72.1,49],[-72.1,49.1],[-72,49]]]}}]}")
                ' The file is cut off right after the array opens, so JSON parsing fails.
                File.WriteAllText(broken, "{""type"":""FeatureCollection"",""features"":[")
            End If
            Dim menuItem As ToolStripMenuItem = If(isKmz, PinPointForms.Forms.Main.ImportKMZFileToolStripMenuItem, PinPointForms.Forms.Main.ImportGeoJSONFileToolStripMenuItem)
            ' The constructor puts an empty routes overlay in place, so the assertions below see
            ' only this import.
            Dim state As New MapState()
            Try
                Dim summary As String = ImportThroughMenu(menuItem, good)

                ' The caption is the kind followed by "Imported", for example "GeoJSON
                ' Imported|...".
                Assert.StartsWith(kind & " Imported|", summary)
                ' The spacing after each label is matched exactly, so the summary's column layout
                ' is part of what is checked.
                Assert.Contains("Points:   1", summary)
                Assert.Contains("Lines:    1", summary)
                Assert.Contains("Polygons: 1", summary)
                ' Points land as markers, identified by their tooltip; the line and the polygon
                ' must be the only route and the only polygon on the overlay.
                Assert.Contains("Summit", Main.routesOverlay.Markers.Select(Function(marker) marker.ToolTipText))
                Assert.Equal({"Trail"}, Main.routesOverlay.Routes.Select(Function(route) route.Name))
                Assert.Equal({"Lake"}, Main.routesOverlay.Polygons.Select(Function(polygon) polygon.Name))

                ' The broken file goes through the same menu and must produce the expected caption
                ' and text.
                Assert.StartsWith(brokenMessage, ImportThroughMenu(menuItem, broken))
                ' A failed import leaves no registry entry.
                Assert.Null(GisImportRegistry.FindByPath(broken))
            Finally
                ' The registry outlives the test, so the good file's entry is taken out before the
                ' overlay is restored and the folder deleted.
                GisImportRegistry.Remove(GisImportRegistry.FindByPath(good))
                state.Restore()
                Directory.Delete(folder, True)
            End Try
        End Sub

        ' With a GPX import on the map, File > Export, "Export My Additions", GPX writes the waypoint the user placed and nothing imported.
        <Fact>
        Public Sub ExportOfMyAdditionsToGpxWritesTheDrawnWaypointAndNoImportedItem()
            Dim folder As String = NewFolder()
            Dim imported As String = Path.Combine(folder, "walk.gpx")
            File.WriteAllText(imported, "<gpx version=""1.1"" creator=""test"" xmlns=""http://www.topografix.com/GPX/1/1""><wpt lat=""49.0"" lon=""-72.0""><name>Cairn</name></wpt>" &
                              "<trk><name>Walk</name><trkseg><trkpt lat=""49.0"" lon=""-72.0""/><trkpt lat=""49.1"" lon=""-72.1""/></trkseg></trk></gpx>")
            Dim exported As String = Path.Combine(folder, "mine.gpx")
            Dim mainForm As Main = PinPointForms.Forms.Main
            Dim state As New MapState()
            ' The private static list of exported files is reached by reflection, and ToList keeps
            ' a copy of its contents so Finally can put them back.
            Dim exportedFiles = CType(GetType(GisImportStartupService).GetField("_exportedFiles", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), List(Of GisImportStartupService.Entry))
            Dim savedExportedFiles As List(Of GisImportStartupService.Entry) = exportedFiles.ToList()
            Try
                PinPointSettings.Default.importReloadAtStart = True
                ' The GPX import is called directly on the private method, which brings in the
                ' imported waypoint Cairn and the track Walk.
                GetType(Main).GetMethod("ImportGpxFile", Flags).Invoke(mainForm, {imported, True, Nothing})
                ' Camp is the one item the user places by hand.
                AddWaypoint("Camp")

                ' Each dialog is handled as it opens: the scope form gets its button pressed, and
                ' any other form is tried as the save dialog.
                FormsTests.WithDialogs(Function(form)
                                           ' AnswerFileDialog returns False for forms it does not
                                           ' recognise, which leaves them unhandled.
                                           If TypeOf form IsNot ExportScopeForm Then Return AnswerFileDialog(form, exported)
                                           Buttons(form).Single(Function(button) button.Text = "Export My Additions").PerformClick()
                                           Return True
                                       End Function,
                                       Sub() mainForm.ExportTracksWaypointsToolStripMenuItem.PerformClick())

                Dim written As String = File.ReadAllText(exported)
                ' Only the hand-placed waypoint may appear; the imported waypoint and track names
                ' must both be missing.
                Assert.Contains("<name>Camp</name>", written)
                Assert.DoesNotContain("Cairn", written)
                Assert.DoesNotContain("Walk", written)
            Finally
                GisImportRegistry.Remove(GisImportRegistry.FindByPath(imported))
                ' Clear and AddRange restore the list in place, dropping whatever this export
                ' added.
                exportedFiles.Clear()
                exportedFiles.AddRange(savedExportedFiles)
                state.Restore()
                Directory.Delete(folder, True)
            End Try
        End Sub

        ' File > Import Map Cache adds the file's tiles to the tile cache; Options > Purge deletes every one of them.
        <Fact>
        Public Sub TilesOfAnImportedMapCacheAreAllDeletedByPurge()
            Dim folder As String = NewFolder()
            Dim cacheFile As String = Path.Combine(folder, "area.gmdb")
            ' A cache export as the map control built here (stubs/GMap.NET) reads it: a header line, then "key ticks base64" per tile.
            File.WriteAllText(cacheFile, "GMAP.NET-STAND-IN-TILES 1" & vbLf & "tile/3/1/2 " & Date.Now.Ticks & " AQID" & vbLf & "tile/3/2/2 " & Date.Now.Ticks & " BAUG" & vbLf)
            Dim mainForm As Main = PinPointForms.Forms.Main
            ' The cache location is saved so Finally can point the map back to it.
            Dim savedCacheLocation As String = mainForm.MapControl1.CacheLocation
            Try
                ' The cache goes into the test folder, so the purge touches only the two imported
                ' tiles.
                mainForm.MapControl1.CacheLocation = Path.Combine(folder, "cache")
                ' Only the file dialog is answered here.
                FormsTests.WithDialogs(Function(form) AnswerFileDialog(form, cacheFile), Sub() mainForm.ImportMapCacheToolStripMenuItem.PerformClick())

                Using options As New Options()
                    ' The Options form is shown on its cache tab before the size is read from its
                    ' text box.
                    options.Show()
                    options.TabControl1.SelectedTab = options.TabPage4
                    ' This is the size before the purge, compared with the size after it.
                    Dim sizeBeforePurge As Double = Double.Parse(options.cacheSizeTextBox.Text)
                    ' This stays Nothing until the report box has been read, which is what the
                    ' wait loop below watches.
                    Dim result As String = Nothing
                    ' The purge is asked for, runs on a worker and reports in a message box of its own.
                    FormsTests.WithDialogs(Function(form)
                                               ' The confirmation box is answered Yes.
                                               If form.Text = "Purge Map Cache" Then
                                                   Buttons(form).Single(Function(button) button.Text = "Yes").PerformClick()
                                                   Return True
                                               End If
                                               ' Forms with neither caption are left alone.
                                               If form.Text <> "Purge Cache" Then Return False
                                               ' The report is captured as caption|text and the box
                                               ' is closed.
                                               result = Shown(form)
                                               form.Close()
                                               Return True
                                           End Function,
                                           Sub()
                                    ' The click returns before the worker has finished, so the
                                    ' loop pumps messages with DoEvents until the report arrives
                                    ' or 10 s pass. On timeout, result stays Nothing and the
                                    ' assertion below fails.
                                    options.btnPurgeCache.PerformClick()
                                    Dim deadline As Date = Date.Now.AddSeconds(10)
                                    Do While result Is Nothing AndAlso Date.Now < deadline
                                        Application.DoEvents()
                                        Threading.Thread.Sleep(20)
                                    Loop
                                End Sub)

                    ' Both tiles of the imported file are counted.
                    Assert.Contains("Map cache purged. 2 tile(s) deleted.", result)
                    ' The shown size has to drop below the one read before the purge.
                    Assert.True(Double.Parse(options.cacheSizeTextBox.Text) < sizeBeforePurge)
                End Using
            Finally
                mainForm.MapControl1.CacheLocation = savedCacheLocation
                Directory.Delete(folder, True)
            End Try
        End Sub

        ' Right after an export nothing is new and Exit asks nothing; a waypoint added after that export brings the export question.
        <Fact>
        Public Sub ExitAsksToExportAWaypointAddedAfterTheLastExportAndNothingWhenNothingIsNew()
            Dim folder As String = NewFolder()
            Dim exported As String = Path.Combine(folder, "map.gpx")
            Dim mainForm As Main = PinPointForms.Forms.Main
            ' The exit check is reached by reflection; its Boolean result says whether exiting may
            ' go on.
            Dim confirmExit As MethodInfo = GetType(Main).GetMethod("ConfirmExitWithUnexportedDrawings", Flags)
            Dim state As New MapState()
            ' This collects the text of every export question asked.
            Dim questions As New List(Of String)
            ' The question is answered Cancel, so the program stays open.
            Dim answer = Function(form As Form)
                             If TypeOf form IsNot UnexportedDrawingsForm Then Return False
                             questions.Add(String.Join(" ", FormsTests.Texts(form)))
                             form.CancelButton.PerformClick()
                             Return True
                         End Function
            Dim isExitAllowed As Boolean
            Try
                PinPointSettings.Default.importReloadAtStart = False
                AddWaypoint("Camp")
                ' Exporting right after adding Camp leaves nothing new.
                FormsTests.WithDialogs(Function(form) AnswerFileDialog(form, exported), Sub() mainForm.ExportTracksWaypointsToolStripMenuItem.PerformClick())
                Assert.True(File.Exists(exported))

                FormsTests.WithDialogs(answer, Sub() isExitAllowed = CBool(confirmExit.Invoke(mainForm, Nothing)))
                ' No question is asked and exit is allowed.
                Assert.Empty(questions)
                Assert.True(isExitAllowed)

                ' A waypoint added after the export makes the content new again.
                AddWaypoint("Spring")
                FormsTests.WithDialogs(answer, Sub() isExitAllowed = CBool(confirmExit.Invoke(mainForm, Nothing)))
                ' Assert.Single demands exactly one question, and the Cancel answer makes the
                ' check return False.
                Assert.Contains("not been exported", Assert.Single(questions))
                Assert.False(isExitAllowed)
            Finally
                state.Restore()
                Directory.Delete(folder, True)
            End Try
        End Sub

        ''' <summary>
        ''' What adding waypoints and exporting change on the default Main: a fresh routes overlay is
        ''' put in place, and Restore brings back the overlay, the waypoint counter, the changed flag
        ''' and the reload-at-start setting.
        ''' </summary>
        Private NotInheritable Class MapState
            ''' <summary>
            ''' Field initialisers run before the constructor body, so the overlay is captured
            ''' before New replaces it.
            ''' </summary>
            Private ReadOnly _overlay As GMapOverlay = Main.routesOverlay
            Private ReadOnly _counter As Integer = Main._GPXwaypointCounter
            ''' <summary>
            ''' The flag is kept as the Object that reflection returned, so Restore can write it
            ''' back exactly as it was.
            ''' </summary>
            Private ReadOnly _isChanged As Object = ChangedField.GetValue(PinPointForms.Forms.Main)
            Private ReadOnly _isReloadAtStart As Boolean = PinPointSettings.Default.importReloadAtStart

            Public Sub New()
                ' A new, empty overlay is put in place under the same name.
                Main.routesOverlay = New GMapOverlay("routesOverlay")
            End Sub

            ''' <summary>
            ''' This is Main's private changed flag, looked up through reflection on each use.
            ''' </summary>
            Private Shared ReadOnly Property ChangedField As FieldInfo
                Get
                    Return GetType(Main).GetField("_isMapContentChanged", Flags)
                End Get
            End Property

            ''' <summary>
            ''' Restore puts back all four saved values; the tests call it in Finally, so it runs
            ''' even when an assertion fails.
            ''' </summary>
            Public Sub Restore()
                Main.routesOverlay = _overlay
                Main._GPXwaypointCounter = _counter
                ChangedField.SetValue(PinPointForms.Forms.Main, _isChanged)
                PinPointSettings.Default.importReloadAtStart = _isReloadAtStart
            End Sub
        End Class

        ' Adds a waypoint as the user does: the map's "Add Waypoint" opens waypointEdit, a name is typed and OK pressed.
        Private Shared Sub AddWaypoint(name As String)
            ' Only waypointEdit is handled: the name goes into TextBox1 and Button1 confirms it.
            FormsTests.WithDialogs(Function(form)
                                       Dim dialog = TryCast(form, waypointEdit)
                                       If dialog Is Nothing Then Return False
                                       dialog.TextBox1.Text = name
                                       dialog.Button1.PerformClick()
                                       Return True
                                   End Function,
                                   Sub() PinPointForms.Forms.Main.AddWaypointToolStripMenuItem.PerformClick())
        End Sub

        ' Imports the file through the menu item and returns the message box that followed, as "caption|text".
        Private Shared Function ImportThroughMenu(menuItem As ToolStripMenuItem, file As String) As String
            ' This stays Nothing if no message box appeared.
            Dim message As String = Nothing
            FormsTests.WithDialogs(Function(form)
                                       ' The file dialog is answered first; a message box is
                                       ' captured and closed; any other form is left unhandled.
                                       If AnswerFileDialog(form, file) Then Return True
                                       If Not FormsTests.IsMessageBox(form) Then Return False
                                       message = Shown(form)
                                       form.Close()
                                       Return True
                                   End Function,
                                   Sub() menuItem.PerformClick())
            Return message
        End Function

        ''' <summary>
        ''' Mono shows an open or save dialog as a form whose owner field is the FileDialog: the file
        ''' name is typed into its name box and Open or Save pressed. False for any other form.
        ''' </summary>
        Private Shared Function AnswerFileDialog(form As Form, file As String) As Boolean
            ' Forms without an owner field, or whose owner is not a FileDialog, give Nothing and
            ' so return False.
            Dim dialog = TryCast(form.GetType().GetField("owner", Flags)?.GetValue(form), FileDialog)
            If dialog Is Nothing Then Return False
            ' The full path goes into the name box, so the dialog needs no folder navigation.
            CType(GetType(FileDialog).GetField("fileNameComboBox", Flags).GetValue(dialog), ComboBox).Text = file
            CType(GetType(FileDialog).GetField("openSaveButton", Flags).GetValue(dialog), Button).PerformClick()
            Return True
        End Function

        ' A message box as "caption|text"; Mono's MessageBoxForm keeps its text in msgbox_text.
        Private Shared Function Shown(form As Form) As String
            ' This is Nothing when the form is not Mono's message box form.
            Dim textField As FieldInfo = form.GetType().GetField("msgbox_text", Flags)
            ' As a fallback, the form's texts are joined by spaces, leaving out the first one and
            ' any empty ones.
            Return form.Text & "|" & If(textField IsNot Nothing, CStr(textField.GetValue(form)), String.Join(" ", FormsTests.Texts(form).Skip(1).Where(Function(text) text <> "")))
        End Function

        Private Shared Function Buttons(control As Control) As IEnumerable(Of Button)
            ' Buttons directly on the control come first, then those found by recursing into each
            ' child.
            Return control.Controls.OfType(Of Button)().Concat(control.Controls.Cast(Of Control)().SelectMany(Function(child) Buttons(child)))
        End Function

        Private Shared Function NewFolder() As String
            ' A new GUID in N format (32 hex digits) names a folder that no other run shares.
            Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "gis-" & Guid.NewGuid().ToString("N"))).FullName
        End Function
    End Class
End Namespace
