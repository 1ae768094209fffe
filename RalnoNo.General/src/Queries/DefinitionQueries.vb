' Reads definitions for a list screen by building one SQL query from a command object, then maps
' each result row to a Definition model. The command's GroupID chooses between all definitions,
' only ungrouped ones, or one group's members. Its status flags add an OR filter. The column order
' in the SELECT must match the DefFields enum, because rows are read by position.
Imports Exact.Core
Imports Exact.Data

Namespace Queries
Public Class DefinitionQueries
    ''' <summary>
    ''' Taken once from the environment in the constructor and used for every query this instance
    ''' builds.
    ''' </summary>
    ReadOnly conn As EDLConnection

    Public Sub New(ByRef env As Environment)
        conn = env.Connection
    End Sub

    Public Function GetDefinitions(cmd As GetDefinitionsCommand) As List(Of Models.Definition)
        ' Validate arguments
        If cmd Is Nothing Then
            Throw New ArgumentNullException("cmd")
        End If

        ' Build query
        Dim q As New Exact.Data.QueryBuilder(conn)
        With q
            .AppendSelect("d.ID, d.HID, d.Title, d.Status, dd.TermID, dd.Description, d.LastRun")
            .From = "RalnoNoDefs d"
            ' The inner join supplies the status description and term. A definition whose status
            ' code has no matching row there drops out of the result.
            .AppendFrom(JoinType.Inner, "DDTests dd", "dd.TableName = 'RalnoNoDefs' and dd.FieldName = 'Status' and dd.DatabaseChar = d.Status")
            If cmd.GroupID.HasValue Then
                ' Guid.Empty means "no group". A left join followed by an IS NULL filter keeps
                ' only definitions with no group link. Any other value uses an inner join to keep
                ' that group's members.
                If cmd.GroupID.Value = Guid.Empty Then
                    .AppendFrom(JoinType.Left, "RalnoNoGroupDefs gd", "gd.DefID = d.ID")
                Else
                    .AppendFrom(JoinType.Inner, "RalnoNoGroupDefs gd", "gd.DefID = d.ID")
                End If
            End If
            ' The chosen statuses are combined with OR. If no flag is set, no status filter is
            ' added and every status is returned.
            If cmd.Include_Status_Dev OrElse cmd.Include_Status_Test OrElse cmd.Include_Status_Released OrElse cmd.Include_Status_Archived Then
                Dim statfilt = New Exact.Data.OrBuilder(conn)
                With statfilt
                    If cmd.Include_Status_Dev Then .AppendWhere("d.Status", "D")
                    If cmd.Include_Status_Test Then .AppendWhere("d.Status", "T")
                    If cmd.Include_Status_Released Then .AppendWhere("d.Status", "R")
                    If cmd.Include_Status_Archived Then .AppendWhere("d.Status", "A")
                End With
                .AppendWhere(statfilt)
            End If
            If cmd.GroupID.HasValue Then
                If cmd.GroupID.Value = Guid.Empty Then
                    .AppendWhere("gd.GroupID", Exact.Data.Operators.IsNull, Nothing)
                Else
                    .AppendWhere("gd.GroupID", cmd.GroupID.Value)
                End If
            End If
            If cmd.GroupID.HasValue Then
                If cmd.GroupID.Value = Guid.Empty Then
                    .OrderBy = "d.Title"
                Else
                    ' Group members follow the group's own display order, with title breaking
                    ' ties.
                    .OrderBy = "gd.DisplayOrder, d.Title"
                End If
            Else
                .OrderBy = "d.Title"
            End If
        End With
        Dim data = conn.Query(q)
        ' A Nothing result is passed back as Nothing, not as an empty list, so callers must check
        ' for it.
        If data Is Nothing Then Return Nothing

        ' Process query result
        Dim defs = New List(Of Models.Definition)
        For x = 0 To UBound(data, 1)
            Dim def = New Models.Definition With {
                .ID = Guid.Parse(data(x, DefFields.ID).ToString),
                .HID = data(x, DefFields.HID),
                .Title = data(x, DefFields.Title),
                .StatusCode = data(x, DefFields.StatusCode),
                .Status = data(x, DefFields.StatusDescription),
                .StatusTermID = data(x, DefFields.StatusTermID),
                .LastRun = data(x, DefFields.LastRun)
            }
            defs.Add(def)
        Next
        Return defs
    End Function

    ''' <summary>
    ''' Positions of the SELECT columns in each row. For example, StatusTermID is 4 and matches
    ''' dd.TermID, the fifth selected column. Reordering either side breaks the mapping.
    ''' </summary>
    Private Enum DefFields
        ID
        HID
        Title
        StatusCode
        StatusTermID
        StatusDescription
        LastRun
    End Enum

    Public Class GetDefinitionsCommand
        Public Property GroupID As Guid?
        Public Property Include_Status_Dev As Boolean = False
        Public Property Include_Status_Test As Boolean = False
        Public Property Include_Status_Released As Boolean = False
        Public Property Include_Status_Archived As Boolean = False
    End Class
End Class
End Namespace
