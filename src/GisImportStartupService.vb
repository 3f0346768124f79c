Imports Newtonsoft.Json

''' <summary>Remembers which files have been imported, and how they were shown,
''' so that they can be loaded again at startup. An exported track file is
''' remembered as well, so that it is the file that gets loaded the next time
''' the program starts.</summary>
Friend NotInheritable Class GisImportStartupService
    ''' <summary>
    ''' All members are Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' One record of the JSON file. The property names become the JSON keys, so renaming a property
    ''' means older saved files no longer fill it in. Format holds the enum name as text.
    ''' </summary>
    Friend NotInheritable Class Entry
        Public Property FilePath As String = String.Empty
        Public Property Format As String = String.Empty
        ''' <summary>Whether the features from this file should remain hidden when
        ''' the map is loaded again.</summary>
        Public Property IsHidden As Boolean
        ''' <summary>Whether the color and style of the features were changed by
        ''' the user, in which case the style values below are used.</summary>
        Public Property HasSavedStyle As Boolean
        ''' <summary>The color as an ARGB value that all parts of this file should
        ''' be drawn as.</summary>
        Public Property StyleColorArgb As Integer
        ''' <summary>The width that the lines of this file should be drawn with.</summary>
        Public Property StyleWidth As Single
        ''' <summary>The opacity 0-255 of polygon fill colors on this file.</summary>
        Public Property StyleOpacity As Integer
    End Class

    ''' <summary>
    ''' Exported files are held only in memory until SaveCurrentImports writes them into the same
    ''' JSON file as the imports.
    ''' </summary>
    Private Shared ReadOnly _exportedFiles As New List(Of Entry)
    ''' <summary>
    ''' The folder comes from DataLocationService; only the file name is fixed here.
    ''' </summary>
    Private Const FileName As String = "PinPointImportedFiles.json"
    Private Shared Function GetFilePath() As String
        Return DataLocationService.GetFilePath(FileName)
    End Function

    ''' <summary>Remember an exported track file. Remember it in memory that is.</summary>
    Friend Shared Sub RememberExportedFile(filePath As String, format As GisImportFormat)
        If String.IsNullOrWhiteSpace(filePath) Then Return

        ' Removing before adding means exporting the same path again, in any letter case, leaves a
        ' single entry, and that entry moves to the end.
        _exportedFiles.RemoveAll(Function(existing) String.Equals(existing.FilePath, filePath, StringComparison.OrdinalIgnoreCase))
        ' Only the path and format are recorded, so this entry loads visible and with no saved
        ' style.
        _exportedFiles.Add(New Entry With {.FilePath = filePath, .Format = format.ToString()})

        Log("GisImportStartupService: Exported file will be loaded at startup: " & filePath)
    End Sub

    ''' <summary>Forget any remembered exported files.</summary>
    Friend Shared Sub ForgetExportedFiles()
        _exportedFiles.Clear()
    End Sub

    ''' <summary>Save the names of the imported files.</summary>
    Friend Shared Sub SaveCurrentImports()
        Try
            ' The registry's imports are written first, oldest first, which is the order they are
            ' loaded again at startup.
            Dim [imports] = New List(Of Entry)()
            For Each session In GisImportRegistry.AllImports
                [imports].Add(New Entry With {
                    .FilePath = session.FilePath,
                    .Format = session.Format.ToString(),
                    .IsHidden = session.IsHidden,
                    .HasSavedStyle = session.HasSavedStyle,
                    .StyleColorArgb = session.SavedStyleColorArgb,
                    .StyleWidth = session.SavedStyleWidth,
                    .StyleOpacity = session.SavedStyleOpacity})
            Next

            ' Only add the exported file if it's not already in the list:
            For Each exportedFile In _exportedFiles
                ' An import with the same path, ignoring case, wins over the exported entry, so
                ' its hidden flag and style are kept. For example, a file that was exported and
                ' then imported appears only once.
                If Not [imports].Any(Function(existing) String.Equals(existing.FilePath, exportedFile.FilePath, StringComparison.OrdinalIgnoreCase)) Then
                    [imports].Add(exportedFile)
                End If
            Next

            ' The whole list replaces the file each time. UTF8Encoding(False) writes the text
            ' without a byte order mark.
            SafeFile.WriteAllTextSafely(GetFilePath(), JsonConvert.SerializeObject([imports], Formatting.Indented), New Text.UTF8Encoding(False))

            Log("GisImportStartupService: Remembered " & [imports].Count.ToString & " imported file(s)")
        Catch ex As Exception
            Log("!!Error in GisImportStartupService.SaveCurrentImports: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Load the remembered files and how they were shown.</summary>
    Friend Shared Function LoadRememberedImports() As List(Of Entry)
        Dim status As SafeFileLoadStatus
        Try
            Dim loaded = SafeFile.LoadJson(Of List(Of Entry))(GetFilePath(), status)
            ' A missing or unreadable file gives an empty list, never Nothing.
            If loaded Is Nothing Then Return New List(Of Entry)
            ' Null records and records with a blank path are dropped. The other fields are not
            ' checked here.
            Return loaded.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.FilePath)).ToList()
        Catch ex As Exception
            Log("!!Error in GisImportStartupService.LoadRememberedImports: " & ex.Message)
            Return New List(Of Entry)
        End Try
    End Function
End Class
