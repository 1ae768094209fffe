' Maps an incoming category to a stored one during import. It first matches by ID, then by trimmed
' description, and creates a new record only when neither matches.
Namespace Queries
Public Module CategoriesImport

    ''' <summary>
    ''' Ensure the category. Create it when no category with a matching ID or description exists.
    ''' </summary>
    Public Function EnsureCategory(ByRef env As Exact.Core.Environment, ID As Guid, Description As String) As Guid
        ' An empty ID or a blank description returns Guid.Empty, and nothing is looked up or
        ' created.
        If ID = Guid.Empty OrElse (String.IsNullOrWhiteSpace(Description)) Then
            Return Guid.Empty
        End If

        Dim dbc = New CategoriesQueries(env)
        If Not dbc.CategoryExists(ID) Then
            ' The lookup trims the description and CreateCategory stores it trimmed. So "  Travel
            ' " matches an existing "Travel", and that record's ID replaces the incoming one.
            Dim existingRecord = dbc.GetCategoryByDescription(Description)
            If Not existingRecord Is Nothing Then
                ID = existingRecord.ID
            Else
                ID = CreateCategory(env, ID, Description)
            End If
        End If

        Return ID
    End Function

    Private Function CreateCategory(ByRef env As Exact.Core.Environment, ID As Guid, Description As String) As Guid
        Dim tableName = CategoriesQueries.TABLE_NAME
        Dim bc As Exact.Repository.BusinessComponent = New Exact.Repository.BusinessComponent(env, tableName)
        bc.AddNew(Nothing, Nothing)
        bc.Prop("ID").Value = ID
        bc.Prop("Description").Value = Description.Trim()
        bc.Update(False)
        Return ID
    End Function
End Module


End Namespace
