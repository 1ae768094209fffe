' Reads verification rules from the QuavaVanVerifications table and turns each row into a
' Models.Verification. GetVerifications builds a filtered, ordered query whose parameters are
' added in step with their WHERE clauses. It then maps each result row by column position, using
' the VerificationsFields enum. The private Parse helpers turn the one-letter codes and XML
' columns into enums, lists and ActionData objects. Any code that no helper knows raises
' NotImplementedException, so one bad row fails the whole call.
Imports QuavaVan.General.Models.Verification
Imports Exact.Core
Imports Exact.Data
Imports System.IO
Imports System.Xml.Serialization

Namespace Queries
''' <summary>
''' Loads verification rules from QuavaVanVerifications and turns the stored letter codes into model
''' enums.
''' </summary>
Public Class VerifyQueries
    Private ReadOnly conn As EDLConnection
    Private ReadOnly env As Environment

    ''' <summary>
    ''' Takes the environment's connection once, so every later query runs on that same connection.
    ''' </summary>
    Public Sub New(ByRef env As Environment)
        Me.env = env
        conn = env.Connection
    End Sub

    ''' <summary>
    ''' A Nothing filter becomes a default command, which has no conditions and so loads every row.
    ''' </summary>
    Public Function GetVerifications(filter As VerifyQueriesCommand) As List(Of Models.Verification)
        If filter Is Nothing Then filter = New VerifyQueriesCommand
        Dim Verifications As List(Of Models.Verification) = Nothing

        ' Each WHERE clause refers to its value by 1-based position, which is params.Count just
        ' after the Add, so values must be added in the same order as their clauses.
        Dim params As New List(Of Object)
        Dim q As New QueryBuilder(conn) With {
            .Select = "ID, Description, Remarks, CategoryID, PageID, Active, SortOrder, Criteria, Message, MessageType, MessageTiming, MessageFormat, SysModified, Action, ActionData, ExecuteTable, Connection",
            .From = "QuavaVanVerifications"
        }
        If filter.PageID <> Guid.Empty Then
            params.Add(filter.PageID)
            q.AppendWhereParameter("PageID", params.Count)
        End If
        If filter.CategoryID <> Guid.Empty Then
            params.Add(filter.CategoryID)
            q.AppendWhereParameter("CategoryID", params.Count)
        End If
        ' UseDefault adds no condition; True and False filter on the Active column as a boolean
        ' parameter.
        If filter.Active <> TriState.UseDefault Then
            If filter.Active = TriState.True Then
                params.Add(True)
            ElseIf filter.Active = TriState.False Then
                params.Add(False)
            End If
            q.AppendWhereParameter("Active", params.Count)
        End If
        If filter.ModifiedSince.HasValue Then
            params.Add(filter.ModifiedSince.Value)
            ' GreaterOrEqual keeps rows changed at or after ModifiedSince, so a caller can pass
            ' its last load time to fetch only newer rules.
            q.AppendWhereParameter("SysModified", Operators.GreaterOrEqual, params.Count)
        End If
        ' The filter enums are written back as the same letters that ParseType, ParseTiming and
        ' ParseAction read, so a filter and a loaded row agree on the codes.
        If filter.Type.HasValue Then
            If filter.Type.Value = Types.Error Then
                params.Add("E")
            ElseIf filter.Type.Value = Types.Information Then
                params.Add("I")
            ElseIf filter.Type.Value = Types.PopUp Then
                params.Add("P")
            Else
                Throw New NotImplementedException(String.Format("Not implemented: filter type {0}", filter.Type.Value))
            End If
            q.AppendWhereParameter("MessageType", params.Count)
        End If
        If filter.Timing.HasValue Then
            If filter.Timing.Value = Timings.Display Then
                params.Add("D")
            ElseIf filter.Timing.Value = Timings.AfterSave Then
                params.Add("S")
            Else
                Throw New NotImplementedException(String.Format("Not implemented: filter timing {0}", filter.Timing.Value))
            End If
            q.AppendWhereParameter("MessageTiming", params.Count)
        End If
        If filter.Action.HasValue Then
            If filter.Action.Value = Actions.Message Then
                params.Add("M")
            ElseIf filter.Action.Value = Actions.Orbis Then
                params.Add("O")
            ElseIf filter.Action.Value = Actions.StoredProcedure Then
                params.Add("S")
            ElseIf filter.Action.Value = Actions.ExecuteTable Then
                params.Add("T")
            ElseIf filter.Action.Value = Actions.AccessDenied Then
                params.Add("A")
            ElseIf filter.Action.Value = Actions.EasyWordMerge Then
                params.Add("W")
            ElseIf filter.Action.Value = Actions.N8n Then
                params.Add("N")
            Else
                Throw New NotImplementedException(String.Format("Not implemented: filter action {0}", filter.Action.Value))
            End If
            q.AppendWhereParameter("Action", params.Count)
        End If
        ' A SortOrder of 0 is treated as 999999, so unordered rules come last. For example, orders
        ' 0, 2 and 1 sort as 1, 2, then the 0 row, with ties broken by Description.
        q.OrderBy = "case when SortOrder = 0 then 999999 else SortOrder end, Description"
        With q
            Dim res As Object = conn.Query(q, params.ToArray)
            ' When the query yields Nothing, the method returns Nothing rather than an empty list,
            ' so callers must check for it.
            If Not res Is Nothing Then
                Verifications = New List(Of Models.Verification)
                ' res is indexed as (row, column), so UBound gives the last row index and each
                ' VerificationsFields value picks a column.
                For i As Integer = 0 To UBound(res)
                    ' Besides the parsed enums, the raw letter codes are kept in the _Value
                    ' properties. The same Action and ExecuteTable columns are parsed again for
                    ' ActionDataObject, so it carries the row's action and table list.
                    Verifications.Add(New Models.Verification With {.ID = Guid.Parse(res(i, VerificationsFields.ID).ToString),
                                   .Active = (res(i, VerificationsFields.Active) <> 0),
                                   .CategoryID = ParseGuid(res(i, VerificationsFields.CategoryID)),
                                   .Criteria = res(i, VerificationsFields.Criteria),
                                   .Description = res(i, VerificationsFields.Description),
                                   .Message = res(i, VerificationsFields.Message),
                                   .MessageTiming = ParseTiming(res(i, VerificationsFields.MessageTiming)),
                                   .MessageType = ParseType(res(i, VerificationsFields.MessageType)),
                                   .MessageFormat = ParseFormat(res(i, VerificationsFields.MessageFormat)),
                                   .PageID = Guid.Parse(res(i, VerificationsFields.PageID).ToString),
                                   .Remarks = res(i, VerificationsFields.Remarks),
                                   .SortOrder = CType(res(i, VerificationsFields.SortOrder), Integer),
                                   .Modified = CType(res(i, VerificationsFields.SysModified), DateTime),
                                   .MessageFormat_Value = res(i, VerificationsFields.MessageFormat),
                                   .MessageTiming_Value = res(i, VerificationsFields.MessageTiming),
                                   .MessageType_Value = res(i, VerificationsFields.MessageType),
                                   .Action_Value = res(i, VerificationsFields.Action),
                                   .Action = ParseAction(res(i, VerificationsFields.Action)),
                                   .ActionData = res(i, VerificationsFields.ActionData),
                                   .ActionDataObject = ParseActionData(res(i, VerificationsFields.ActionData), ParseAction(res(i, VerificationsFields.Action)), ParseTableNames(res(i, VerificationsFields.ExecuteTable))),
                                   .ExecuteTable = ParseTableNames(res(i, VerificationsFields.ExecuteTable)),
                                   .Connection = res(i, VerificationsFields.Connection)
                                   })
                Next i
            End If
        End With
        Return Verifications
    End Function

    ''' <summary>
    ''' Maps a Nothing column value to Guid.Empty; any other value must parse as a GUID or the call
    ''' throws.
    ''' </summary>
    Private Function ParseGuid(v As Object) As Guid
        If v Is Nothing Then Return Guid.Empty
        Return Guid.Parse(v.ToString)
    End Function

    ''' <summary>
    ''' Only "S" and "D" are accepted; any other value, including an empty one, throws.
    ''' </summary>
    Private Function ParseTiming(val As String) As Models.Verification.Timings
        If val = "S" Then
            Return Models.Verification.Timings.AfterSave
        ElseIf val = "D" Then
            Return Models.Verification.Timings.Display
        Else
            Throw New NotImplementedException(String.Format("Timing {0} not implemented.", val))
        End If
    End Function

    Private Function ParseFormat(val As String) As Models.Verification.Formats
        If val = "H" Then
            Return Models.Verification.Formats.Html
        ElseIf val = "T" Then
            Return Models.Verification.Formats.Text
        Else
            Throw New NotImplementedException(String.Format("Format {0} not implemented.", val))
        End If
    End Function

    Private Function ParseType(val As String) As Models.Verification.Types
        If val = "I" Then
            Return Models.Verification.Types.Information
        ElseIf val = "E" Then
            Return Models.Verification.Types.Error
        ElseIf val = "P" Then
            Return Models.Verification.Types.PopUp
        Else
            Throw New NotImplementedException(String.Format("Type {0} not implemented.", val))
        End If
    End Function

    ''' <summary>
    ''' A blank column gives Nothing rather than an empty list; otherwise the text is read as an
    ''' XML-serialized List(Of String).
    ''' </summary>
    Private Function ParseTableNames(val As String) As List(Of String)
        If String.IsNullOrWhiteSpace(val) Then Return Nothing
        Return GarlaTor.General.Serializers.Xml2Object(Of List(Of String))(val)
    End Function

    ''' <summary>
    ''' Single-letter codes, matching the ACTION_ constants in Settings; any other letter throws.
    ''' </summary>
    Private Function ParseAction(val As String) As Models.Verification.Actions
        If val = "M" Then
            Return Models.Verification.Actions.Message
        ElseIf val = "O" Then
            Return Models.Verification.Actions.Orbis
        ElseIf val = "S" Then
            Return Models.Verification.Actions.StoredProcedure
        ElseIf val = "T" Then
            Return Models.Verification.Actions.ExecuteTable
        ElseIf val = "A" Then
            Return Models.Verification.Actions.AccessDenied
        ElseIf val = "W" Then
            Return Models.Verification.Actions.EasyWordMerge
        ElseIf val = "N" Then
            Return Models.Verification.Actions.N8n
        Else
            Throw New NotImplementedException(String.Format("Action {0} not implemented.", val))
        End If
    End Function

    ''' <summary>
    ''' Deserializes the XML into ActionData, then overwrites Action and ExecuteTable with the
    ''' values parsed from their own columns, so those always come from the row rather than from the
    ''' XML.
    ''' </summary>
    Private Function ParseActionData(val As String, action As Models.Verification.Actions, ExecuteTable As List(Of String)) As Models.ActionData
        If String.IsNullOrWhiteSpace(val) Then Return Nothing
        Try
            Dim ad As New Models.ActionData
            Dim serializer As XmlSerializer = New XmlSerializer(ad.GetType)
            Using reader As New StringReader(val)
                ad = CType(serializer.Deserialize(reader), Models.ActionData)
                reader.Close()
            End Using
            ad.Action = action
            ad.ExecuteTable = ExecuteTable
            Return ad
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The values 0 to 16 must follow the column order of the Select list in GetVerifications. For
    ''' example, MessageType = 9 is the tenth column, so adding or moving a column means changing
    ''' both.
    ''' </summary>
    Private Enum VerificationsFields As Integer
        ID = 0
        Description
        Remarks
        CategoryID
        PageID
        Active
        SortOrder
        Criteria
        Message
        MessageType
        MessageTiming
        MessageFormat
        SysModified
        Action
        ActionData
        ExecuteTable
        Connection
    End Enum

End Class
End Namespace
