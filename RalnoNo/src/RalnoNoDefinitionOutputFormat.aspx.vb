' Edits one output format record of a definition and keeps its related lists consistent. Page_Load
' checks access, works out read-only state from edit rights and the definition status, turns Add
' or Insert into Edit, and calls bc.Apply. It then works out read-only state again and fills the
' controls through InitControls and its helpers. The lists are filled from the definition's
' columns, formats and document types and from cost center classes. bc_BeforeUpdate turns the
' tagging control's selection and the owner-type-specific field into the stored DocumentTags and
' OwnerTypeValue values. DataHelper and SQLParserHelper are created on first use and reused for
' the rest of the request.
Imports System.Collections.Generic

Imports Exact.Web.UI
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls

Imports RalnoNo.General
Imports Exact.Core
Imports Exact.Core.Search
Imports Exact.Core.Utilities
Imports Exact.Core.Types

Imports Exact.Documents.Common
Imports Exact.Data
Imports Exact.Security.Document
Imports Exact.Documents.Tools
Imports Exact.HRM.Tools

Public Class RalnoNoDefinitionOutputFormat
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Created in Page_Init so it exists before InitControls reads personal tags and
    ''' StandardDocStructure from it.
    ''' </summary>
    Dim DocToolsFunc As DocFunctionsInc

    'OwnerTypes
    Const OWNERTYPE_OWNER As Integer = 0
    ''' <summary>
    ''' These codes are compared with OwnerType.Value in InitControls_DocumentRights, and
    ''' bc_BeforeUpdate uses the matching string literals "3", "4" and "6"; note the group code is 6
    ''' while the project member code is 5.
    ''' </summary>
    Const OWNERTYPE_DIVISION_DOC As Integer = 1
    Const OWNERTYPE_DIVISION_CRE As Integer = 2
    Const OWNERTYPE_ROLE As Integer = 3
    Const OWNERTYPE_COSTCENTER As Integer = 4
    Const OWNERTYPE_COSTCENTER_GROUP As Integer = 6
    Const OWNERTYPE_PROJECTMEMBER As Integer = 5

    Dim mDataHelper As DataHelper = Nothing
    ''' <summary>
    ''' Built on first access from conn and env and cached in mDataHelper, so every lookup on the
    ''' page shares one instance.
    ''' </summary>
    Private ReadOnly Property DataHelper() As DataHelper
        Get
            If mDataHelper Is Nothing Then
                mDataHelper = New DataHelper(conn, env)
            End If
            Return mDataHelper
        End Get
    End Property

    Dim mSQLParserHelper As SQLParserHelpers = Nothing
    Private ReadOnly Property SQLParserHelper() As SQLParserHelpers
        Get
            If mSQLParserHelper Is Nothing Then
                ' Reads the Connection column of the RalnoNoDefs row whose ID equals DefID, so
                ' DefID must already be set on first access; the helper is built from that value.
                Dim systemName = DataHelper.SingleValue("RalnoNoDefs", "ID", bc.Prop("DefID").Value, "Connection")
                mSQLParserHelper = New SQLParserHelpers(env, CStr(systemName))
            End If
            Return mSQLParserHelper
        End Get
    End Property

    ''' <summary>
    ''' Only ever sets ReadOnly to True, never back to False, so a result from the first call in
    ''' Page_Load carries over into the second call.
    ''' </summary>
    Private Sub SetReadOnly()
        If Not General.Security.HasDefinitionEditRights(env) Then
            Me.ReadOnly = True
        End If

        ' Without a DefID only the rights check applies, and the images and the tagging mode are
        ' left as they are.
        If bc.Prop("DefID").Value IsNot Nothing Then
            Dim status = DataHelper.SingleValue("RalnoNoDefs", "ID", bc.Prop("DefID").Value, "Status")
            ' A definition with status R or A is locked for everyone, even users who have edit
            ' rights.
            If (status = "R") OrElse (status = "A") Then
                Me.ReadOnly = True
            End If

            If Me.ReadOnly Then
                Me.imgDocumentSubject.Visible = False
                Me.imgDocumentName.Visible = False
                Me.tagDocument.TaggingMode = TaggingControl.TaggingModes.ReadOnly
            Else
                Me.tagDocument.TaggingMode = TaggingControl.TaggingModes.ReadWrite
            End If
        End If

    End Sub


    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        Me.MultiBrowserSupport = True

        Me.AppUserLicenseType = Exact.Common.UserLicenseType.Technical
        Me.AppSecurityLevel = 10
        RenderDirtyCheck = DirtyCheck.Disabled
        IgnoreCallStack = True

        ' Must run before Load, because InitControls and InitControls_Tagging call into
        ' DocToolsFunc.
        DocToolsFunc = New DocFunctionsInc(env)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The access check comes before anything reads data for the definition.
        If Not General.Security.HasPageAccess(env) Then AccessDenied()

        'Collect current DefID state
        SetReadOnly()

        ' On a first request with no action, the page refuses to work without a DefID in the query
        ' string.
        If Not [ReadOnly] Then
            If bc.Action = BCDataSourceAction.None Then
                If Request.QueryString("DefID") Is Nothing Then AccessDenied()
            End If
            'Make sure add changes to EDIT (add/edit is maintained by the list) 
            If bc.Action = BCDataSourceAction.Add OrElse bc.Action = BCDataSourceAction.Insert Then
                bc.Action = BCDataSourceAction.Edit
            End If
        End If
        bc.Apply()

        'Collect DefID state after apply
        SetReadOnly()

        InitControls()

        If Not [ReadOnly] Then
            ' DoClose is set to 1 only after an editable Edit or Update that left bc.Errors empty.
            If bc.Action = BCDataSourceAction.Edit OrElse bc.Action = BCDataSourceAction.Update Then
                If bc.Errors.Count = 0 Then
                    DoClose.Value = 1
                End If
            End If
        End If
        RenderDirtyCheck = DirtyCheck.Disabled
    End Sub

    Protected Sub bc_BeforeUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles bc.BeforeUpdate

        'Store tags
        Dim selectedTagStr() As String = tagDocument.SelectedTagNames.Split(","c)
        Dim selectedTags As String = ""
        Dim selectedTagList As New List(Of String)
        For Each selectedTag As String In selectedTagStr
            If (Not String.IsNullOrWhiteSpace(selectedTag)) AndAlso (Not selectedTagList.Contains(selectedTag)) Then
                selectedTagList.Add(selectedTag)
                selectedTags &= selectedTag.Trim() & Chr(13)
            End If
        Next
        ' An empty selection is stored as Nothing rather than as an empty string.
        If String.IsNullOrWhiteSpace(selectedTags) Then
            bc.Prop("DocumentTags").Value = Nothing
        Else
            bc.Prop("DocumentTags").Value = selectedTags
        End If

        'Check DocumentType
        If Me.DocumentType.Value IsNot Nothing Then
            ' A type whose description starts with "*" adds an error message;
            ' InitControls_DocumentTypes only lists such types when the definition already uses
            ' them.
            If DataHelper.SingleValue("BacoDiscussionFixedTypes", "TypeID", DocumentType.Value, "Description").ToString().Substring(0, 1) = "*" Then
                ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.Standard
                ErrorMsg.Errors.Add(term.ConstructTerm(16188, "Not supported", 35873, ":Converted document types"))
            End If
        End If

        'Check OwnerType
        Select Case OwnerType.Value
            Case "3" ' Role
                bc.Prop("OwnerTypeValue").Value = Role.Value
            Case "4" ' Costcenter
                bc.Prop("OwnerTypeValue").Value = CostCenter.Value
            Case "6" ' Costcenter group
                bc.Prop("OwnerTypeValue").Value = CostCenterGroup.Value
            Case Else
                bc.Prop("OwnerTypeValue").Value = Nothing
        End Select
    End Sub

    Private Sub InitControls()
        ' View shows the DefIDTitle value after the caption; every other action shows the "New"
        ' suffix.
        Select Case bc.Action
            Case BCDataSourceAction.View
                hdr.Caption = term.ConstructTerm(421011, "Definition format", 0, CStr(bc.Prop("DefIDTitle").Value))
            Case Else
                hdr.Caption = term.ConstructTerm(421011, "Definition format", 1355, ":New") 'Definition format - New'
        End Select

        InitControls_ColumnDropDowns()

        'Readonly
        If [ReadOnly] Then
            btnSave.Visible = False
            btnDelete.Visible = False
        Else
            ' Counts the formats of this definition, and hides Delete when there are one or none
            ' so the last format cannot be deleted.
            If DataHelper.SingleValue("RalnoNoDefFormats", "DefID", DefID.Value, "count(*)") <= 1 Then
                btnDelete.Visible = False
            End If
        End If

        InitControls_Tagging()

        'Format
        Dim subQB = New QueryBuilder(conn)
        subQB.Select = "[Format]"
        subQB.From = "RalnoNoDefFormats"
        subQB.AppendWhere("DefID", bc.Prop("DefID").Value)
        subQB.AppendWhere("ID", Operators.NotEqual, bc.Prop("ID").Value)

        Dim qb = New QueryBuilder(conn)
        qb.Select = "DatabaseChar, Description, TermId"
        qb.From = "DDTests"
        qb.AppendWhere("TableName", "RalnoNoDefFormats")
        qb.AppendWhere("FieldName", "Format")
        qb.AppendWhere("DatabaseChar", Operators.NotIn, subQB)
        qb.OrderBy = "SeqNr"

        ' The list is cleared before its SQL source is set, because InitControls runs on every
        ' load, including postbacks.
        If Format.ListItems.Count > 0 Then Format.ListItems.Clear()
        Format.ListValues = qb.SQL()
        qb = Nothing

        InitControls_DocumentTypes()

        ' Owner rights fields are only shown and filled when the document structure is not
        ' standard.
        If DocToolsFunc.StandardDocStructure = False Then
            InitControls_DocumentRights()
        End If

    End Sub

    Private Sub InitControls_DocumentTypes()
        'Control all document types based on the source linked to in Definition.
        'Get fieldname used in the definition, linked to the documenttype.
        Dim subqb = New QueryBuilder(conn)
        subqb.AppendSelect("dgf.DocumentType")
        subqb.AppendFrom("RalnoNoDefs dg")
        subqb.AppendFrom(JoinType.Inner, "RalnoNoDefFormats dgf", "dgf.DefID = dg.ID")
        subqb.AppendWhere("dg.ID", bc.Prop("DefID").Value)
        subqb.AppendWhere("dgf.DocumentType", Operators.IsNotNull, Nothing)

        'Get all possible document types
        Dim qb = New QueryBuilder(conn)
        qb.AppendSelect("fg.ID, fg.Description as fgDesc, ft.TypeID, ft.Description as ftDesc")
        qb.AppendFrom("BacoDiscussionFixedTypes ft")
        qb.AppendFrom(JoinType.Inner, "BacoDiscussionFixedGroups fg", "fg.ID = ft.GroupID")
        Dim qbAnd = New AndBuilder(conn)
        qbAnd.AppendWhere("ft.Active", 1)
        qbAnd.AppendWhere("ft.Description", Operators.NotLike, "*%")
        Dim qbOr = New OrBuilder(conn)
        qbOr.AppendWhere(qbAnd)
        qbOr.AppendWhere("ft.TypeID", Operators.In, subqb)
        qb.AppendWhere(qbOr)
        qb.OrderBy = "fg.Description, ft.Description"

        Dim resArr = conn.Query(qb)
        If resArr IsNot Nothing Then
            Dim preGroup As String = ""
            ' Rows come ordered by group description, and a header item is added each time the
            ' group ID changes from the previous row.
            For i As Integer = 0 To UBound(resArr, 1)
                If preGroup <> CStr(resArr(i, 0)) Then
                    DocumentType.ListItems.Add(CreateListItem(resArr(i, 0), 0, CStr(resArr(i, 1)), Nothing, Nothing, ListItemStyles.ListHeader))
                    preGroup = CStr(resArr(i, 0))
                End If
                DocumentType.ListItems.Add(CreateListItem(CStr(resArr(i, 2)), 0, CStr(resArr(i, 3)), Nothing, Nothing, ListItemStyles.Standard))
            Next

            'Show version field, if document type has a unique version
            Dim versionType As String = CStr(DataHelper.SingleValue("BacoDiscussionFixedTypes", "TypeID", DocumentType.Value, "VersionType"))
            If versionType IsNot Nothing Then
                If versionType = "U" Then
                    cfVersion.Visible = True
                    If String.IsNullOrEmpty(Version.Value) Then
                        Version.Value = "1"
                    End If
                End If


            End If

        End If
    End Sub


    Private Sub InitControls_DocumentRights()
        ccRights.Visible = True

        'Costcenter Group ProjectTypes
        '--------------------
        Dim qbCC = New QueryBuilder(conn)
        ' Cost center classes with ClassID 1 fill the group list, using the class code as the
        ' value and the description as the caption.
        qbCC.AppendSelect("CostcenterClassCode, Description")
        qbCC.AppendFrom("CostCenterClasses")
        qbCC.AppendWhere("ClassID", 1) 'Groups

        Dim qbCCResultArr = conn.Query(qbCC)
        If qbCCResultArr IsNot Nothing Then
            Dim ccItem As ListItem
            For i As Integer = 0 To UBound(qbCCResultArr, 1)
                ccItem = New ListItem()
                With ccItem
                    .Caption = CStr(qbCCResultArr(i, 1))
                    .Value = CStr(qbCCResultArr(i, 0))
                End With
                CostCenterGroup.ListItems.Add(ccItem)
            Next i
        End If

        ' On the first request the owner type comes from the record; on a postback the user's
        ' current choice is kept and decides which field is shown.
        If Not IsPostBack Then
            OwnerType.Value = bc.Prop("OwnerType").Value
        End If
        Select Case OwnerType.Value
            ' Owner type 0 shows cfOwner only, and no value is copied into it here.
            Case OWNERTYPE_OWNER
                cfOwner.Visible = True
                'Do not set for browse fields
            Case OWNERTYPE_ROLE
                cfRole.Visible = True
                ' Values are copied from the record only on the first request, so edits made
                ' before a postback are kept.
                If Not IsPostBack Then Role.Value = bc.Prop("OwnerTypeValue").Value
            Case OWNERTYPE_COSTCENTER
                cfCostCenter.Visible = True
                If Not IsPostBack Then CostCenter.Value = bc.Prop("OwnerTypeValue").Value
            Case OWNERTYPE_COSTCENTER_GROUP
                cfCostCenterGroup.Visible = True
                If Not IsPostBack Then CostCenterGroup.Value = bc.Prop("OwnerTypeValue").Value
        End Select

    End Sub

    ''' <summary>
    ''' Sets CaptionSuffixID and CaptionSuffix only when termSuffixID is not Nothing; a Nothing
    ''' termText becomes "".
    ''' </summary>
    Private Function CreateListItem(ByVal val As String, ByVal termID As Integer _
                                                       , ByVal termText As String _
                                                       , ByVal termSuffixID As Object _
                                                       , ByVal termSuffixText As Object _
                                                       , ByVal listItemStyle As Exact.Web.UI.Controls.ListItemStyles) As ListItem

        If termText Is Nothing Then termText = ""
        Dim li As ListItem
        If termSuffixID Is Nothing Then
            li = New ListItem With {
                .Value = val,
                .Caption = termText,
                .CaptionID = termID,
                .ListItemStyle = listItemStyle
            }
        Else
            li = New ListItem With {
                .Value = val,
                .Caption = termText,
                .CaptionID = termID,
                .CaptionSuffixID = CInt(termSuffixID),
                .CaptionSuffix = CStr(termSuffixText),
                .ListItemStyle = listItemStyle
            }
        End If
        Return li
    End Function

    Private Sub InitControls_ColumnDropDowns()
        Dim dicSelectedColAliases = New Dictionary(Of String, String)
        Dim dicSelectedOutputCols = New Dictionary(Of String, String)
        Dim dicSelectedFunctions = New Dictionary(Of String, String)

        ' One parameterized query, filtered by DefID and DataType, is run three times, once each
        ' for String, Integer and Guid columns.
        Dim qb = New QueryBuilder(conn)
        qb.Select = "ID, Alias"
        qb.From = "RalnoNoDefColumns"
        qb.AppendWhereParameter("DefID", 1) 'The ID of the definition
        qb.AppendWhereParameter("DataType", 2) 'Datatype
        qb.OrderBy = "Alias"

        Dim resArrString = conn.Query(qb, {bc.Prop("DefID").Value, "String"})
        Dim resArrInteger = conn.Query(qb, {bc.Prop("DefID").Value, "Integer"})
        Dim resArrGuid = conn.Query(qb, {bc.Prop("DefID").Value, "Guid"})

        ' With no columns of any of the three types, every column dropdown stays empty.
        If resArrString Is Nothing AndAlso resArrInteger Is Nothing AndAlso resArrGuid Is Nothing Then
            ' Geen kolommen
            Exit Sub
        End If
        ' Each item uses the column ID as its value and the alias as its caption; String columns
        ' feed ProjectNr and ItemCode, Integer columns feed four fields and Guid columns feed two.
        If resArrString IsNot Nothing Then
            For i As Integer = 0 To UBound(resArrString, 1)
                ProjectNr.ListItems.Add(New ListItem(CStr(resArrString(i, 0)), CStr(resArrString(i, 1)), 0))
                ItemCode.ListItems.Add(New ListItem(CStr(resArrString(i, 0)), CStr(resArrString(i, 1)), 0))
            Next
        End If
        If resArrInteger IsNot Nothing Then
            For i As Integer = 0 To UBound(resArrInteger, 1)
                SecurityLevel.ListItems.Add(New ListItem(CStr(resArrInteger(i, 0)), CStr(resArrInteger(i, 1)), 0))
                Resource.ListItems.Add(New ListItem(CStr(resArrInteger(i, 0)), CStr(resArrInteger(i, 1)), 0))
                Assortment.ListItems.Add(New ListItem(CStr(resArrInteger(i, 0)), CStr(resArrInteger(i, 1)), 0))
                Opportunity.ListItems.Add(New ListItem(CStr(resArrInteger(i, 0)), CStr(resArrInteger(i, 1)), 0))
            Next
        End If
        If resArrGuid IsNot Nothing Then
            For i As Integer = 0 To UBound(resArrGuid, 1)
                Associate.ListItems.Add(New ListItem(CStr(resArrGuid(i, 0)), CStr(resArrGuid(i, 1)), 0))
                Contact.ListItems.Add(New ListItem(CStr(resArrGuid(i, 0)), CStr(resArrGuid(i, 1)), 0))
            Next
        End If

    End Sub

    Private Sub InitControls_Tagging()
        ' The number of tags allowed comes from the Dossier setting MaximumTagPerDocument.
        tagDocument.MaxTags = CInt(env.Setting(SettingType.Dossier, "MaximumTagPerDocument"))

        Dim tagID As Integer = 0
        Dim tagPos As Integer = 0
        Dim tagPosEnd As Integer = 0
        ' Column tags get negative IDs, starting at -1 and counting down by one for each string
        ' column.
        Dim tagNewhID As Integer = -1
        Dim dicPopularTags As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

        'Get all string columns
        Dim qb = New QueryBuilder(conn)
        qb.AppendSelect("c.ColumnName, c.Alias")
        qb.AppendFrom("RalnoNoDefColumns c")
        qb.AppendWhereParameter("c.DefID", 1)
        qb.AppendWhere("c.DataType", "String")
        qb.OrderBy = "c.Alias"

        Dim tagResArr = conn.Query(qb, bc.Prop("DefID").Value)

        'Initialize tagging control
        tagDocument.SaveTags = False
        tagDocument.TaggingMode = If([ReadOnly], TaggingControl.TaggingModes.ReadOnly, TaggingControl.TaggingModes.ReadWrite)
        tagDocument.EditCorporateTags = False
        tagDocument.ViewMode = TaggingControl.ViewModes.All
        ' The lists are cleared because this runs on every load, postbacks included.
        tagDocument.PersonalTagsList.Clear()
        tagDocument.PopularTagsList.Clear()
        tagDocument.InitialSelectedTags.Clear()

        'Personal tagging
        For Each personalTag In DocToolsFunc.GetPersonalTags()
            tagDocument.PersonalTagsList.Add(New TaggingControl.Tag() With {
                .ID = personalTag.ID,
                .Name = personalTag.Name,
                .UsageCount = personalTag.UsageCount,
                .RemoveRights = personalTag.RemoveRights
            })
        Next

        'Popularity
        If tagResArr IsNot Nothing Then
            For i As Integer = 0 To UBound(tagResArr, 1)
                ' Each string column alias becomes a bracketed tag; for example, alias Customer
                ' gives the tag "[Customer]" with ID -1, and dicPopularTags keeps that ID for
                ' matching the stored tags.
                Dim cName As String = "[" & tagResArr(i, 1) & "]"
                tagDocument.PopularTagsList.Add(New TaggingControl.Tag() With {
                    .ID = tagNewhID,
                    .Name = cName,
                    .RemoveRights = True
                    })
                dicPopularTags.Add(cName, tagNewhID)
                tagNewhID -= 1
            Next
        End If

        'Get initial selected tags
        If bc.Prop("DocumentTags").Value Is Nothing = False Then
            ' Splits the stored text on CR, the separator bc_BeforeUpdate writes; blank entries, a
            ' single space, a lone line feed and duplicates are skipped.
            Dim selectedTags = bc.Prop("DocumentTags").Value.ToString().Split(Chr(13))
            Dim selectedTagList As New List(Of String)
            For Each selectedTag As String In selectedTags
                If (Not String.IsNullOrWhiteSpace(selectedTag)) AndAlso (selectedTag <> " ") AndAlso (selectedTag <> Chr(10)) AndAlso (Not selectedTagList.Contains(selectedTag)) Then
                    selectedTagList.Add(selectedTag)
                    ' A tag that contains a bracketed part is cut down to that part, so
                    ' "x[Customer]y" becomes "[Customer]".
                    tagPos = selectedTag.IndexOf("[")
                    If tagPos <> -1 Then
                        tagPosEnd = selectedTag.IndexOf("]", tagPos)
                        If tagPosEnd <> -1 Then
                            selectedTag = selectedTag.Substring(tagPos, tagPosEnd - tagPos + 1)
                        End If
                    End If

                    ' A bracketed tag is restored only if its column alias still exists; a tag
                    ' whose column is gone is silently dropped.
                    If Left(selectedTag, 1) = "[" Then
                        If dicPopularTags.ContainsKey(selectedTag) = False Then
                            Continue For
                        End If
                        tagID = dicPopularTags(selectedTag)
                    Else
                        ' Any other tag gets its ID by looking up its trimmed name in the Tags
                        ' table.
                        tagID = CInt(DataHelper.SingleValue("Tags", "Tag", selectedTag.Trim(), "ID"))
                        If tagID = 0 Then
                            tagID = 0
                        End If
                    End If
                    tagDocument.InitialSelectedTags.Add(New TaggingControl.Tag() With {
                        .ID = tagID,
                        .Name = selectedTag,
                        .RemoveRights = True
                        })
                End If
            Next
        End If

    End Sub

End Class
