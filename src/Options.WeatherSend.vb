Imports System.Net.Mail
Imports GMap.NET.WindowsForms
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

Partial Public Class Options
    Inherits System.Windows.Forms.Form

    ' Builds a WeatherSendContext reflecting the form's current (possibly unsaved) TNC
    ' slider states, station ownership, and local weather checklist. Does NOT mutate shared
    ' singleton state (_TNC_X_MODE, g_Station) - safe to call on every slider click.
    Private Function BuildWeatherSendContext() As WeatherSendContext
        ' HasPasscode trims before both comparisons, so "   " and " -1 " both give False, while "
        ' 12345 " gives True.
        Dim ctx As New WeatherSendContext With {
            .HasPasscode = TextBox10.Text.Trim <> String.Empty AndAlso TextBox10.Text.Trim <> "-1",
            .IsAprsIsBeaconOn = AprsIsBeaconPanel.IsBeaconChecked
        }
        ' The weather panel writes its own choices into the same ctx object, so the returned
        ' context combines passcode, beacon, checklist and TNC data from one call.
        _localWeatherPanel.FillSendContext(ctx)
        ' The fixed array always adds exactly two entries per call, TNC 1 before TNC 2. Each call
        ' starts from a new ctx, so repeated calls never accumulate duplicate TNC entries.
        For Each tncPanel As TncSettingsPanel In {Tnc1SettingsPanel, Tnc2SettingsPanel}
            ' Label appends the name in parentheses only when NameText is non-empty, e.g. TncLabel
            ' "TNC 1" with NameText "Home" gives "TNC 1 (Home)", and with an empty name just "TNC
            ' 1". IsLoRa is set from the TncSupportsExtendedSsid check on the selected type text.
            ctx.Tncs.Add(New WeatherSendTnc With {
                .Number = tncPanel.TncNumber,
                .IsInUse = tncPanel.IsTncActive,
                .Label = tncPanel.TncLabel & If(tncPanel.NameText = String.Empty, String.Empty, " (" & tncPanel.NameText & ")"),
                .IsKiss = tncPanel.IsKissSelected,
                .IsLoRa = TncSupportsExtendedSsid(tncPanel.TncTypeText),
                .IsReceiveOnly = tncPanel.IsReceiveOnlyType,
                .IsBeaconOn = tncPanel.IsRfBeaconRequested
            })
        Next
        ' The context is built fresh on every call and reflects only the controls' current values,
        ' which may differ from saved settings.
        Return ctx
    End Function

End Class
