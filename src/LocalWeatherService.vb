Imports System
Imports System.IO
Imports System.Text
Imports System.Threading
''' <summary>
''' Watches a station-supplied weather file and keeps the most recent readable readings in memory.  It checks the
''' file about every fifteen seconds and parses it only when its modification time has changed; newly arrived
''' readings are recorded to history (<see cref="LocalWeatherHistory"/>).  Troubles (a missing file, unusable
''' weather data, readings that have grown stale) are reported through <see cref="Reported"/> once for each change
''' of state, and the return of good readings is reported as well.
''' </summary>
Friend NotInheritable Class LocalWeatherService
    Implements IDisposable

    ''' <summary>The weather file is checked about this often.</summary>
    Private Const CheckIntervalMilliseconds As Integer = 15000

    ''' <summary>A weather file larger than this is not read.</summary>
    Private Const MaximumFileBytes As Integer = 4096

    ''' <summary>Consecutive failed checks tolerated before a missing or unopenable file is reported.</summary>
    Private Const FailuresBeforeReporting As Integer = 3

    Private ReadOnly _filePath As String
    Private ReadOnly _staleAfter As TimeSpan
    Private ReadOnly _keepDays As Integer
    Private ReadOnly _stateLock As New Object()
    Private ReadOnly _timer As System.Threading.Timer
    Private _snapshot As New LocalWeatherSnapshot(LocalWeatherState.Waiting, Nothing, String.Empty)
    Private _readModifiedUtc As Date = Date.MinValue
    Private _rejectedModifiedUtc As Date = Date.MinValue
    Private _contentProblem As String = String.Empty
    Private _openFailureCount As Integer
    Private _reportedState As LocalWeatherState = LocalWeatherState.Current
    Private _isHistoryFailureReported As Boolean
    Private _isDisposed As Boolean

    Public Event Changed As EventHandler
    Public Event Reported(ByVal message As String, ByVal severity As EventSeverity)

    Friend Sub New(ByVal filePath As String, ByVal staleAfterMinutes As Integer, ByVal keepDays As Integer)
        _filePath = filePath
        ' Clamps both settings to at least 1, so a stale limit of 0 or -5 minutes becomes one
        ' minute and a keepDays of 0 becomes one day.
        _staleAfter = TimeSpan.FromMinutes(Math.Max(1, staleAfterMinutes))
        _keepDays = Math.Max(1, keepDays)
        ' The timer is created stopped and is one-shot (no period). Start fires it, and Timer_Tick
        ' re-arms it after each check, so checks never overlap.
        _timer = New System.Threading.Timer(AddressOf Timer_Tick, Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub

    ''' <summary>The most recent state, reading and problem.</summary>
    Friend ReadOnly Property Snapshot As LocalWeatherSnapshot
        Get
            SyncLock _stateLock
                Return _snapshot
            End SyncLock
        End Get
    End Property

    ''' <summary>Starts the checks; the first one runs at once.</summary>
    Friend Sub Start()
        LocalWeatherHistory.ResetPruning()
        _timer.Change(0, Timeout.Infinite)
    End Sub

    ''' <summary>Reads the weather file once.  Returns the reading on success.  On failure it
    ''' returns Nothing, and problem holds the reason.</summary>
    ''' <remarks>The file is opened with sharing, so the weather station's own program may keep writing it
    ''' while it is read.  A file that is too large is not read.</remarks>
    Friend Shared Function ReadOnce(ByVal filePath As String, ByRef problem As String) As LocalWeatherReading
        ' Every failure ends up in problem rather than being thrown, including exceptions caught
        ' below.
        problem = String.Empty
        Try
            If Not File.Exists(filePath) Then
                problem = "the file was not found"
                Return Nothing
            End If
            Dim modifiedUtc As Date = File.GetLastWriteTimeUtc(filePath)
            Dim reading As LocalWeatherReading = Nothing
            ' A file over the size limit reaches the parser as empty text, so the parser's own
            ' reason for rejecting it becomes the problem.
            If Not WxNowParser.TryParse(ReadContents(filePath), reading, problem) Then
                Return Nothing
            End If
            reading.FileModifiedUtc = modifiedUtc
            Return reading
        Catch ex As Exception
            problem = ex.Message
            Return Nothing
        End Try
    End Function

    Private Shared Function ReadContents(ByVal filePath As String) As String
        Using fileStream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            ' Length is checked before anything is read. For example, a 5000-byte file exceeds
            ' 4096, so its contents are never loaded.
            If fileStream.Length > MaximumFileBytes Then
                Return String.Empty
            End If
            Using reader As New StreamReader(fileStream, Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Private Sub Timer_Tick(ByVal state As Object)
        Try
            Check()
        Catch ex As Exception
            ' Exceptions are swallowed here so that the Finally block always re-arms the timer.
            Log("!!LocalWeatherService.Check: " & ex.Message)
        Finally
            ' Schedules the next check unless the service has been disposed.
            SyncLock _stateLock
                ' Dispose sets the flag under this same lock, so the timer is never re-armed once
                ' it has been disposed.
                If Not _isDisposed Then
                    _timer.Change(CheckIntervalMilliseconds, Timeout.Infinite)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>Checks the file: newly arrived readings go to the history, the present state to the snapshot.</summary>
    Private Sub Check()
        ' Starts from the previous reading, so every problem state still carries the last good
        ' reading.
        Dim lastSnapshot As LocalWeatherSnapshot = Me.Snapshot
        Dim reading As LocalWeatherReading = lastSnapshot.Reading
        Dim modifiedUtc As Date
        Try
            If Not File.Exists(_filePath) Then
                _openFailureCount += 1
                ' While the snapshot is still Waiting, a missing file is reported at once. After
                ' that, only the third consecutive failed check reports it.
                If _openFailureCount >= FailuresBeforeReporting OrElse lastSnapshot.State = LocalWeatherState.Waiting Then
                    Publish(LocalWeatherState.NoFile, reading, "the file was not found: " & _filePath)
                End If
                Return
            End If
            modifiedUtc = File.GetLastWriteTimeUtc(_filePath)
            ' An unchanged modification time skips parsing. The state is then recomputed below
            ' from the stored _contentProblem.
            If modifiedUtc <> _readModifiedUtc Then
                Dim newReading As LocalWeatherReading = Nothing
                Dim problem As String = String.Empty
                If WxNowParser.TryParse(ReadContents(_filePath), newReading, problem) Then
                    newReading.FileModifiedUtc = modifiedUtc
                    reading = newReading
                    _readModifiedUtc = modifiedUtc
                    _contentProblem = String.Empty
                    _rejectedModifiedUtc = Date.MinValue
                    ' Only a newly parsed reading is recorded, so an unchanged file adds nothing
                    ' to the history.
                    Record(newReading)
                ElseIf modifiedUtc = _rejectedModifiedUtc Then
                    ' The same file was rejected on the previous check as well, so its problem stands.
                    _readModifiedUtc = modifiedUtc
                    _contentProblem = problem
                Else
                    ' A first rejection publishes nothing and leaves _readModifiedUtc alone, so
                    ' the next check retries. A file caught mid-write with time T is retried after
                    ' 15 seconds. It becomes BadData only if it fails again with time T still
                    ' unchanged.
                    _rejectedModifiedUtc = modifiedUtc
                    Return
                End If
            End If
            _openFailureCount = 0
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            _openFailureCount += 1
            If _openFailureCount >= FailuresBeforeReporting Then
                Publish(LocalWeatherState.NoFile, reading, "the file can't be opened: " & ex.Message)
            End If
            Return
        End Try
        ' _contentProblem stays set until a later parse succeeds, so BadData is repeated on every
        ' check of an unchanged rejected file.
        If _contentProblem <> String.Empty Then
            Publish(LocalWeatherState.BadData, reading, _contentProblem)
        ElseIf reading IsNot Nothing Then
            ' Staleness is measured from the file's write time, not from when it was read. With a
            ' 10-minute limit, a file last written 12 minutes ago gives Stale.
            If Date.UtcNow - modifiedUtc > _staleAfter Then
                Publish(LocalWeatherState.Stale, reading, "the file hasn't changed since " & modifiedUtc.ToLocalTime().ToString("g"))
            Else
                Publish(LocalWeatherState.Current, reading, String.Empty)
            End If
        End If
    End Sub

    ''' <summary>Passes one newly observed reading to the history file.  A failure is reported once.</summary>
    Private Sub Record(ByVal reading As LocalWeatherReading)
        Try
            LocalWeatherHistory.Record(reading, _keepDays)
            ' Clearing the flag after a success means the next history failure is reported again.
            _isHistoryFailureReported = False
        Catch ex As Exception
            Log("!!LocalWeatherService.Record: " & ex.Message)
            If Not _isHistoryFailureReported Then
                _isHistoryFailureReported = True
                RaiseEvent Reported("Weather readings can't be saved to the history: " & ex.Message, EventSeverity.Warning)
            End If
        End Try
    End Sub

    ''' <summary>Publishes the new snapshot.  This may be called often; a state is reported only when it
    ''' differs from the state reported last.</summary>
    Private Sub Publish(ByVal state As LocalWeatherState, ByVal reading As LocalWeatherReading, ByVal problem As String)
        Dim isChanged As Boolean
        SyncLock _stateLock
            If _isDisposed Then
                Return
            End If
            ' Reading identity is compared by reference, so any newly parsed reading raises
            ' Changed. A change in the problem text alone does not.
            isChanged = state <> _snapshot.State OrElse Not Object.ReferenceEquals(reading, _snapshot.Reading)
            _snapshot = New LocalWeatherSnapshot(state, reading, problem)
        End SyncLock
        ' _reportedState starts as Current, so the first good reading is not announced as a
        ' recovery, and Waiting has no message. Publish runs only from Check on the one-shot
        ' timer, so these unlocked fields are never touched by two calls at once.
        If state <> _reportedState Then  ' Only on a change of state.
            _reportedState = state
            Select Case state
                Case LocalWeatherState.NoFile
                    RaiseEvent Reported("Local weather station: " & problem & ".", EventSeverity.Warning)
                Case LocalWeatherState.BadData
                    RaiseEvent Reported("Local weather station: the weather file was rejected because " & problem & ".", EventSeverity.Warning)
                Case LocalWeatherState.Stale
                    RaiseEvent Reported("Local weather station: the readings are out of date; " & problem & ".", EventSeverity.Warning)
                Case LocalWeatherState.Current
                    RaiseEvent Reported("Local weather station: good readings are arriving again.", EventSeverity.Info)
            End Select
        End If
        ' Changed is raised outside the lock, so handlers that read Snapshot do not block on it.
        If isChanged Then
            RaiseEvent Changed(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Disposing stops future checks. A check already running may still finish, but its Publish
    ''' calls return without effect once the flag is set.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _stateLock
            If _isDisposed Then
                Return
            End If
            _isDisposed = True
            _timer.Dispose()
        End SyncLock
    End Sub

End Class
