' Loads configurable bulk actions for a list from the AlreTorListActions and
' AlreTorListActionParams tables and runs one of them over a set of selected row keys. The shared
' GetActions and GetAction queries pass each row through MapAction, which also loads the action's
' ordered parameters. UserMayExecute then gates access by role. An instance built from an
' Environment runs Execute. For every key, Execute calls the configured stored procedure with
' resolved parameters and then each configured execute table, all under one fresh session GUID per
' key. Failures for a key are collected rather than thrown, and a BulkResult summarises counts,
' errors and a templated message.
Imports Exact.Core
Imports Exact.Data
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports QuavaVan.General

Public Class BulkActionWorker
    ''' <summary>
    ''' Placeholders usable as parameter values. ResolveValue replaces them, ignoring case, with the
    ''' current key, the session GUID for that key or the environment's ResourceID.
    ''' </summary>
    Public Const SPECIAL_KEY As String = "@_Key"
    Public Const SPECIAL_SESSION As String = "@_SessionID"
    Public Const SPECIAL_USER As String = "@_CurrentUser"

    ''' <summary>
    ''' Ordinals must match the column order in SELECT_COLUMNS, because MapAction indexes rows by
    ''' these values. The 19 members give indexes 0 to 18.
    ''' </summary>
    Private Enum Fields
        ID
        EasyListID
        SortOrder
        Caption
        CaptionID
        CaptionSuffix
        CaptionSuffixID
        Enabled
        RoleIDs
        StoredProcedure
        ExecuteTable1
        ExecuteTable2
        ExecuteTable3
        ExecuteTable4
        ExecuteTable5
        ConfirmText
        ConfirmTermID
        ResultMessage
        ShowErrors
    End Enum

    ''' <summary>
    ''' Adding a column here needs a matching Fields member at the same position and a wider 0 to 18
    ''' copy in GetActions.
    ''' </summary>
    Private Const SELECT_COLUMNS As String = "a.ID, a.EasyListID, a.SortOrder, a.Caption, a.CaptionID, a.CaptionSuffix, " &
        "a.CaptionSuffixID, a.Enabled, a.RoleIDs, a.StoredProcedure, a.ExecuteTable1, a.ExecuteTable2, a.ExecuteTable3, " &
        "a.ExecuteTable4, a.ExecuteTable5, a.ConfirmText, a.ConfirmTermID, a.ResultMessage, a.ShowErrors"

#Region "Inner classes"

    ''' <summary>
    ''' In-memory form of one action row. ExecuteTables holds only the non-blank ExecuteTable1 to 5
    ''' values, trimmed, in column order, and Params holds the rows from AlreTorListActionParams.
    ''' </summary>
    Public Class BulkAction
        Public Property ID As String
        Public Property EasyListID As String
        Public Property SortOrder As Integer
        Public Property Caption As String
        Public Property CaptionID As Integer
        Public Property CaptionSuffix As String
        Public Property CaptionSuffixID As Integer
        Public Property Enabled As Boolean
        Public Property RoleIDs As New List(Of Integer)
        Public Property StoredProcedure As String
        Public Property ExecuteTables As New List(Of String)
        Public Property ConfirmText As String
        Public Property ConfirmTermID As Integer
        Public Property ResultMessage As String
        Public Property ShowErrors As Boolean
        Public Property Params As New List(Of BulkActionParam)
    End Class

    Public Class BulkActionParam
        Public Property Name As String
        Public Property Value As String
    End Class

    ''' <summary>
    ''' Returned by Execute. When a validation check fails early, only Message is set, so Success
    ''' and Refresh stay False and both counts stay zero.
    ''' </summary>
    Public Class BulkResult
        Public Property Success As Boolean
        ''' <summary>True wanneer minstens één sleutel gelukt is; de pagina ververst dan.</summary>
        Public Property Refresh As Boolean
        Public Property Message As String
        Public Property Succeeded As Integer
        Public Property Failed As Integer
        Public Property Errors As New List(Of String)
        ''' <summary>Mag de gebruiker de foutdetails (de Errors-lijst) te zien krijgen?</summary>
        Public Property ShowErrors As Boolean
    End Class

