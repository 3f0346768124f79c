''' <summary>
''' A device from the APRS device database (tocalls.pretty.json), as AprsDeviceIdentifier finds it
''' by tocall or Mic-E code. Missing fields are empty strings.
''' </summary>
Friend NotInheritable Class AprsDevice
    Friend ReadOnly Property Vendor As String
    Friend ReadOnly Property Model As String
    Friend ReadOnly Property DeviceClass As String
    Friend ReadOnly Property Os As String
    ''' <summary>The Mic-E code the device was found under; empty for a tocall.</summary>
    Friend ReadOnly Property MicESuffix As String

    Friend Sub New(vendor As String, model As String, deviceClass As String, os As String, micESuffix As String)
        Me.Vendor = vendor
        Me.Model = model
        Me.DeviceClass = deviceClass
        Me.Os = os
        Me.MicESuffix = micESuffix
    End Sub
End Class
