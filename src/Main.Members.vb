Partial Public Class Main
    Inherits Form

    ''' <summary>
    ''' The callsign of the station whose context menu was opened last (the map marker's tag), for
    ''' the forms that act on that station, such as tacticalcalledit.
    ''' </summary>
    Friend Shared ReadOnly Property ContextMenuCallsign As String
        Get
            Return _contextMenuCallsign
        End Get
    End Property

    ''' <summary>
    ''' "Vendor Model" of the device that uses the tocall, from the device database; "" when the
    ''' tocall is unknown or the database could not be read.
    ''' </summary>
    Private Function DescribeDevice(tocall As String) As String
        Dim device As AprsDevice = _aprsDeviceIdentifier.IdentifyByTocall(tocall)
        If device Is Nothing Then Return ""
        Return (device.Vendor & " " & device.Model).Trim()
    End Function

    ''' <summary>Opens the ADS-B areas window with the clicked area selected.</summary>
    Private Sub ShowAdsbAreaList(areaId As String)
        ShowAdsbAreasDialog(Me, areaId)
    End Sub
End Class
