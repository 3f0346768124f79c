''' <summary>
''' The licence agreement shown on the first run (Main.checkFirstTimeRun). "I Accept" closes it
''' with DialogResult.Yes; "I Decline", Escape and the close box give any other result, which
''' ends the start.
''' </summary>
Public Class License

    ''' <summary>
    ''' The agreement, also shown in the About window.
    ''' </summary>
    Friend Shared ReadOnly AgreementText As String = String.Join(vbCrLf, {
        "PINPOINT APRS - LICENSE AGREEMENT",
        "",
        "Please read this agreement before using PinPoint. By choosing ""I Accept"" you agree to its terms. If you do not agree, choose ""I Decline"" and PinPoint will close.",
        "",
        "1. Use. You may install and use PinPoint on any number of computers, free of charge.",
        "",
        "2. Copies. You may copy and pass on PinPoint unchanged, together with this agreement. You may not sell it.",
        "",
        "3. Radio and internet. PinPoint can transmit through a connected radio and send your callsign, position and messages to internet servers. You are responsible for holding any licence that your country requires for these transmissions and for every transmission made with your callsign. APRS traffic is public.",
        "",
        "4. Maps and data. Maps, weather, warnings and other data are fetched from outside services under their own terms. Their availability and accuracy are not guaranteed.",
        "",
        "5. No warranty. PinPoint is provided ""as is"", without warranty of any kind. Do not rely on it for navigation or for the safety of life or property.",
        "",
        "6. Liability. The authors of PinPoint are not liable for any loss or damage arising from its use or from being unable to use it."})

    Public Sub New()
        InitializeComponent()
        AgreementTextBox.Text = AgreementText
    End Sub

End Class
