Imports System.IO
Imports GMap.NET.WindowsForms

''' <summary>
''' Keeps track of where PinPoint's files live - the settings-backed data files, message archive, filters,
''' map tile pictures and so on - so the user can store them in a different folder.
''' 
''' By default the data files stay in the user's Documents folder and the map tile pictures stay where
''' the mapping library puts them.
''' 
''' When a different folder is chosen the setting takes effect the next time PinPoint is started. At
''' that point the existing files are copied from the previous folder into the new one (for the map tile
''' pictures only if the user asked for it), so nothing has to be downloaded or set up again.
''' 
''' Files are only ever copied, never moved or deleted, so whatever is in the original folder stays there
''' if the user ever wants it back.
''' </summary>
Public NotInheritable Class DataLocationService

    ''' <summary>The folder, inside a map tile folder, that the map tile pictures are kept in.</summary>
    Private Const TileDatabaseFolderName As String = "TileDBv5"

    ''' <summary>The file that holds the zone/weather warning shapes the app knows about.</summary>
    Private Const ZoneCacheFileName As String = "ZoneCache.json"

    ''' <summary>The old folder (inside the user's AppData) that the zone cache file used to live in.</summary>
    Private Const ZoneCacheLegacyFolderName As String = "WeatherWarningsOverlay"

    ''' <summary>A small sample file used to find out whether PinPoint can write in a chosen folder.</summary>
    Private Const ProbeFileName As String = "PinPointWriteTest.tmp"

    ''' <summary>The data files (by name, inside the data folder) that are copied when the data folder changes.</summary>
    Private Shared ReadOnly DataFileNames As String() = {
        "PinPointMessages.json",
        "PinPointFilters.json",
        "PinPointFilterPresets.json",
        "PinPointAprsObjects.json",
        "PinPointAuthorMessages.json",
        "PinPointAdsbAircraft.json",
        "PinPointAdsbAreas.json",
        "PinPointAnsrvrGroups.json",
        "PinPointImportedFiles.json",
        "PinPointSatelliteElements.json",
        "PinPointBlocklist.json"}

    ''' <summary>Guards the list of note messages that are saved up until they can be reported back to the user.</summary>
    Private Shared ReadOnly _notesLock As New Object()

    ''' <summary>The messages about how the data and map picture folders were sorted out; emptied when reported back to the user.</summary>
    Private Shared ReadOnly _startupNotes As New List(Of StartupNote)

    ''' <summary>Holds Initialize so the data folder is only checked once, even if two threads get here at the same time.</summary>
    Private Shared ReadOnly _initLock As New Object()

    ''' <summary>True once Initialize has worked out which folder the data files live in.</summary>
    Private Shared _isInitialized As Boolean = False

    ''' <summary>True once Initialize has finished, including copying files from a previous data folder.</summary>
    Private Shared _isReady As Boolean = False

    ''' <summary>The folder holding this session's data files (chosen when the program started).</summary>
    Private Shared _dataFolder As String = String.Empty

    ''' <summary>The map cache folder that comes with the mapping library.</summary>
    Private Shared _defaultTileCacheFolder As String = String.Empty

    ''' <summary>The map cache folder this session is actually using.</summary>
    Private Shared _appliedTileCacheFolder As String = String.Empty

    ''' <summary>Holds a note message together with how it should be reported (for example, as an error or a warning).</summary>
    Private Structure StartupNote
        Public Message As String
        Public Severity As EventSeverity
    End Structure

    ''' <summary>This class is only used as a group of shared parts; it is never created.</summary>
    Private Sub New()
    End Sub

    ''' <summary>The folder PinPoint uses when nothing else has been chosen (the user's Documents folder).</summary>
    Public Shared ReadOnly Property DefaultDataFolder As String
        Get
            ' Worked out again on every read, so the Documents path is never stored and the
            ' properties below always compare against the current value.
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End Get
    End Property

    ''' <summary>The folder holding this session's data files. PinPoint must be restarted for a folder choice from the settings window to come into effect.</summary>
    Public Shared ReadOnly Property DataFolder As String
        Get
            ' The first read of this property in a session does the whole setup, including copying
            ' files from a pending previous folder and saving settings, so it can take a while.
            EnsureInitialized()
            Return _dataFolder
        End Get
    End Property

    ''' <summary>The folder selected in the settings window (the default when the user hasn't chosen another). This is the value that gets saved.</summary>
    Public Shared ReadOnly Property ChosenDataFolder As String
        Get
            ' The stored text is returned as saved, untrimmed; IsSameFolder trims both sides, so
            ' stray spaces don't make a change look pending.
            Dim chosen = My.Settings.dataFolderOverride
            Return If(String.IsNullOrWhiteSpace(chosen), DefaultDataFolder, chosen)
        End Get
    End Property

    ''' <summary>Returns the full path of a data file inside the current data folder.</summary>
    Public Shared Function GetFilePath(ByVal fileName As String) As String
        ' Reading DataFolder here means even the first file lookup of a session triggers the
        ' setup.
        Return Path.Combine(DataFolder, fileName)
    End Function

    ''' <summary>Returns the full path the zone/weather warning cache file uses for this session.</summary>
    Public Shared Function GetZoneCacheFilePath() As String
        Return GetZoneCachePathFor(DataFolder)
    End Function

    ''' <summary>Saves the folder chosen in the settings window. It takes effect the next time the program is started.</summary>
    Public Shared Sub SaveDataFolderChoice(ByVal newFolder As String)
        ' A blank entry means the default folder, so clearing the text box in the settings window
        ' returns to Documents.
        Dim resolved = If(String.IsNullOrWhiteSpace(newFolder), DefaultDataFolder, newFolder.Trim())

        ' The default is stored as an empty string rather than as a path, so an empty override
        ' always follows whatever Documents resolves to at the next start.
        If IsSameFolder(resolved, DefaultDataFolder) Then
            My.Settings.dataFolderOverride = String.Empty
        Else
            My.Settings.dataFolderOverride = resolved
        End If

        ' If the new folder is the one currently in use, there's nothing to copy - so clear any pending copy.
        If IsSameFolder(resolved, DataFolder) Then
            My.Settings.dataFolderMigrateFrom = String.Empty
        Else
            ' This only changes the in-memory settings; this method doesn't call My.Settings.Save
            ' itself.
            My.Settings.dataFolderMigrateFrom = DataFolder
        End If
    End Sub

    ''' <summary>True when the settings window shows a different data folder from the one this session is using (pending restart).</summary>
    Public Shared ReadOnly Property IsDataFolderChangePending As Boolean
        Get
            ' Compares the saved choice with the folder fixed at startup, so this stays True from
            ' the moment a new folder is saved until the next start applies it.
            Return Not IsSameFolder(ChosenDataFolder, DataFolder)
        End Get
    End Property

    ''' <summary>The map cache folder that comes with the mapping library.</summary>
    Public Shared ReadOnly Property DefaultTileCacheFolder As String
        Get
            Return _defaultTileCacheFolder
        End Get
    End Property

    ''' <summary>The map cache folder the map picture database is kept in this session.</summary>
    Public Shared ReadOnly Property TileCacheFolder As String
        Get
            Return _appliedTileCacheFolder
        End Get
    End Property

    ''' <summary>The map cache folder selected in the settings window (the default when the user hasn't chosen another). This is the value that gets saved.</summary>
    Public Shared ReadOnly Property ChosenTileCacheFolder As String
        Get
            Dim chosen = My.Settings.tileCacheFolderOverride
            ' Before ApplyTileCacheFolder has run, the default is still empty, so an unset
            ' override gives an empty string here.
            Return If(String.IsNullOrWhiteSpace(chosen), _defaultTileCacheFolder, chosen)
        End Get
    End Property

    ''' <summary>True when the settings window shows a different map cache folder from the one this session is using (pending restart).</summary>
    Public Shared ReadOnly Property IsTileCacheChangePending As Boolean
        Get
            ' Both sides come from this session's startup values plus the saved override, so this
            ' is True only after a choice differing from the applied folder is saved.
            Return Not IsSameFolder(ChosenTileCacheFolder, _appliedTileCacheFolder)
        End Get
    End Property

    ''' <summary>Works out where the map picture database should live and tells the map control, before it is started up, where to look. If another folder has been chosen in the settings window and it can't be used, the map control keeps its own folder. If the user asked for it, the map picture database that's already been built is copied to the chosen folder first so the maps don't have to be downloaded all over again.</summary>
    Public Shared Sub ApplyTileCacheFolder(ByVal mapControl As GMapControl)
        ' Nothing is recorded before this check, so a missing control leaves both tile cache
        ' fields untouched.
        If mapControl Is Nothing Then Throw New ArgumentNullException(NameOf(mapControl))

        Try
            ' Whatever actually happens below, start from the folder the map control is using.
            _defaultTileCacheFolder = mapControl.CacheLocation
            ' Setting the applied folder to the default first means that on every early return or
            ' exception, TileCacheFolder still names the folder the map control really keeps.
            _appliedTileCacheFolder = _defaultTileCacheFolder


            Dim chosen = My.Settings.tileCacheFolderOverride
            ' A blank override means the library's own folder, so that case skips validation and
            ' carries on straight to the pending copy check.
            Dim desiredFolder = If(String.IsNullOrWhiteSpace(chosen), _defaultTileCacheFolder, chosen.Trim())

            ' Only a folder other than the library's own is tested with a probe file; the default
            ' folder is trusted as the control reports it.
            If Not IsSameFolder(desiredFolder, _defaultTileCacheFolder) Then
                Dim problem = ValidateFolder(desiredFolder)

                If problem IsNot Nothing Then
                    AddStartupNote("The map picture cache folder """ & desiredFolder & """ can't be used (" & problem & "). PinPoint is using the standard map cache folder for now.", EventSeverity.Warning)
                    ' Returning here leaves tileCacheCopyFrom untouched, so the requested copy is
                    ' still pending and is tried again at a later start once the folder can be
                    ' used.
                    Return
                End If
            End If

            ' The folder can be used: copy the map picture database there (if asked for) and start looking in it.
            Dim copyFrom = My.Settings.tileCacheCopyFrom
            ' A copy can also be pending when the chosen folder is the library default, for
            ' example when moving back from a custom folder with copying turned on.
            If Not String.IsNullOrWhiteSpace(copyFrom) Then
                ' The copy runs before the control is pointed at the new folder, so the existing
                ' pictures are there when the map first reads its cache.
                If Not IsSameFolder(copyFrom, desiredFolder) Then CopyTileDatabase(copyFrom, desiredFolder)
                ' Even if there was nothing to copy, the user asked for the copy, so clear it now (whatever happens next time is fresh).
                My.Settings.tileCacheCopyFrom = String.Empty
                ' Saved straight away so the copy isn't repeated at the next start even if the
                ' program later closes without saving settings.
                My.Settings.Save()
            End If
            ' The control is only given a new CacheLocation when it differs from its own, so the
            ' default case leaves the control exactly as the library set it.
            If Not IsSameFolder(desiredFolder, _defaultTileCacheFolder) Then mapControl.CacheLocation = desiredFolder
            _appliedTileCacheFolder = desiredFolder
        Catch ex As Exception
            ' Don't let a problem here stop the rest of the program starting - the map control just keeps its own folder.
            AddStartupNote("Could not set up the map picture cache folder: " & ex.Message, EventSeverity.Error)
        End Try
    End Sub

    ''' <summary>Saves the map cache folder chosen in the settings window, and, when the user
    ''' chose to copy the existing map picture database there, records the folder it should be
    ''' copied from. Takes effect the next time the program starts.</summary>
    Public Shared Sub SaveTileCacheFolderChoice(ByVal newFolder As String, ByVal isCopyingExisting As Boolean)
        ' Relies on ApplyTileCacheFolder having run: before that, a blank entry resolves to an
        ' empty string, which matches the empty default and clears the override.
        Dim resolved = If(String.IsNullOrWhiteSpace(newFolder), _defaultTileCacheFolder, newFolder.Trim())

        If IsSameFolder(resolved, _defaultTileCacheFolder) Then
            My.Settings.tileCacheFolderOverride = String.Empty
        Else
            My.Settings.tileCacheFolderOverride = resolved
        End If

        ' If the user asked for a copy and the place being copied from is a different 
        ' one, then PinPoint should copy the map picture database there next time it is started.
        If isCopyingExisting AndAlso Not IsSameFolder(resolved, _appliedTileCacheFolder) Then

            ' Like SaveDataFolderChoice, this only changes the in-memory settings and doesn't call
            ' My.Settings.Save.
            My.Settings.tileCacheCopyFrom = _appliedTileCacheFolder
        Else
            My.Settings.tileCacheCopyFrom = String.Empty
        End If
    End Sub

    ''' <summary>Adds up all the map picture database files in the TileDBv5 folder inside the
    ''' folder given (including its subfolders), so showing how much space they take up.</summary>
    Public Shared Function GetTileDatabaseSize(ByVal cacheFolder As String) As Long
        Dim total As Long = 0

        Try
            Dim databaseFolder = Path.Combine(cacheFolder, TileDatabaseFolderName)
            ' A cache folder that has never held the database gives 0 rather than an error.
            If Not Directory.Exists(databaseFolder) Then Return 0

            ' Only .gmdb files are counted, at any depth, while CopyTileDatabase copies every file
            ' in the same folder, so the two totals can differ.
            For Each filePath In Directory.GetFiles(databaseFolder, "*.gmdb", SearchOption.AllDirectories)
                total += New FileInfo(filePath).Length
            Next
        Catch ex As Exception
            ' Showing a number isn't important enough to worry the user about.
            Log("DataLocationService.GetTileDatabaseSize failed: " & ex.Message)
        End Try

        ' On a failure part way through the loop, the sizes already added are still returned, so
        ' the figure can be lower than the real total.
        Return total
    End Function

    ''' <summary>Checks whether PinPoint can use the folder given (creating it if needed) by
    ''' writing and deleting a small test file there.
    ''' Returns nothing when everything seems fine, or a short description of what the problem seems
    ''' to be. Nothing is remembered by this.</summary>
    Public Shared Function ValidateFolder(ByVal folder As String) As String
        ' Blank input is refused before any file system call, so a blank setting never creates or
        ' probes anything.
        If String.IsNullOrWhiteSpace(folder) Then Return "no folder was given"

        Try
            ' A relative path such as "Data" is turned down here, since it would otherwise resolve
            ' against the current working directory.
            If Not Path.IsPathRooted(folder) Then Return "it is not a full folder path"

            ' Creating the folder does nothing if it already exists, so checking a folder already
            ' in use is harmless; a new folder that passes is left in place.
            Directory.CreateDirectory(folder)

            Dim probePath = Path.Combine(folder, ProbeFileName)
            ' Writing and then deleting a real file proves both create and delete rights; an
            ' existing file of this name is overwritten and then removed.
            File.WriteAllText(probePath, "test")
            File.Delete(probePath)

            Return Nothing
        Catch ex As UnauthorizedAccessException
            ' Access errors are caught before IOException so each gets its own message; anything
            ' else, such as an invalid path, returns the framework's message text.
            Return "PinPoint is not allowed to write there"
        Catch ex As IOException
            Return "the folder or drive is not available (" & ex.Message & ")"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>True when the two folders given are really the same. Trailing slashes and letter
    ''' case don't make them different.</summary>
    Public Shared Function IsSameFolder(ByVal firstFolder As String, ByVal secondFolder As String) As Boolean
        ' Both paths go through NormalizeFolder first. For example, "C:\Data\" and "c:\data" both
        ' become "C:\Data" apart from case, so the ordinal case-insensitive match returns True;
        ' two blank values also compare equal.
        Return String.Equals(NormalizeFolder(firstFolder), NormalizeFolder(secondFolder), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Reports to the user - through the events log - the messages that were saved up
    ''' while PinPoint's data and map picture folders were being worked out (for example, that the
    ''' chosen folder couldn't be used). This is OK to call from any thread. Once it has been done
    ''' there is nothing left saved up.</summary>
    Public Shared Sub ReportStartupNotes()
        Dim notes As List(Of StartupNote)
        SyncLock _notesLock
            ' The notes are copied and cleared under the lock, then reported outside it, so a slow
            ' log write never blocks a thread adding a note, and notes added during reporting wait
            ' for the next call.
            notes = New List(Of StartupNote)(_startupNotes)
            _startupNotes.Clear()
        End SyncLock

        For Each note In notes
            ' Each note has its own Try, so one failing write doesn't stop the remaining notes
            ' from being reported.
            Try
                Log("DataLocationService: " & note.Message)
                EventsList.Write(note.Message, note.Severity)
            Catch ex As Exception
                ' This has no way to tell the user, so it is only logged.
                Log("DataLocationService.ReportStartupNotes failed: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>Works out which folder the data files live in. It is only done once.</summary>
    Private Shared Sub EnsureInitialized()
        ' This first check without the lock keeps every later read of DataFolder cheap once the
        ' folder has been worked out.
        If _isReady Then Return

        SyncLock _initLock
            ' check again now that the lock has been acquired, so we don't double-initialise
            If _isInitialized Then Return

            ' Documents is the starting point, so any failure below, including an exception while
            ' reading the setting, leaves the session on the default folder.
            Dim folder = DefaultDataFolder
            Dim chosenFolderFound = False

            Try
                Dim chosen = My.Settings.dataFolderOverride
                ' An override that resolves to Documents, for example with a trailing slash, is
                ' treated as the default and not probed.
                If Not String.IsNullOrWhiteSpace(chosen) AndAlso Not IsSameFolder(chosen, DefaultDataFolder) Then
                    Dim problem = ValidateFolder(chosen.Trim())
                    ' A folder that fails validation leaves dataFolderMigrateFrom as saved, so the
                    ' copy can still take place at a later start once the folder can be used.
                    If problem Is Nothing Then
                        folder = chosen.Trim()
                        chosenFolderFound = True
                    Else
                        AddStartupNote("The data folder """ & chosen & """ can't be used (" & problem & "). PinPoint is using the standard folder (" & DefaultDataFolder & ") for now, so changes made in this session will be saved there.", EventSeverity.Warning)
                    End If
                End If
            Catch ex As Exception
                ' Something went wrong reading the chosen folder, so the standard Documents folder is used.
                AddStartupNote("Could not check the data folder setting: " & ex.Message, EventSeverity.Error)
            End Try

            _dataFolder = folder
            ' This is marked done before migration starts, so a failed copy never causes the
            ' folder to be worked out again, and any read of DataFolder from this thread during
            ' the copy returns immediately.
            _isInitialized = True

            ' Copy the data files over from the previous data folder when the chosen folder is in use,
            ' or when the standard Documents folder has been chosen.
            If chosenFolderFound OrElse String.IsNullOrWhiteSpace(My.Settings.dataFolderOverride) Then MigrateDataFiles()
            _isReady = True
        End SyncLock



    End Sub

    ''' <summary>Copies the data files from the previous data folder to the current one, when the data has moved to a new folder. Files that are already there are not changed by this, so doing it more than once is harmless. The original files are never deleted.</summary>
    Private Shared Sub MigrateDataFiles()
        Try
            Dim sourceFolder = My.Settings.dataFolderMigrateFrom
            ' No pending copy means nothing is changed and settings aren't saved.
            If String.IsNullOrWhiteSpace(sourceFolder) Then Return

            ' Copy if something has actually been moved
            If Not IsSameFolder(sourceFolder, _dataFolder) Then
                ' If the previous folder no longer exists, nothing is copied and no summary note
                ' is added, but the request is still cleared below, so it isn't tried again.
                If Directory.Exists(sourceFolder) Then
                    Dim copiedFiles As Integer = 0

                    ' Data files in the data folder
                    For Each fileName In DataFileNames
                        ' Each CopyFileIfMissing call returns True only for a file it actually
                        ' wrote, so copiedFiles counts real copies, not files that were skipped or
                        ' failed.
                        If CopyFileIfMissing(Path.Combine(sourceFolder, fileName),
                                             Path.Combine(_dataFolder, fileName)) Then copiedFiles += 1
                    Next

                    ' The zone/weather warning cache file has its own place under the user's AppData.
                    If CopyFileIfMissing(GetZoneCachePathFor(sourceFolder),
                                         GetZoneCachePathFor(_dataFolder)) Then copiedFiles += 1

                    ' ADS-B regions created by the user
                    Dim regionFolder = Path.Combine(sourceFolder, "AdsbRegions")
                    ' Only .json files directly inside AdsbRegions are copied; subfolders inside
                    ' it are not searched.
                    If Directory.Exists(regionFolder) Then
                        For Each filePath In Directory.GetFiles(regionFolder, "*.json", SearchOption.TopDirectoryOnly)
                            If CopyFileIfMissing(filePath,
                                                 Path.Combine(_dataFolder, "AdsbRegions", Path.GetFileName(filePath))) Then copiedFiles += 1
                        Next
                    End If

                    ' Weather history
                    Dim historyFolder = Path.Combine(sourceFolder, "WeatherHistory")
                    If Directory.Exists(historyFolder) Then
                        ' Every file directly in WeatherHistory is copied, whatever its extension.
                        For Each filePath In Directory.GetFiles(historyFolder, "*", SearchOption.TopDirectoryOnly)
                            If CopyFileIfMissing(filePath,
                                                 Path.Combine(_dataFolder, "WeatherHistory", Path.GetFileName(filePath))) Then copiedFiles += 1
                        Next
                    End If

                    ' The debug log (in case something is worked out later)
                    If CopyFileIfMissing(Path.Combine(sourceFolder, My.Settings.debugLog),
                                         Path.Combine(_dataFolder, My.Settings.debugLog)) Then copiedFiles += 1

                    ' The APRS receive data files, with the number added on to the end of the name.
                    Dim receiveFilePattern As String = My.Settings.aprsRecordFile & "*" & My.Settings.aprsRecordFileSuffix
                    For Each filePath In Directory.GetFiles(sourceFolder, receiveFilePattern, SearchOption.TopDirectoryOnly)
                        Dim fileName = Path.GetFileName(filePath)
                        If CopyFileIfMissing(filePath, Path.Combine(_dataFolder, fileName)) Then copiedFiles += 1
                    Next

                    ' For example, with 1 file copied the note reads "Copied 1 file"; with 0 or 3
                    ' it uses "files".
                    AddStartupNote("PinPoint data folder is now " & _dataFolder & ". Copied " & copiedFiles & If(copiedFiles = 1, " file", " files") & " from " & sourceFolder & ". The original files were left in place.", EventSeverity.Info)
                End If
            End If

            ' The request is cleared whether or not anything was copied, so the next start never
            ' copies again; because existing targets are skipped, running it twice would still
            ' change nothing.
            My.Settings.dataFolderMigrateFrom = String.Empty
            My.Settings.Save()
        Catch ex As Exception
            ' An exception here skips the clear and save above, so the copy request stays pending
            ' and is tried again at the next start.
            AddStartupNote("Could not copy the data files to the new data folder: " & ex.Message, EventSeverity.Error)
        End Try

    End Sub

    ''' <summary>Given the folder, the full path of the zone/weather warning cache file (for the
    ''' standard folder it lives in the "WeatherWarningsOverlay" folder in the user's AppData).</summary>
    Private Shared Function GetZoneCachePathFor(ByVal dataFolder As String) As String
        ' The default data folder keeps the zone cache in its old AppData place, so users who
        ' never change folders keep using the file they already have.
        If IsSameFolder(dataFolder, DefaultDataFolder) Then
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                ZoneCacheLegacyFolderName, ZoneCacheFileName)
        End If
        ' Any other data folder keeps the cache directly inside itself, alongside the other data
        ' files.
        Return Path.Combine(dataFolder, ZoneCacheFileName)
    End Function

    ''' <summary>Copies the file only when it exists in the source place and is not already in the target place. Existing files are never overwritten, and the original is left where it was.
    ''' This doesn't itself use any functions that could cause a loop (for example, Log).</summary>
    Private Shared Function CopyFileIfMissing(ByVal sourcePath As String, ByVal destinationPath As String) As Boolean
        Try
            ' A missing source or an existing target both give False, so files the new folder
            ' already has are never replaced by older copies.
            If Not File.Exists(sourcePath) OrElse File.Exists(destinationPath) Then Return False

            Dim targetFolder = Path.GetDirectoryName(destinationPath)
            ' Creates subfolders such as AdsbRegions, WeatherHistory or the AppData zone cache
            ' folder when they don't yet exist in the target.
            If Not String.IsNullOrEmpty(targetFolder) Then Directory.CreateDirectory(targetFolder)

            ' Passing False to File.Copy means that if a file appears at the target after the
            ' check above, the copy fails with an exception and is reported below rather than
            ' overwriting it.
            File.Copy(sourcePath, destinationPath, False)
            Return True
        Catch ex As Exception
            ' One file can't be copied - don't let that stop the rest of the information
            AddStartupNote("Could not copy " & Path.GetFileName(sourcePath) & ": " & ex.Message, EventSeverity.Warning)
            ' Failure counts as not copied, so the caller's total stays accurate and the remaining
            ' files are still tried.
            Return False
        End Try
    End Function

    ''' <summary>Copies the map picture database from one map cache folder to another. The existing files in the new place are not overwritten, and the original files are not deleted.</summary>
    Private Shared Sub CopyTileDatabase(ByVal sourceCacheFolder As String, ByVal targetCacheFolder As String)
        Dim sourceDatabase = Path.Combine(sourceCacheFolder, TileDatabaseFolderName)

        ' An absent database is only an Info note, and ApplyTileCacheFolder still clears the copy
        ' request afterwards.
        If Not Directory.Exists(sourceDatabase) Then
            AddStartupNote("No map pictures were found in " & sourceCacheFolder & " to copy.", EventSeverity.Info)
            Return
        End If

        Dim targetDatabase = Path.Combine(targetCacheFolder, TileDatabaseFolderName)
        Dim copiedFiles As Integer = 0
        Dim skippedFiles As Integer = 0
        Dim failedFiles As Integer = 0
        Dim summary As String

        For Each filePath In Directory.GetFiles(sourceDatabase, "*", SearchOption.AllDirectories)
            Try
                ' Cutting off the source path gives the path below it. For example, with a source
                ' of D:\Cache\TileDBv5 the file D:\Cache\TileDBv5\sub\Data.gmdb becomes
                ' "sub\Data.gmdb" and lands in the same place under the target TileDBv5.
                Dim relativePath = filePath.Substring(sourceDatabase.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                Dim targetPath = Path.Combine(targetDatabase, relativePath)
                If File.Exists(targetPath) Then
                    skippedFiles += 1      ' a map picture that was already in the new place
                Else
                    ' Made for each file because the database can have subfolders, each of which
                    ' has to exist before File.Copy runs.
                    Directory.CreateDirectory(Path.GetDirectoryName(targetPath))
                    File.Copy(filePath, targetPath, False)
                    copiedFiles += 1
                End If
            Catch ex As Exception
                ' Failures are only written to the log one at a time; the user sees just their
                ' count in the summary note.
                failedFiles += 1
                Log("DataLocationService.CopyTileDatabase failed for " & filePath & ": " & ex.Message)
            End Try
        Next

        summary = "Copied " & copiedFiles & If(copiedFiles = 1, " map picture file", " map picture files") & " to " & targetCacheFolder & ". The original files were left in " & sourceCacheFolder & "."
        If skippedFiles > 0 Then summary &= " " & skippedFiles & " already existed and were kept."
        If failedFiles > 0 Then summary &= " " & failedFiles & " could not be copied."
        ' Any failed file raises the whole summary to a Warning; otherwise it is Info, even when
        ' every file was skipped.
        AddStartupNote(summary, If(failedFiles > 0, EventSeverity.Warning, EventSeverity.Info))
    End Sub

    ''' <summary>Resolves a folder to a standard full form before comparing it.</summary>
    Private Shared Function NormalizeFolder(ByVal folder As String) As String
        ' Blank input becomes the empty string, so two blank folders count as the same folder.
        If String.IsNullOrWhiteSpace(folder) Then Return String.Empty

        Try
            ' GetFullPath resolves forms such as "." and ".." before trailing slashes are cut off,
            ' so two spellings of one folder come out identical.
            Return Path.GetFullPath(folder.Trim()).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Catch ex As Exception
            ' When GetFullPath throws, for example on characters a path can't contain, the trimmed
            ' text is compared as it is, so IsSameFolder never throws.
            Return folder.Trim().TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        End Try
    End Function

    ''' <summary>Saves up a note to report back to the user later. This has to be thread-safe, because notes can be added from more than one thread.</summary>
    Private Shared Sub AddStartupNote(ByVal message As String, ByVal severity As EventSeverity)
        SyncLock _notesLock
            ' Notes are only ever appended here and taken out by ReportStartupNotes, so they are
            ' reported in the order they were added.
            _startupNotes.Add(New StartupNote With {.Message = message, .Severity = severity})
        End SyncLock
    End Sub

End Class
