''' <summary>
''' Holds a symbol table and code with a description, defaulting to table "/" and code "&gt;".
''' </summary>
Public Class SymbolPair
    Public Property Table As String = "/"
    Public Property Code As String = ">"
    Public Property Description As String = ""
End Class
