''' <summary>
''' An HTTP answer with a status outside 200-299. StatusCode lets the callers treat 401, 403, 404
''' and 429 on their own.
''' </summary>
Public Class AdsbHttpException
    Inherits Exception

    Public ReadOnly Property StatusCode As Integer

    ''' <summary>For example 429 and "Too Many Requests" give the message "HTTP 429 Too Many Requests".</summary>
    Public Sub New(status As Integer, description As String)
        MyBase.New("HTTP " & status & If(String.IsNullOrEmpty(description), String.Empty, " " & description))
        _StatusCode = status
    End Sub
End Class
