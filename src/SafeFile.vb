Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

Imports PinPoint.functions

''' <summary>
''' Saving files so that a power cut in the middle of a save does not leave a
''' half-written, unreadable file behind.
'''
''' Rules followed:
'''   1. Write the whole file to a ".tmp" sibling and flush it to disk (to the physical
'''      device, not just the operating system cache).
'''   2. Only when the writing has worked, replace the real file with File.Replace,
'''      which keeps the file that was there as "filename.bak".
'''   3. First time round (no original yet) the new file is moved into place.  When the
'''      replace cannot be done (eg the file is open in another program) the new file is
'''      copied over the top.
'''   4. On loading, if the real file cannot be read (or is missing) the ".bak" from the
'''      previous save is used instead.  A bad file is kept with a ".corrupt" suffix so
'''      that it can be looked at, and a notice says plainly what happened and what was used.
''' </summary>
Friend NotInheritable Class SafeFile
    ''' <summary>
    ''' The constructor is private because only the Shared members are meant to be used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each suffix is added to the full file name, so data.json gets data.json.tmp, data.json.bak
    ''' and data.json.corrupt beside it in the same folder.
    ''' </summary>
    Private Const TempSuffix As String = ".tmp"
    Private Const BackupSuffix As String = ".bak"
    Private Const CorruptSuffix As String = ".corrupt"

    ''' <summary>
    ''' Loads may run on any thread, so the notice list is only touched while holding NoticeLock.
    ''' </summary>
    Private Shared ReadOnly NoticeLock As New Object
    Private Shared ReadOnly Notices As New List(Of String)

    ' Collect the notices put out by loads (eg a damaged saved file) so that they can be
    ' shown to the user when it is convenient.
    Friend Shared Function TakeNotices() As List(Of String)
        SyncLock NoticeLock
            ' The copy and the clear happen in one locked step, so each notice is handed out
            ' exactly once and the caller can use the copy without holding the lock.
            Dim copy As New List(Of String)(Notices)
            Notices.Clear()
            Return copy
        End SyncLock
    End Function

    Private Shared Sub AddNotice(message As String)
        ' The message goes to the log first, outside the lock, and then joins the pending notices.
        Log("SafeFile: " & message)
        SyncLock NoticeLock
            Notices.Add(message)
        End SyncLock
    End Sub

    ' ---------------------------------- saving ----------------------------------------

    ''' <summary>
    ''' Write a text file in a safe way - ".tmp" sibling, whole file, flush and close,
    ''' then make that live - keeps the old as ".bak".
    ''' </summary>
    ''' <param name="filePath">The full file path to be replaced - should not be the temp
    ''' file but the path where you want that file to go to.</param>
    ''' <param name="contents">The content to be saved - as per the File.WriteAllText
    ''' methods, but with this extra work on the saving of the file.</param>
    ''' <param name="encoding">The encoding to write the text with.</param>
    Friend Shared Sub WriteAllTextSafely(filePath As String, contents As String, encoding As Encoding)

        Dim tempPath As String = filePath & TempSuffix
        Dim backupPath As String = filePath & BackupSuffix

        ' FileMode.Create truncates any .tmp left behind by an earlier failed save, and
        ' FileShare.None keeps other programs out of the file while it is being written.
        Using stream As New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim content As Byte() = encoding.GetBytes(contents)
            ' The encoding's preamble, such as a UTF-8 byte order mark, is written before the
            ' text, as File.WriteAllText would do. An encoding with an empty preamble writes none.
            Dim preamble As Byte() = encoding.GetPreamble()
            If preamble.Length > 0 Then stream.Write(preamble, 0, preamble.Length)
            stream.Write(content, 0, content.Length)
            ' Flush(True) pushes the operating system's buffers through to the device, so the data
            ' is on disk before the file is made live.
            stream.Flush(True)
        End Using

        Try
            ' File.Replace fails when the destination file does not exist.
            If File.Exists(filePath) Then
                ' The old file is kept as the .bak.
                File.Replace(tempPath, filePath, backupPath, True)
            Else
                ' No old file yet, so just put the new file into place.
                File.Move(tempPath, filePath)
            End If

        Catch ex As IOException
            ' The replace failed (eg the file is open in another program) - copy the new
            ' file over the top instead.
            Log("SafeFile: swapping " & Path.GetFileName(filePath) & " failed (" & ex.Message & "); copying instead")
            ' File.Copy overwrites in place, so this path makes no .bak, and deleting the .tmp is
            ' best effort. An exception from this copy, or any exception other than IOException
            ' from the swap, goes to the caller.
            File.Copy(tempPath, filePath, True)
            Try
                File.Delete(tempPath)
            Catch
            End Try
        End Try
    End Sub

    ' ----------------------------------- loading --------------------------------------

    ''' <summary>
    ''' Read a JSON file, using the ".bak" left from the previous save when the file is
    ''' missing or damaged.  A damaged file is kept with a ".corrupt" suffix.
    ''' The notice text for the user is queued with AddNotice.
    ''' </summary>
    ''' <typeparam name="T">The kind of object being loaded.</typeparam>
    ''' <param name="filePath">The normal path of the file.</param>
    ''' <param name="status">Gets how the load went - NotFound means there was no file at
    ''' all, which is not a problem.</param>
    ''' <returns>The loaded object, or Nothing if nothing usable was found.</returns>
    Friend Shared Function LoadJson(Of T As Class)(filePath As String, ByRef status As SafeFileLoadStatus) As T

        ' NotFound is kept only when neither file exists, or when only the backup exists and it
        ' cannot be read.
        status = SafeFileLoadStatus.NotFound

        Dim backupPath As String = filePath & BackupSuffix
        Dim name As String = Path.GetFileName(filePath)

        If File.Exists(filePath) Then
            Dim problem As String = Nothing
            ' The main file's problem text is kept for the notice, while the backup's own problem
            ' text is thrown away.
            Dim loaded As T = TryReadJson(Of T)(filePath, problem)

            If loaded IsNot Nothing Then
                status = SafeFileLoadStatus.Loaded
                Return loaded
            End If

            ' The main file is no good - park the bad file, then try the backup.
            Dim badName As String = KeepAsCorrupt(filePath)
            Dim fromBackup As T = Nothing
            If File.Exists(backupPath) Then
                Dim ignore As String = Nothing
                fromBackup = TryReadJson(Of T)(backupPath, ignore)
            End If

            If fromBackup IsNot Nothing Then
                ' The backup is copied rather than moved, so the .bak stays in place alongside the
                ' restored main file.
                RestoreFromBackup(backupPath, filePath)
                status = SafeFileLoadStatus.RecoveredFromBackup
                AddNotice("The saved file " & name & " was damaged (" & problem &
                          "), so the copy from the previous save was used. " &
                          "The newest changes may be missing. The damaged file was kept as " & badName & ".")
                Return fromBackup
            End If

            ' The caller gets Nothing and starts empty. If the damaged file was moved away, the
            ' next save goes through File.Move because the main file no longer exists.
            status = SafeFileLoadStatus.Failed
            AddNotice("The saved file " & name & " was damaged (" & problem &
                      ") and there is no usable backup, so it starts empty. " &
                      "The damaged file was kept as " & badName & " in case it can be repaired.")
            Return Nothing
        End If

        ' The file is not there - the previous save may have died between setting the old
        ' file aside and putting the new one in its place, so use the backup.
        If File.Exists(backupPath) Then
            Dim ignore As String = Nothing
            Dim fromBackup As T = TryReadJson(Of T)(backupPath, ignore)
            If fromBackup IsNot Nothing Then
                RestoreFromBackup(backupPath, filePath)
                status = SafeFileLoadStatus.RecoveredFromBackup
                AddNotice("The saved file " & name & " was missing, so the copy from the previous save was used.")
                Return fromBackup
            End If
        End If

        Return Nothing
    End Function

    ' Read the file and turn it into the object - nothing comes back when that is not possible.
    Private Shared Function TryReadJson(Of T As Class)(filePath As String, ByRef problem As String) As T
        problem = Nothing
        Try
            ' File.ReadAllText skips a byte order mark written by WriteAllTextSafely.
            Dim json As String = File.ReadAllText(filePath, Encoding.UTF8)
            ' Text that is empty or only whitespace is treated as damaged, with its own reason,
            ' and is not passed to the deserializer.
            If String.IsNullOrWhiteSpace(json) Then
                problem = "the file is empty"
                Return Nothing
            End If
            ' JsonConvert returns Nothing for text such as the JSON literal null, and that is
            ' reported as holding no data.
            Dim loaded As T = JsonConvert.DeserializeObject(Of T)(json)
            If loaded Is Nothing Then problem = "the file holds no data"
            Return loaded
        Catch ex As Exception When TypeOf ex Is JsonException OrElse
                                   TypeOf ex Is IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException
            ' Only JSON, IO and access errors become a problem text. Any other exception goes up
            ' to the caller of LoadJson.
            problem = ex.Message
            Return Nothing
        End Try
    End Function

    ' Move the bad file aside under its name with .corrupt added.
    Private Shared Function KeepAsCorrupt(filePath As String) As String
        Dim corruptPath As String = filePath & CorruptSuffix
        Try
            ' An older .corrupt file is deleted first because File.Move fails when the target
            ' already exists, so only the latest damaged file is kept.
            If File.Exists(corruptPath) Then File.Delete(corruptPath)
            File.Move(filePath, corruptPath)
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException
            Log("SafeFile: could not keep " & filePath & " as .corrupt: " & ex.Message)
        End Try
        ' The name is returned even when the move failed, so the notice names the .corrupt file in
        ' either case.
        Return Path.GetFileName(corruptPath)
    End Function

    ' Set the bak file back as the main file, so that further changes are saved properly.
    Private Shared Sub RestoreFromBackup(backupPath As String, filePath As String)
        Try
            ' Overwrite is True, so this replaces whatever is at the main path, including a
            ' damaged file that could not be moved aside.
            File.Copy(backupPath, filePath, True)
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException
            Log("SafeFile: could not restore " & filePath & " from its backup: " & ex.Message)
        End Try
    End Sub

End Class
