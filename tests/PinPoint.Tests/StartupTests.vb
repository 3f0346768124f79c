Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms

Namespace PinPoint.Tests
    ''' <summary>
    ''' The start as the program joins it: Main's default instance is shown, its map control's Load
    ''' runs MapControl1_Load, and the first run asks for the licence, then shows the welcome and
    ''' Options dialogs. A timer on the UI thread answers those modal dialogs. Main is never closed:
    ''' closing it ends the process (EndPinpoint).
    ''' </summary>
    Public Class StartupTests

        <Fact>
        Public Sub FirstStartThroughAcceptedLicenceShowsMapAndStatusBar()
            RunOnUiThread(
                Sub()
                    Dim seen As New List(Of String)
                    Global.PinPoint.My.MySettings.Default.firstTimeRun = True
                    Dim mainForm As Main = Global.PinPoint.My.MyProject.Forms.Main
                    Using AnswerDialogs(True, seen)
                        mainForm.Show()
                    End Using
                    Assert.Equal(New String() {"License", "WelcomeForm", "Options"}, seen)
                    Assert.True(mainForm.Visible)
                    Assert.True(mainForm.MapControl1.Visible AndAlso mainForm.MapControl1.IsHandleCreated)
                    Assert.True(mainForm.StatusStrip1.Visible)
                    ' The start went on to its end, where the first-run flag is cleared.
                    Assert.False(Global.PinPoint.My.MySettings.Default.firstTimeRun)
                End Sub)
        End Sub

        <Fact>
        Public Sub FirstRunCheckEndsTheStartWhenDeclinedAndAsksNothingLater()
            RunOnUiThread(
                Sub()
                    Dim seen As New List(Of String)
                    Dim mainForm As Main = Global.PinPoint.My.MyProject.Forms.Main
                    Dim checkFirstTimeRun As MethodInfo = GetType(Main).GetMethod("checkFirstTimeRun", BindingFlags.Instance Or BindingFlags.NonPublic)
                    Using AnswerDialogs(False, seen)
                        Global.PinPoint.My.MySettings.Default.firstTimeRun = True
                        Assert.False(CBool(checkFirstTimeRun.Invoke(mainForm, Nothing)))
                        Assert.Equal(New String() {"License", "LicenseDeclinedForm"}, seen)

                        seen.Clear()
                        Global.PinPoint.My.MySettings.Default.firstTimeRun = False
                        Assert.True(CBool(checkFirstTimeRun.Invoke(mainForm, Nothing)))
                        Assert.Empty(seen)
                    End Using
                End Sub)
        End Sub

        ' Answers each modal dialog once, in the order they open: the licence by its own button,
        ' Options by Cancel, any other by OK. The names of the dialogs seen are collected.
        Private Shared Function AnswerDialogs(acceptLicence As Boolean, seen As List(Of String)) As System.Windows.Forms.Timer
            Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub(sender, e)
                    For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.DialogResult = DialogResult.None).ToList()
                        seen.Add(dialog.GetType().Name)
                        Dim licence = TryCast(dialog, License)
                        If licence Is Nothing Then
                            dialog.DialogResult = If(TypeOf dialog Is Options, DialogResult.Cancel, DialogResult.OK)
                        ElseIf acceptLicence Then
                            licence.AcceptLicenseButton.PerformClick()
                        Else
                            licence.DeclineLicenseButton.PerformClick()
                        End If
                    Next
                End Sub
            timer.Start()
            Return timer
        End Function

        ' The program's UI thread is STA; the default form instances belong to the thread that asks.
        Friend Shared Sub RunOnUiThread(body As Action)
            Dim failure As ExceptionDispatchInfo = Nothing
            Dim uiThread As New Thread(
                Sub()
                    Try
                        body()
                    Catch ex As Exception
                        failure = ExceptionDispatchInfo.Capture(ex)
                    End Try
                End Sub) With {.IsBackground = True}
            uiThread.SetApartmentState(ApartmentState.STA)
            uiThread.Start()
            Assert.True(uiThread.Join(TimeSpan.FromMinutes(3)), "the UI thread did not finish")
            failure?.Throw()
        End Sub

    End Class
End Namespace
