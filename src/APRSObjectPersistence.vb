Imports Newtonsoft.Json
Imports System.Text

''' <summary>
''' Each property is the JSON form of one saved object. When a property is missing from the file,
''' its initializer value is kept. The three send flags can be Nothing, which is written as null.
''' </summary>
Public Class APRSObjectRecord
    Public Property ObjectName As String = ""
    Public Property ShowTooltip As Boolean = False
    Public Property SymbolTable As String = "/"
    Public Property SymbolID As String = "-"
    Public Property Comment As String = ""
    Public Property IntervalMinutes As Integer = 10
    Public Property Latitude As Double = 0.0
    Public Property Longitude As Double = 0.0
    Public Property Altitude As Double = 0.0
    Public Property LastBeacon As DateTime = DateTime.MinValue
    Public Property IsSentOnTnc1 As Boolean?
    Public Property IsSentOnTnc2 As Boolean?
    Public Property IsSentToAprsIs As Boolean?
End Class

Public NotInheritable Class APRSObjectPersistence
    Private Const FILE_NAME As String = "PinPointAprsObjects.json"

    Public Shared Function GetDefaultFilePath() As String
        Return DataLocationService.GetFilePath(FILE_NAME)
    End Function

    ''' <summary>
    ''' Only the fields copied here are saved; anything else on Main.APRSObject is not written. The
    ''' records are written as indented UTF-8 JSON through SafeFile.WriteAllTextSafely.
    ''' </summary>
    Public Shared Sub Save(objects As IEnumerable(Of Main.APRSObject), filePath As String)
        Dim records As New List(Of APRSObjectRecord)()

        For Each obj As Main.APRSObject In objects
            records.Add(New APRSObjectRecord() With {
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
        SafeFile.WriteAllTextSafely(filePath, json, Encoding.UTF8)
    End Sub

    Public Shared Function Load(filePath As String) As List(Of APRSObjectRecord)
        Dim status As SafeFileLoadStatus = Nothing
        ' The load status is never examined. Whenever LoadJson yields Nothing, the caller gets an
        ' empty list instead.
        Return If(SafeFile.LoadJson(Of List(Of APRSObjectRecord))(filePath, status), New List(Of APRSObjectRecord)())
    End Function
End Class
