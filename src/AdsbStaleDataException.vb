''' <summary>
''' A receiver that still answers but whose aircraft data has stopped changing.
''' </summary>
Public Class AdsbStaleDataException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