#End Region

#Region "Static methods"

    Public Shared Function GetActions(ByRef env As Environment, ByRef conn As EDLConnection, easyListID As String,
                                      Optional onlyEnabled As Boolean = True) As List(Of BulkAction)
        Dim result As New List(Of BulkAction)
        ' A blank list ID returns an empty list without querying.
        If (String.IsNullOrWhiteSpace(easyListID)) Then Return result

        Dim qb As New QueryBuilder(conn)
        With qb
            .Select = SELECT_COLUMNS
            .From = "AlreTorListActions a"
            .AppendWhereParameter("a.EasyListID", 1)
            ' Without onlyEnabled, disabled actions are returned too, but UserMayExecute still
            ' refuses them.
            If (onlyEnabled) Then .AppendWhere("a.Enabled", 1)
            .OrderBy = "a.SortOrder, a.Caption"
        End With

        Dim data As Object = conn.Query(qb, easyListID, EDLQueryOptions.None, Nothing, -1)
        If (data Is Nothing) Then Return result

        ' data is indexed (row, column), and UBound gives the last row index. Each row's 19
        ' columns are copied into a flat array so MapAction can address them through Fields.
        For i As Integer = 0 To UBound(data)
            Dim row(18) As Object
            For c As Integer = 0 To 18
                row(c) = data(i, c)
            Next
            result.Add(MapAction(conn, row))
        Next

        Return result
    End Function

    Public Shared Function GetAction(ByRef env As Environment, ByRef conn As EDLConnection, actionID As String) As BulkAction
        If (String.IsNullOrWhiteSpace(actionID)) Then Return Nothing

        Dim qb As New QueryBuilder(conn)
        With qb
            .Select = SELECT_COLUMNS
            .From = "AlreTorListActions a"
            .AppendWhereParameter("a.ID", 1)
        End With

        ' With SingleResult the returned value is used directly as the row array for MapAction,
        ' with no per-row copy as in GetActions.
        Dim data As Object = conn.Query(qb, actionID, EDLQueryOptions.SingleResult, Nothing, -1)
        If (data Is Nothing) Then Return Nothing

        Return MapAction(conn, data)
    End Function

    ''' <summary>
    ''' Nulls and DBNull become Nothing for text and 0 for numbers. Enabled and ShowErrors are true
    ''' for any nonzero value. Each call runs one extra query for the action's parameters, so
    ''' GetActions costs one query plus one per action.
    ''' </summary>
    Private Shared Function MapAction(ByRef conn As EDLConnection, row() As Object) As BulkAction
        Dim result As New BulkAction
        result.ID = AsText(row(Fields.ID))
        result.EasyListID = AsText(row(Fields.EasyListID))
        result.SortOrder = AsInt(row(Fields.SortOrder))
        result.Caption = AsText(row(Fields.Caption))
        result.CaptionID = AsInt(row(Fields.CaptionID))
        result.CaptionSuffix = AsText(row(Fields.CaptionSuffix))
        result.CaptionSuffixID = AsInt(row(Fields.CaptionSuffixID))
        result.Enabled = (AsInt(row(Fields.Enabled)) <> 0)
        result.RoleIDs = MultiSelectHelper.MultiSelectToInteger(AsText(row(Fields.RoleIDs)))
        result.StoredProcedure = AsText(row(Fields.StoredProcedure))
        result.ConfirmText = AsText(row(Fields.ConfirmText))
        result.ConfirmTermID = AsInt(row(Fields.ConfirmTermID))
        result.ResultMessage = AsText(row(Fields.ResultMessage))
        result.ShowErrors = (AsInt(row(Fields.ShowErrors)) <> 0)

        For Each col As Fields In {Fields.ExecuteTable1, Fields.ExecuteTable2, Fields.ExecuteTable3, Fields.ExecuteTable4, Fields.ExecuteTable5}
            Dim value As String = AsText(row(col))
            If (Not String.IsNullOrWhiteSpace(value)) Then result.ExecuteTables.Add(value.Trim)
        Next

        Dim qb As New QueryBuilder(conn)
        With qb
            .Select = "p.ParamName, p.Value"
            .From = "AlreTorListActionParams p"
            .AppendWhereParameter("p.ActionID", 1)
            .OrderBy = "p.SortOrder, p.ParamName"
        End With

        ' Parameters are ordered by SortOrder, then by name, and this order decides the @P
        ' numbering in ExecuteStoredProcedure.
        Dim data As Object = conn.Query(qb, result.ID, EDLQueryOptions.None, Nothing, -1)
        If (data IsNot Nothing) Then
            For i As Integer = 0 To UBound(data)
                result.Params.Add(New BulkActionParam With {
                                  .Name = AsText(data(i, 0)),
                                  .Value = AsText(data(i, 1))})
            Next
        End If

        Return result
    End Function

    Private Shared Function AsText(o As Object) As String
        If (o Is Nothing OrElse Convert.IsDBNull(o)) Then Return Nothing
        Return o.ToString
    End Function

    ''' <summary>
    ''' Values that don't parse as a whole integer, such as "2.5", give 0, and so do nulls.
    ''' </summary>
    Private Shared Function AsInt(o As Object) As Integer
        If (o Is Nothing OrElse Convert.IsDBNull(o)) Then Return 0
        Dim intValue As Integer
        If (Integer.TryParse(o.ToString, intValue)) Then Return intValue
        Return 0
    End Function

    ''' <summary>
    ''' A disabled action is refused whatever its roles. An enabled action with no roles is open to
    ''' every user. Otherwise membership in any one listed role is enough.
    ''' </summary>
    Public Shared Function UserMayExecute(ByRef env As Environment, action As BulkAction) As Boolean
        If (action Is Nothing OrElse Not action.Enabled) Then Return False
        If (action.RoleIDs.Count = 0) Then Return True

        For Each roleID In action.RoleIDs
            If (env.IsUserInRole(roleID, "", "", 3)) Then Return True
        Next

        Return False
    End Function

