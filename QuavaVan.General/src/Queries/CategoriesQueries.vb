' Loads all categories from GarlaTorCategories, ordered by description, into category models using
' the connection captured from the environment at construction.
Imports Exact.Core
Imports Exact.Data

Namespace Queries
    Public Class CategoriesQueries
        ReadOnly env As Environment
        ReadOnly conn As EDLConnection

        Public Sub New(ByRef env As Environment)
            Me.env = env
            Me.conn = env.Connection
        End Sub

        Public Function GetAllCategories() As List(Of GarlaTor.General.Models.Category)
            Dim retVal As List(Of GarlaTor.General.Models.Category) = Nothing
            Dim qry As New QueryBuilder(conn)
            qry.Select = "ID, Description"
            qry.From = "GarlaTorCategories"
            qry.OrderBy = "Description"
            Dim result As Object = conn.Query(qry)
            ' No data yields Nothing rather than an empty list, so callers must check for Nothing
            ' before iterating.
            If result IsNot Nothing Then

                retVal = New List(Of GarlaTor.General.Models.Category)()
                For i As Integer = 0 To UBound(result)
                    ' Column 0 must hold GUID text. Guid.Parse throws otherwise, and the whole
                    ' call fails.
                    retVal.Add(New GarlaTor.General.Models.Category With {
                        .ID = Guid.Parse(result(i, 0).ToString()),
                        .Description = result(i, 1)
                    })
                Next

            End If

            Return retVal

        End Function

    End Class
End Namespace
