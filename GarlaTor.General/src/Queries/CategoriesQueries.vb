' Reads and probes the category table through the environment's connection. The ID or description
' goes in as the @P1 parameter, and only the table name is formatted into the SQL text.
' ResolveForImport combines the ID check and the description lookup and never creates a record.
Imports Exact.Data

Namespace Queries
Public Class CategoriesQueries

    Public Const TABLE_NAME As String = "GarlaTorCategories"

    Private ReadOnly env As Exact.Core.Environment
    Private ReadOnly conn As EDLConnection

    ''' <summary>
    ''' Caches the environment's connection; every query in the class runs on it.
    ''' </summary>
    Public Sub New(ByRef env As Exact.Core.Environment)
        Me.env = env
        conn = env.Connection
    End Sub

    Public Function GetAllCategories() As List(Of Models.Category)
        Dim result As List(Of Models.Category) = Nothing
        ' Returns Nothing rather than an empty list when the query yields no rows, so callers must
        ' handle Nothing. Otherwise each row becomes a Category, in description order.
        Dim res As Object = conn.QueryUnsecure(String.Format("select ID, Description from {0} order by Description", TABLE_NAME))

        If Not (res Is Nothing) Then
            result = New List(Of Models.Category)
            For i = 0 To UBound(res)
                result.Add(New Models.Category() With {
                    .ID = Guid.Parse(res(i, 0).ToString),
                    .Description = res(i, 1)
                    })
            Next
        End If

        Return result
    End Function

    Public Function GetCategory(ID As Guid) As Models.Category
        If ID = Guid.Empty Then
            Return Nothing
        End If

        ' The result is read as one row by position: 0 is the ID, parsed from its string form, and
        ' 1 is the description.
        Dim res = conn.QueryUnsecure(String.Format("select ID, Description from {0} where ID = @P1", TABLE_NAME), ID, EDLQueryOptions.ScalarQuery)
        If (res Is Nothing) Then
            Return Nothing
        End If

        Return New Models.Category() With {
                    .ID = Guid.Parse(res(0).ToString),
                    .Description = res(1)
                    }
    End Function

    Public Function GetCategoryByDescription(Description As String) As Models.Category
        Dim trimmedDescription As String
        If String.IsNullOrWhiteSpace(Description) Then
            Return Nothing
        Else
            trimmedDescription = Description.Trim()
        End If

        ' Matches the trimmed description exactly; only one returned row is turned into a
        ' Category.
        Dim res = conn.QueryUnsecure(String.Format("select ID, Description from {0} where Description = @P1", TABLE_NAME), trimmedDescription, EDLQueryOptions.ScalarQuery)
        If (res Is Nothing) Then
            Return Nothing
        End If

        Return New Models.Category() With {
                    .ID = Guid.Parse(res(0).ToString),
                    .Description = res(1)
                    }
    End Function

    Public Function CategoryExists(ID As Guid) As Boolean
        If ID = Guid.Empty Then
            Return False
        End If

        ' With ExistsCheck, any non-Nothing result means a row was found; the selected value
        ' itself is never read.
        Dim res = conn.QueryUnsecure(String.Format("select 1 from {0} where ID = @P1", TABLE_NAME), ID, EDLQueryOptions.ExistsCheck)

        Return Not (res Is Nothing)
    End Function

    ''' <summary>
    ''' Uses the same ID-then-description order as EnsureCategory, but returns Guid.Empty instead of
    ''' creating a record when neither matches.
    ''' </summary>
    Public Function ResolveForImport(ID As Guid, Description As String) As Guid
        If CategoryExists(ID) Then
            Return ID
        End If

        Dim category = GetCategoryByDescription(Description)
        If Not (category Is Nothing) Then
            Return category.ID
        End If

        Return Guid.Empty
    End Function

End Class

End Namespace