#End Region

    Private ReadOnly env As Environment
    Private ReadOnly conn As EDLConnection

    Public Sub New(ByRef env As Environment)
        Me.env = env
        Me.conn = env.Connection
    End Sub

    ''' <summary>Voert een bulkactie uit voor de meegegeven lijst-sleutels.</summary>
    Public Function Execute(action As BulkAction, keys As List(Of String)) As BulkResult
        Dim result As New BulkResult

        If (action Is Nothing) Then
            result.Message = "De actie is niet gevonden."
            Return result
        End If
        If (keys Is Nothing OrElse keys.Count = 0) Then
            result.Message = "Er zijn geen regels aangevinkt."
            Return result
        End If
        If (String.IsNullOrWhiteSpace(action.StoredProcedure)) Then
            result.Message = "Bij deze actie is geen stored procedure ingesteld."
            Return result
        End If

        ' Keys are processed independently. Blank keys are skipped without being counted. An
        ' exception for one key is recorded and logged, and the loop continues with the next key.
        For Each key In keys
            If (String.IsNullOrWhiteSpace(key)) Then Continue For

            ' A new GUID for each key links that key's stored procedure call and execute tables,
            ' and it appears in the log entry.
            Dim session As Guid = Guid.NewGuid
            Try
                ExecuteStoredProcedure(action, key, session)

                ' Execute tables run only after the procedure has succeeded for this key, in their
                ' configured order. A failure in any of them marks the key as failed, even though
                ' the procedure has already run.
                If (action.ExecuteTables.Count > 0) Then
                    Dim helper As New ExecuteTableHelper(env)
                    For Each tableName In action.ExecuteTables
                        helper.ExecuteTable(tableName, session)
                    Next
                End If

                result.Succeeded += 1
            Catch ex As Exception
                result.Failed += 1
                Dim message As String = ex.Message
                ' The inner exception's message is appended, as in "Outer. Inner", so wrapped
                ' database errors stay visible.
                If (ex.InnerException IsNot Nothing) Then message &= ". " & ex.InnerException.Message
                result.Errors.Add($"{key}: {message}")
                env.LogError(System.Web.HttpContext.Current,
                             $"EasyList bulkactie '{action.Caption}' ({action.ID}), sleutel {key}, sessie {session:B}: {message}")
            End Try
        Next

        ' Success needs zero failures and Refresh needs at least one success. A mixed run with 2
        ' succeeded and 1 failed therefore gives Success False and Refresh True.
        result.Success = (result.Failed = 0)
        result.Refresh = (result.Succeeded > 0)
        result.ShowErrors = action.ShowErrors

        result.Message = BuildResultMessage(action.ResultMessage, result.Succeeded, result.Failed)
        Return result
    End Function

    ''' <summary>
    ''' Without a template the message reads like "3 gelukt, 1 niet gelukt.". Otherwise
    ''' {{successcount}} and {{errorcount}} are replaced, ignoring case and inner spaces, so "{{
    ''' SuccessCount }} ok, {{errorcount}} fout" with 3 and 1 becomes "3 ok, 1 fout".
    ''' </summary>
    Private Shared Function BuildResultMessage(template As String, succeeded As Integer, failed As Integer) As String
        If (String.IsNullOrWhiteSpace(template)) Then
            Return $"{succeeded} gelukt, {failed} niet gelukt."
        End If

        Dim result As String = Regex.Replace(template, "\{\{\s*successcount\s*\}\}", succeeded.ToString, RegexOptions.IgnoreCase)
        Return Regex.Replace(result, "\{\{\s*errorcount\s*\}\}", failed.ToString, RegexOptions.IgnoreCase)
    End Function

    Private Sub ExecuteStoredProcedure(action As BulkAction, key As String, session As Guid)
        Dim params As New List(Of Object)
        Dim sql As String = "exec " & action.StoredProcedure.Trim
        Dim first As Boolean = True

        For Each param In action.Params
            If (String.IsNullOrWhiteSpace(param.Name)) Then Continue For

            Dim paramName As String = param.Name.Trim
            ' A name given without the @ prefix gets one, so "Id" and "@Id" are equivalent.
            If (Not paramName.StartsWith("@")) Then paramName = "@" & paramName

            params.Add(ResolveValue(param.Value, key, session))
            sql &= If(first, " ", ", ") & paramName & "=@P" & params.Count.ToString
            first = False
        Next

        conn.QueryUnsecure(sql, params.ToArray(), EDLQueryOptions.None, Nothing, 300)
    End Sub

    Private Function ResolveValue(value As String, key As String, session As Guid) As Object
        If (value Is Nothing) Then Return Nothing

        Dim text As String = value.Trim
        If (text.Length = 0) Then Return Nothing

        If (text.Equals(SPECIAL_KEY, StringComparison.OrdinalIgnoreCase)) Then Return key
        If (text.Equals(SPECIAL_SESSION, StringComparison.OrdinalIgnoreCase)) Then Return session
        If (text.Equals(SPECIAL_USER, StringComparison.OrdinalIgnoreCase)) Then Return env.ResourceID

        ' The key is substituted last, so text inside a key that looks like another placeholder is
        ' not replaced again. The session is written in braced "B" format.
        text = ReplaceSpecial(text, SPECIAL_SESSION, session.ToString("B"))
        text = ReplaceSpecial(text, SPECIAL_USER, env.ResourceID.ToString)
        text = ReplaceSpecial(text, SPECIAL_KEY, key)
        Return text
    End Function

    Private Shared Function ReplaceSpecial(text As String, special As String, replacement As String) As String
        ' The (?!\w) lookahead stops "@_Key" from matching inside a longer name such as
        ' "@_KeyOld". The evaluator inserts the replacement literally, so $ characters in a key
        ' are not read as group references.
        Return Regex.Replace(text, Regex.Escape(special) & "(?!\w)", Function(m) replacement, RegexOptions.IgnoreCase)
    End Function

End Class
