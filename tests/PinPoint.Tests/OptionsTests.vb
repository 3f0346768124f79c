Imports System.Reflection
Imports System.Windows.Forms
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    Public Class OptionsTests
        <Fact>
        Public Sub OkSavesTheCallsignAndTheAprsIsServer()
            ' Taken before the dialog runs, because OK writes both settings. Finally puts them
            ' back and saves them.
            Dim savedCallsign As String = PinPointSettings.Default.aprsMyCallsign
            Dim savedServer As String = PinPointSettings.Default.aprsISdefaultServer
            Try
                Using dialog As New Global.PinPoint.Options()
                    ' The dialog is shown modeless, so PerformClick runs on the test thread. Any
                    ' box it raises pumps messages, and the timer closes it.
                    Dim boxes As List(Of String) = AnswerMessageBoxes(
                        Sub()
                            dialog.Show()
                            dialog.CallsignTextbox.Text = "K1ABC-7"
                            dialog.ComboBox19.Text = "euro.aprs2.net"
                            dialog.OptionsOKButton.PerformClick()
                        End Sub)

                    ' Valid input raises no message box at all.
                    Assert.Empty(boxes)
                    ' The dialog result is read before Using disposes the dialog.
                    Assert.Equal(DialogResult.OK, dialog.DialogResult)
                End Using
                Assert.Equal("K1ABC-7", PinPointSettings.Default.aprsMyCallsign)
                Assert.Equal("euro.aprs2.net", PinPointSettings.Default.aprsISdefaultServer)
            Finally
                PinPointSettings.Default.aprsMyCallsign = savedCallsign
                PinPointSettings.Default.aprsISdefaultServer = savedServer
                PinPointSettings.Default.Save()
            End Try
        End Sub

        <Fact>
        Public Sub InvalidNumberStopsTheSaveAndNamesTheField()
            Dim savedCallsign As String = PinPointSettings.Default.aprsMyCallsign
            Using dialog As New Global.PinPoint.Options()
                Dim boxes As List(Of String) = AnswerMessageBoxes(
                    Sub()
                        dialog.Show()
                        dialog.CallsignTextbox.Text = "K1ABC-7"
                        ' Not a number. The box is expected to name the icon size and switch to
                        ' the tab holding that field.
                        dialog.TextBox12.Text = "large"
                        dialog.OptionsOKButton.PerformClick()
                    End Sub)

                Dim box As String = Assert.Single(boxes)
                Assert.StartsWith("Invalid Input|", box)
                Assert.Contains("the icon size", box)
                Assert.Same(dialog.TabPage4, dialog.TabControl1.SelectedTab)
                ' The dialog stays open, and the callsign typed above is not saved.
                Assert.True(dialog.Visible)
                Assert.Equal(savedCallsign, PinPointSettings.Default.aprsMyCallsign)
            End Using
        End Sub

        <Fact>
        Public Sub PortListKeepsMonoSerialDeviceNames()
            ' A Mono device path comes back unchanged.
            Assert.Equal("/dev/ttyUSB0", Global.PinPoint.Options.GetPortNameFromEntry("/dev/ttyUSB0"))
            ' The text after the space is dropped and the name comes back upper case: "com3 (USB)"
            ' gives "COM3".
            Assert.Equal("COM3", Global.PinPoint.Options.GetPortNameFromEntry("com3 (USB)"))
        End Sub

        ''' <summary>
        ''' Runs the action while a timer closes every message box the dialog shows, and returns
        ''' them as "caption|text". Under Mono a message box is a form with its text in msgbox_text.
        ''' </summary>
        Private Shared Function AnswerMessageBoxes(action As Action) As List(Of String)
            Dim boxes As New List(Of String)
            Using timer As New Timer With {.Interval = 100}
                AddHandler timer.Tick,
                    Sub()
                        ' ToArray takes a snapshot, because closing a form changes
                        ' Application.OpenForms during the loop.
                        For Each openForm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                            If openForm.GetType().Name <> "MessageBoxForm" Then Continue For
                            Dim textField As FieldInfo = openForm.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                            ' When the text field is not found, only the caption is kept, followed
                            ' by "|".
                            boxes.Add(openForm.Text & "|" & If(textField Is Nothing, String.Empty, CStr(textField.GetValue(openForm))))
                            openForm.Close()
                        Next
                    End Sub
                timer.Start()
                action()
                ' Ticks reach the handler only while the action runs a message loop, such as a
                ' modal box.
                timer.Stop()
            End Using
            Return boxes
        End Function
    End Class
End Namespace
