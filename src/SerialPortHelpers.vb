''' <summary>
''' Treats I/O, invalid-operation and access-denied exceptions as a lost serial port, and defines a
''' 250 ms backoff after read errors.
''' </summary>
Module SerialPortHelpers

    Friend Const SerialReadErrorBackoffMs As Integer = 250

    Friend Function IsSerialPortLostException(ex As Exception) As Boolean

        Return TypeOf ex Is IO.IOException OrElse
            TypeOf ex Is InvalidOperationException OrElse
            TypeOf ex Is UnauthorizedAccessException

    End Function

End Module
