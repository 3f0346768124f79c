' Holds Main's last-heard entries along with the current sort column and direction.
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel
Imports System.Collections.Generic

Partial Public Class Main

    ''' <summary>
    ''' Each key holds at most one entry.
    ''' </summary>
    Dim LastHeardEntries As New Dictionary(Of String, LastHeardEntryInfo)

    ' Current sort column and direction
    Private currentSortColumn As String = ""
    Private currentSortDirection As System.ComponentModel.ListSortDirection = System.ComponentModel.ListSortDirection.Ascending

End Class
