''' <summary>
'''   The rules that decide whether a weather report can be sent over a TNC
'''   and, when it cannot, why. The settings panel shows the same reasons.
''' </summary>
Friend NotInheritable Class LocalWeatherSendRules
    ''' <summary>
    ''' The private constructor leaves only the shared GetTncReason.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    '''   Returns the reason the weather cannot be sent over the TNC; the empty
    '''   string when it can.
    ''' </summary>
    Friend Shared Function GetTncReason(ByVal isSeparateStation As Boolean, ByVal isKiss As Boolean, ByVal isLoRa As Boolean, ByVal isReceiveOnly As Boolean, ByVal tncLabel As String, ByVal weatherCallsign As String) As String
        ' A receive-only TNC can listen but is barred from sending, and that
        ' holds whether or not the weather station is a separate callsign.
        If isReceiveOnly Then
            ' This is checked first, so a receive-only TNC is reported even when the weather is
            ' part of my station. For example, "TNC 2" gives "TNC 2 can only receive."
            Return tncLabel & " can only receive."
        End If

        ' Past this point the text-mode and SSID checks apply only to a separate weather station.
        If Not isSeparateStation Then
            ' As part of my own station the weather travels in my
            ' own reports.
            Return String.Empty
        End If

        ' The TNC must be either KISS or LoRa.
        If Not (isKiss OrElse isLoRa) Then
            Return tncLabel & " is in text mode, so it can't send as the weather station. Switch it to KISS mode if it has one."
        End If

        ' Over AX.25 the weather station's callsign must carry a usable SSID.
        ' A LoRa module carries no AX.25 layer and therefore no SSID.
        If Not isLoRa Then
            ' When ParseCallsign returns False, the message names the weather callsign exactly as
            ' it was given.
            If Not Options.ParseCallsign(weatherCallsign, String.Empty, String.Empty, True) Then
                Return tncLabel & " can't carry the SSID of " & weatherCallsign &
                       ". Use a number from 1 to 15 after the dash."
            End If
        End If

        ' An empty result is what lets the panel enable the TNC's box and lets validation count
        ' the TNC as able to send.
        Return String.Empty
    End Function

End Class
