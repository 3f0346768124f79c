Imports System.Threading

''' <summary>
''' The Events window: what the program reports to the user (time, severity, text), newest first.
''' Events that arrive while the window is hidden are unread; their count and worst severity are
''' shown by Main's status-bar indicator (UpdateEventsStatusLabel), and showing the window marks
''' them read. A message may end with "||?" and a yes/no question, which is asked at once.
''' </summary>
Public Class EventsList

    ' Older entries are dropped past this count, so a long session does not grow without end.
    Private Const MaxEntries As Integer = 1000
    Private Const QuestionMarker As String = "||?"

    ' The thread that owns the window and its context; Write from any other thread posts to it.
    Private Shared _uiThread As Thread
    Private Shared _uiContext As SynchronizationContext

    Private _unreadCount As Integer
    Private _worstSeverity As EventSeverity = EventSeverity.Info

    Public Sub New()
        InitializeComponent()
        _uiThread = Thread.CurrentThread
        _uiContext = SynchronizationContext.Current
        ' The saved size stays empty until the window has been placed once.
        If Not My.Settings.eventsListWindowSize.IsEmpty Then
            WindowPlacementHelpers.TryRestoreWindowPlacement(Me, My.Settings.eventsListWindowLocation, My.Settings.eventsListWindowSize)
        End If
    End Sub

    ''' <summary>
    ''' Adds an event; callable from any thread. The UI thread (STA) adds it to its own default
    ''' instance, making the window (hidden) on first use; other threads post it there. key names
    ''' the question asked with a "||?" message, so its answer can be kept.
    ''' </summary>
    Public Shared Sub Write(message As String, severity As EventSeverity, Optional key As String = Nothing)
        Dim time As Date = Date.Now
        Try
            If _uiThread Is Thread.CurrentThread OrElse (_uiThread Is Nothing AndAlso Thread.CurrentThread.GetApartmentState() = ApartmentState.STA) Then
                My.Forms.EventsList.Add(time, message, severity, key)
            ElseIf _uiContext IsNot Nothing Then
                _uiContext.Post(Sub(state) My.Forms.EventsList.Add(time, message, severity, key), Nothing)
            Else
                functions.Log("EventsList.Write before the Events window exists: " & message)
            End If
        Catch ex As Exception
            ' A post can fail while the program shuts down; the event is still logged.
            functions.Log("!!EventsList.Write: " & ex.Message & " Event: " & message)
        End Try
    End Sub

    Private Sub Add(time As Date, message As String, severity As EventSeverity, key As String)
        Dim question As String = Nothing
        Dim questionIndex As Integer = message.IndexOf(QuestionMarker, StringComparison.Ordinal)
        If questionIndex >= 0 Then
            question = message.Substring(questionIndex + QuestionMarker.Length)
            message = message.Substring(0, questionIndex)
        End If

        Dim item As New ListViewItem(New String() {time.ToString("yyyy-MM-dd HH:mm:ss"), severity.ToString(), message})
        ' The colours match the status-bar indicator: Crimson for errors, OrangeRed for warnings.
        If severity = EventSeverity.Error Then
            item.ForeColor = Color.Crimson
        ElseIf severity = EventSeverity.Warning Then
            item.ForeColor = Color.OrangeRed
        End If
        EventsListView.Items.Insert(0, item)
        If EventsListView.Items.Count > MaxEntries Then EventsListView.Items.RemoveAt(MaxEntries)

        If Not Visible Then
            _unreadCount += 1
            If severity > _worstSeverity Then _worstSeverity = severity
            ReportUnread()
        End If

        If question IsNot Nothing Then
            Dim isYes As Boolean = MessageBox.Show(message & vbCrLf & vbCrLf & question, "PinPoint", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
            Select Case key
                Case "DeviceDisconnectNotify"
                    ' No stops the question on later device disconnects (Main.gpsRead reads it).
                    My.Settings.disconnectMessage = isYes.ToString()
                    My.Settings.Save()
            End Select
        End If
    End Sub

    Private Sub ReportUnread()
        Try
            Main.UpdateEventsStatusLabel(_unreadCount, _worstSeverity)
        Catch ex As InvalidOperationException
            ' Main is still being made; the next event reports the count.
            functions.Log("EventsList.ReportUnread: " & ex.Message)
        End Try
    End Sub

    Private Sub EventsList_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Visible AndAlso _unreadCount > 0 Then
            _unreadCount = 0
            _worstSeverity = EventSeverity.Info
            ReportUnread()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the window's placement in the eventsListWindow settings (only in the Normal state);
    ''' the caller saves the settings.
    ''' </summary>
    Friend Sub SaveWindowPlacement()
        Try
            If WindowState <> FormWindowState.Normal Then Exit Sub
            My.Settings.eventsListWindowLocation = Location
            My.Settings.eventsListWindowSize = Size
        Catch ex As Exception
            functions.Log("EventsList.SaveWindowPlacement: " & ex.Message)
        End Try
    End Sub

    Private Sub EventsList_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveWindowPlacement()
        ' Closing by the user only hides the window, so the events stay listed.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
    End Sub

End Class
