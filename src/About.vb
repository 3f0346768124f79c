''' <summary>
''' View > Credits, Copyrights and License: who made PinPoint, the copyrights of the data it shows,
''' and the licence agreement accepted on the first run.
''' </summary>
Public Class About
    Inherits NoticeForm

    Public Sub New()
        MyBase.New("Credits, Copyrights and License", New Size(620, 460),
            "PinPoint APRS, version " & My.Application.Info.Version.ToString(),
            "",
            "CREDITS",
            "PinPoint is written by the PinPoint authors, with thanks to the amateur radio operators who tested it and reported problems.",
            "",
            "COPYRIGHTS",
            "PinPoint: copyright (c) the PinPoint authors.",
            "Map tiles, weather radar, weather alerts, wildfire data, satellite elements and aircraft positions are the property of the services that publish them and are shown under their terms.",
            "Station positions, messages and weather reports belong to the stations that send them.",
            "",
            License.AgreementText)
    End Sub

End Class
