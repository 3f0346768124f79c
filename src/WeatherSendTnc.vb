''' <summary>
'''   What the Send My Weather panel needs to know about a TNC, decoupled
'''   from the TNC settings controls so it can be verified with a unit test.
''' </summary>
Friend NotInheritable Class WeatherSendTnc

    ''' <summary>
    ''' GetTnc matches this against 1 for the first box and 2 for the second.
    ''' </summary>
    Property Number As Integer

    ''' <summary>
    ''' When this is False, the TNC's box is hidden and the TNC is skipped by validation and the
    ''' beacon warning.
    ''' </summary>
    Property IsInUse As Boolean

    ''' <summary>
    ''' Shown as the box's text and quoted in every reason and warning.
    ''' </summary>
    Property Label As String = ""

    Property IsKiss As Boolean
    Property IsLoRa As Boolean
    Property IsReceiveOnly As Boolean

    ' Whether my position beacons are sent over this TNC.
    Property IsBeaconOn As Boolean

End Class
