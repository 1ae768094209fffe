' Fills web ComboBox controls with grouped choices: HR roles, active absence types under their
' main types, active discussion types under their fixed groups, and categories. Each grouped
' routine clears every box, runs one query and builds one dictionary per group. It then hands each
' group to PopulateComboBox for every box, which writes a header followed by the group's entries.
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls

Public Module UIHelpers

    ''' <summary>
    ''' Column positions in the rows returned by both the request-type and the document-type query;
    ''' both SELECT lists must keep this order.
    ''' </summary>
    Private Enum FieldsRequestAndDocumentTypes
        GroupID = 0
        GroupDescription = 1
        GroupDescriptionTermID = 2
        Type = 3
        Description = 4
        TermId = 5
    End Enum

    ''' <summary>
    ''' Column positions of the role query's SELECT list.
    ''' </summary>
    Private Enum RolesFields
        ID = 0
        Description = 1
        Type = 2
    End Enum
    ''' <summary>
    ''' Type 1 roles go under the system header and type 0 roles under the user-defined header, with
    ''' system roles written first in every box. The boxes are cleared before the query, so a query
    ''' with no rows leaves them empty.
    ''' </summary>
    Public Sub PopulateRoleComboBox(ByRef env As Environment, ByRef ComboBoxes As List(Of ComboBox))
        Dim q As QueryBuilder = New QueryBuilder(env.Connection)
        q.Select = "ID, Description, Type"
        q.From = "HrRoleDefs"
        q.Where = "Type in (0, 1)"
        q.OrderBy = "Type, Description"
        For Each cmb As ComboBox In ComboBoxes
            cmb.ListItems.Clear()
        Next
        Dim res As Object = env.Connection.Query(q)
        If res Is Nothing Then Return

        Dim dicSystem As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
        Dim dicUser As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
        For i As Integer = 0 To UBound(res)
            ' Role IDs are dictionary keys, so a repeated ID within one type would make Add throw.
            If res(i, RolesFields.Type) = 0 Then
                dicUser.Add(res(i, RolesFields.ID), res(i, RolesFields.Description))
            ElseIf res(i, RolesFields.Type) = 1 Then
                dicSystem.Add(res(i, RolesFields.ID), res(i, RolesFields.Description))
            End If
        Next
        For Each cmb As ComboBox In ComboBoxes
            ' The last argument becomes the header item's caption ID. An empty dictionary adds no
            ' header at all.
            PopulateComboBox(cmb, dicSystem, "System roles", 37474)
            PopulateComboBox(cmb, dicUser, "User-defined roles", 37475)
        Next
    End Sub

    Public Sub PopulateRequestTypeComboBox(ByRef env As Environment, ByRef ComboBoxes As List(Of ComboBox), Optional ExtraFilter As String = "")
        If ComboBoxes Is Nothing OrElse ComboBoxes.Count = 0 Then Return

        For Each cmb As ComboBox In ComboBoxes
            cmb.ListItems.Clear()
        Next

        Dim q As QueryBuilder = New QueryBuilder(env.Connection)
        q.Select = "mt.ID,  mt.Description, mt.DescriptionTermID, a.ID, a.Description, a.DescriptionTermID"
        q.From = "AbsenceMainTypes mt"
        q.AppendFrom(JoinType.InnerJoin, "AbsenceTypes a", "a.MainType = mt.ID")
        q.AppendWhere("a.Active", 1)
        ' ExtraFilter is appended as-is as an extra WHERE condition, after the active-type filter.
        If Not String.IsNullOrWhiteSpace(ExtraFilter) Then
            q.AppendWhereUnsecure(ExtraFilter)
        End If
        ' Ordering by main type description and then ID keeps each main type's rows together,
        ' which the grouping loop depends on. A group split across the result would appear twice
        ' in the list.
        q.OrderBy = "mt.Description, mt.ID, a.Description"

        Dim res As Object = env.Connection.Query(q)
        If res Is Nothing Then Return

        Dim dic As Dictionary(Of Integer, String) = Nothing
        ' -1 marks that no group is open yet, so the first row opens a group unless its main type
        ' ID is -1.
        Dim GroupID As Integer = -1
        Dim GroupDescription As String = ""
        For i As Integer = 0 To UBound(res)
            ' For example, with group IDs 3, 3, 7, the first row opens group 3 and the second adds
            ' to it. The third row writes group 3 to every box and opens group 7, and the last
            ' group is written after the loop.
            If res(i, FieldsRequestAndDocumentTypes.GroupID) <> GroupID Then
                'fill old one
                If Not (dic Is Nothing) Then
                    For Each cmb As ComboBox In ComboBoxes
                        PopulateComboBox(cmb, dic, GroupDescription, 0)
                    Next
                    dic = Nothing
                End If
                'next group
                GroupID = res(i, FieldsRequestAndDocumentTypes.GroupID)
                ' Group and entry captions come from env.Term.String, given the term ID column and
                ' the stored description.
                GroupDescription = env.Term.String(res(i, FieldsRequestAndDocumentTypes.GroupDescriptionTermID), res(i, FieldsRequestAndDocumentTypes.GroupDescription))
                dic = New Dictionary(Of Integer, String)
            End If
            dic.Add(res(i, FieldsRequestAndDocumentTypes.Type), env.Term.String(res(i, FieldsRequestAndDocumentTypes.TermId), res(i, FieldsRequestAndDocumentTypes.Description)))
        Next
        'fill last one
        If Not (dic Is Nothing) Then
            For Each cmb As ComboBox In ComboBoxes
                PopulateComboBox(cmb, dic, GroupDescription, 0)
            Next
        End If
    End Sub

    Public Sub PopulateDocumentTypeComboBox(ByRef env As Environment, ByRef ComboBoxes As List(Of ComboBox))
        If ComboBoxes Is Nothing OrElse ComboBoxes.Count = 0 Then Return

        For Each cmb As ComboBox In ComboBoxes
            cmb.ListItems.Clear()
        Next

        Dim q As QueryBuilder = New QueryBuilder(env.Connection)
        ' DENSE_RANK numbers the fixed groups in ORDER BY order, so groups B (ID 5) and A (ID 2)
        ' get ranks 2 and 1. This gives the loop a value that changes only between groups. The
        ' literal 0 TermID columns keep the column positions aligned with
        ' FieldsRequestAndDocumentTypes.
        q.Select = "DENSE_RANK() OVER(ORDER BY fg.Description, fg.ID) as GroupID, fg.Description, 0 as TermID, t.TypeID, t.Description, 0 as TermID"
        q.From = "BacoDiscussionFixedGroups fg"
        q.AppendFrom(JoinType.InnerJoin, "BacoDiscussionFixedTypes t", "t.GroupID = fg.ID")
        q.AppendWhere("t.Active", 1)
        q.OrderBy = "fg.Description, fg.ID, t.Description"

        Dim res As Object = env.Connection.Query(q)
        If res Is Nothing Then Return

        Dim dic As Dictionary(Of Integer, String) = Nothing
        Dim GroupID As Integer = -1
        Dim GroupDescription As String = ""
        For i As Integer = 0 To UBound(res)
            ' Same grouping loop as for request types, driven by the computed rank.
            If res(i, FieldsRequestAndDocumentTypes.GroupID) <> GroupID Then
                'fill old one
                If Not (dic Is Nothing) Then
                    For Each cmb As ComboBox In ComboBoxes
                        PopulateComboBox(cmb, dic, GroupDescription, 0)
                    Next
                    dic = Nothing
                End If
                'next group
                GroupID = res(i, FieldsRequestAndDocumentTypes.GroupID)
                GroupDescription = env.Term.String(res(i, FieldsRequestAndDocumentTypes.GroupDescriptionTermID), res(i, FieldsRequestAndDocumentTypes.GroupDescription))
                dic = New Dictionary(Of Integer, String)
            End If
            dic.Add(res(i, FieldsRequestAndDocumentTypes.Type), env.Term.String(res(i, FieldsRequestAndDocumentTypes.TermId), res(i, FieldsRequestAndDocumentTypes.Description)))
        Next
        'fill last one
        If Not (dic Is Nothing) Then
            For Each cmb As ComboBox In ComboBoxes
                PopulateComboBox(cmb, dic, GroupDescription, 0)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes one Group-style header with value -1, then one Normal item per entry with caption ID
    ''' 0. Nothing or an empty dictionary writes nothing, so empty groups get no header.
    ''' </summary>
    Private Sub PopulateComboBox(ByRef cmb As ComboBox, ByRef data As Dictionary(Of Integer, String), Header As String, HeaderID As Integer)
        If data Is Nothing OrElse data.Count = 0 Then Return
        cmb.ListItems.Add(AddListItem(-1, HeaderID, Header, ListItemStyles.Group))
        For Each kvp As KeyValuePair(Of Integer, String) In data
            cmb.ListItems.Add(AddListItem(kvp.Key, 0, kvp.Value, ListItemStyles.Normal))
        Next
    End Sub

    Private Function AddListItem(val As Integer, termID As Integer, termText As String, listItemStyle As ListItemStyles) As Exact.Web.UI.Controls.ListItem
        If termText Is Nothing Then termText = ""
        Return New Exact.Web.UI.Controls.ListItem() With {.Value = val, .Caption = termText, .CaptionID = termID, .ListItemStyle = listItemStyle}
    End Function

    ''' <summary>
    ''' Only a Nothing value counts as an error. It marks the control invalid, builds the mandatory
    ''' message from the field caption (plus its suffix when one is set) and adds it to ErrorMsg.
    ''' Any other value leaves Valid and ValidationError unchanged.
    ''' </summary>
    Public Sub ValidateSetting(ByRef env As Environment, cardField As Exact.Web.UI.Controls.CardField, ByRef inputObject As Exact.Web.UI.Controls.BaseValidatedControl, ByRef ErrorMsg As Exact.Web.UI.Controls.BCErrorMessages)
        With inputObject
            'Check mandatory
            If .Value Is Nothing Then
                .Valid = False
                If String.IsNullOrWhiteSpace(cardField.CaptionSuffix) Then
                    .ValidationError = env.Term.ConstructTerm(1795, "Mandatory", cardField.CaptionID, ":" & cardField.Caption)
                Else
                    .ValidationError = env.Term.ConstructTerm(1795, "Mandatory", cardField.CaptionID, ":" & cardField.Caption, cardField.CaptionSuffixID, "-" & cardField.CaptionSuffix)
                End If
                ErrorMsg.Errors.Add(.ValidationError)
            End If
        End With
    End Sub

    Public Sub LoadCategoriesIntoDropDown(ByRef env As Exact.Core.Environment, ByRef cmb As ComboBox)
        ' Clearing first means that when GetAllCategories returns Nothing or an empty list, the
        ' dropdown ends up empty.
        cmb.ListItems.Clear()

        Dim ListOfCategories = New Queries.CategoriesQueries(env).GetAllCategories()

        If Not (ListOfCategories Is Nothing OrElse ListOfCategories.Count = 0) Then
            For Each category In ListOfCategories
                ' Each item's value is the category GUID in "B" format, wrapped in braces. Items
                ' follow the description order of GetAllCategories.
                cmb.ListItems.Add(New ListItem(category.ID.ToString("B"), category.Description))
            Next
        End If
    End Sub
End Module
