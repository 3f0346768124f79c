''' <summary>
''' Welcome and getting-started notes, shown once after the licence is accepted on the first run;
''' the Options window follows it.
''' </summary>
Public Class WelcomeForm
    Inherits NoticeForm

    Public Sub New()
        MyBase.New("Welcome to PinPoint APRS", New Size(560, 330),
            "Welcome to PinPoint APRS.",
            "",
            "When you close this window the Options window opens. Enter at least your callsign and your position there; add your APRS-IS passcode to send on the internet, and set up your TNC or GPS if you have one.",
            "",
            "Then use Tools > Connect APRS-IS or Tools > Connect TNC to see the stations around you on the map and in View > Last Heard.",
            "",
            "Press F1 to send your position, F6 to send a message and F2 to open Options again at any time.",
            "",
            "Problems and notices are listed in View > Events; the status bar shows how many are new.")
    End Sub

End Class
