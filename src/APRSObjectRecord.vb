Option Strict On
Option Explicit On
Imports Newtonsoft.Json

''' <summary>
''' On-disk DTO for persisting user-defined APRS objects between sessions. Property names align
''' 1:1 with the fields in <see cref="Main.APRSObject"/> so persistence stays a mechanical
''' copy.
''' </summary>
Public Class APRSObjectRecord
    ''' <summary>
    ''' When a key is absent from the JSON, deserialization keeps these initializer values.
    ''' </summary>
    Public Property ObjectName As String = ""
    Public Property ShowTooltip As Boolean = False
    Public Property SymbolTable As String = "/"
    Public Property SymbolID As String = "-"
    Public Property Comment As String = ""
    Public Property IntervalMinutes As Integer = 10
    Public Property Latitude As Double = 0.0
    Public Property Longitude As Double = 0.0
    Public Property Altitude As Double = 0.0
    ''' <summary>
    ''' Nothing here is Date.MinValue, not a null.
    ''' </summary>
    Public Property LastBeacon As Date = Nothing
    ''' <summary>
    ''' Nullable, so a file without these keys loads as Nothing, which stays distinct from False.
    ''' </summary>
    Public Property IsSentOnTnc1 As Boolean?
    Public Property IsSentOnTnc2 As Boolean?
    Public Property IsSentToAprsIs As Boolean?
End Class

''' <summary>
''' Loads and saves the user-defined APRS object catalog as JSON in the
''' user's Documents folder.
''' </summary>
Public NotInheritable Class APRSObjectPersistence
    Private Const FILE_NAME As String = "PinPointAprsObjects.json"

    ''' <summary>
    ''' Default on-disk location: <c>PinPointAprsObjects.json</c> in the user's Documents folder.
    ''' </summary>
    Public Shared Function GetDefaultFilePath() As String
        ' SpecialFolder.Personal resolves to the user's Documents folder.
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), FILE_NAME)
    End Function

    ''' <summary>
    ''' Writes the supplied objects to <paramref name="filePath"/> as
    ''' UTF-8 JSON, overwriting any previous file content.
    ''' </summary>
    Public Shared Sub Save(objects As IEnumerable(Of Main.APRSObject), filePath As String)
        Dim records As New List(Of APRSObjectRecord)
        ' A null collection throws here, before any file is touched.
        For Each obj In objects
            records.Add(New APRSObjectRecord With {
                .ObjectName = obj.objectName,
                .ShowTooltip = obj.showTooltip,
                .SymbolTable = obj.symboltable,
                .SymbolID = obj.symbolID,
                .Comment = obj.comment,
                .IntervalMinutes = obj.intervalMinutes,
                .Latitude = obj.latitude,
                .Longitude = obj.longitude,
                .Altitude = obj.altitude,
                .LastBeacon = obj.lastBeacon,
                .IsSentOnTnc1 = obj.isSentOnTnc1,
                .IsSentOnTnc2 = obj.isSentOnTnc2,
                .IsSentToAprsIs = obj.isSentToAprsIs
            })
        Next
        Dim json As String = JsonConvert.SerializeObject(records, Formatting.Indented)
        ' Encoding.UTF8 writes a byte-order mark, and Load reads it back with the same encoding.
        System.IO.File.WriteAllText(filePath, json, System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Reads a previously-saved object catalog from <paramref name="filePath"/>.
    ''' Missing, empty or malformed files return an empty list.
    ''' </summary>
    Public Shared Function Load(filePath As String) As List(Of APRSObjectRecord)
        If Not System.IO.File.Exists(filePath) Then Return New List(Of APRSObjectRecord)
        Try
            Dim json As String = System.IO.File.ReadAllText(filePath, System.Text.Encoding.UTF8)
            If String.IsNullOrWhiteSpace(json) Then Return New List(Of APRSObjectRecord)
            ' A JSON document of just "null" deserializes to Nothing, which the next line turns
            ' into an empty list.
            Dim objects As List(Of APRSObjectRecord) = JsonConvert.DeserializeObject(Of List(Of APRSObjectRecord))(json)
            Return If(objects, New List(Of APRSObjectRecord))
        Catch ex As Exception
            Return New List(Of APRSObjectRecord)
        End Try
    End Function
End Class
