''' <summary>
''' The system details written in the debug log's startup banner, named after the fields of the
''' Win32_OperatingSystem and Win32_ComputerSystem classes. System.Management is not available, so
''' each value comes from Environment where it offers one and is "unknown" otherwise.
''' </summary>
Friend NotInheritable Class clsWMI
    Private Const UnknownText As String = "unknown"

    Friend ReadOnly Property WindowsDirectory As String = OrUnknown(Environment.GetFolderPath(Environment.SpecialFolder.Windows))
    Friend ReadOnly Property ComputerName As String = OrUnknown(Environment.MachineName)
    Friend ReadOnly Property Manufacturer As String = UnknownText
    Friend ReadOnly Property Model As String = UnknownText
    Friend ReadOnly Property OsName As String = OrUnknown(Environment.OSVersion.Platform.ToString())
    Friend ReadOnly Property OSVersion As String = OrUnknown(Environment.OSVersion.Version.ToString())
    Friend ReadOnly Property SystemType As String = If(Environment.Is64BitOperatingSystem, "x64-based PC", "X86-based PC")
    Friend ReadOnly Property TotalPhysicalMemory As String = UnknownText

    Private Shared Function OrUnknown(value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), UnknownText, value)
    End Function
End Class
