Imports System.Web.Script.Serialization

''' <summary>
''' The rows of a list for Excel, read from the list's JSON (an array of objects): one column per
''' field, in the order the fields first appear. Rows whose EmphasisField is true are written bold.
''' </summary>
Public Class ExcelGrid
    Public Property Columns As New List(Of ExcelGridColumn)
    Public Property Rows As New List(Of Dictionary(Of String, Object))
    Public Property EmphasisField As String

    Public Shared Function FromJson(json As String) As ExcelGrid
        Dim grid As New ExcelGrid
        If String.IsNullOrWhiteSpace(json) Then Return grid
        Dim serializer As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
        For Each row In serializer.Deserialize(Of List(Of Dictionary(Of String, Object)))(json)
            grid.Rows.Add(row)
            For Each field In row.Keys
                If Not grid.Columns.Exists(Function(c) c.Field = field) Then grid.Columns.Add(New ExcelGridColumn With {.Field = field, .Header = field})
            Next
        Next
        Return grid
    End Function
End Class

Public Class ExcelGridColumn
    Public Property Field As String
    Public Property Header As String
End Class
