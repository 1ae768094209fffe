#Region "Imports statements"

Option Explicit On

Imports System.Linq
Imports Exact.Data
Imports Exact.Web.UI
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports Exact.Core
Imports RalnoNo.General

#End Region

Partial Public Class RalnoNoSynergyIntegration
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' The ordinals are column indexes into the rows from ListIntegrationsOnQuery (pd.ID=0 to
    ''' pd.DefColumnName=5), so reordering either the enum or that Select list shifts every cell.
    ''' </summary>
    Private Enum Fields
        ID
        DefID
        DefTitle
        DefStatusTermID
        DefStatusDescription
        ColumnName

    End Enum

    Private Enum PageModes
        NotSet
        Definition
        Integrations
    End Enum

#Region "Variables"
    Private Const WATERMARK_WHERE As String = "Type = 123"

    Private IsReleased As Boolean = False

    Private CanEdit As Boolean = False
    Private mPageMode As PageModes = PageModes.NotSet

    Private mDataHelper As DataHelper = Nothing
#End Region

#Region "Functions and Subs"

    ''' <summary>
    ''' The helper is created on first use and then reused for the rest of the request.
    ''' </summary>
    Private ReadOnly Property DataHelper() As DataHelper
        Get
            If mDataHelper Is Nothing Then
                mDataHelper = New DataHelper(conn, env)
            End If
            Return Me.mDataHelper
        End Get
    End Property

    ''' <summary>
    ''' A new record is in Definition mode only when a DefID comes in on the query string; an
    ''' existing record is in Definition mode when its page row has ButtonType "D".
    ''' </summary>
    Private Sub SetPageMode()
        If bc.StartAction = Exact.Web.UI.Controls.BCDataSourceAction.Start Then
            'starting with an new record
            If String.IsNullOrWhiteSpace(Request.QueryString("DefID")) = True Then
                mPageMode = PageModes.Integrations
            Else
                mPageMode = PageModes.Definition
            End If
        Else
            'starting with an existing record
            If DataHelper.RecordExists("RalnoNoIntegrationPages", "ID", Request.QueryString("ID"), "ButtonType", "D") = True Then
                'It is a defintion which is part of integrations
                mPageMode = PageModes.Definition
            Else
                mPageMode = PageModes.Integrations
            End If
        End If
    End Sub
#End Region

#Region "Page Events"
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.MultiBrowserSupport = True
        Me.AppUserLicenseType = Exact.Common.UserLicenseType.Employee
        Me.AppSecurityLevel = 10
        Me.RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.DoNotIncludeControls
        Me.IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Hier kunt u de gebruikerscode toevoegen die de pagina initialiseert
        If Not RalnoNo.General.Security.HasPageAccess(Me.env) Then
            Me.AccessDenied()
        End If

        RalnoNo.General.Security.HasWordMergeAccess(Me.env, Me.errMsg)
        CanEdit = Consts.UserHasEditRights(Me.env)

        ' Without edit rights a new record is refused, while an existing record opens read-only.
        If CanEdit = False Then
            If bc.StartAction = Exact.Web.UI.Controls.BCDataSourceAction.Start Then
                Me.AccessDenied()
                Exit Sub
            Else : Me.ReadOnly = True
            End If
        End If


        SetPageMode()

        ShowAsButtons.Value = False

        'Check if somehow a new definition is part of a released definition, then make the page read-only
        If mPageMode = PageModes.Definition Then
            If DefinitionReleased(Request.QueryString("ID")) = True Then
                Me.ReadOnly = True
            End If
        End If

        'In some pages we make use of extra queries. These queries need to be extended with a filter on
        'type as we do not want to retrieve the assoiated terms
        If CanEdit = True Then
            If bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.SaveNew _
                OrElse bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Save _
                OrElse bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Update _
                OrElse bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Insert Then

                ' The comparison ignores case, and both the control and the business component are
                ' cleared, so a criteria equal to WATERMARK_WHERE is saved as empty.
                If String.Compare(CStr(DisplayCriteria.Value), RalnoNoSynergyIntegration.WATERMARK_WHERE, True) = 0 Then
                    DisplayCriteria.Value = Nothing
                    bc.Prop("DisplayCriteria").Value = Nothing
                End If

            End If
        End If

        'If during a Postback we changed the value of ButtonType, we need to change the value in the business componente too as we
        'are going to (might) set some fields to read-only. This must be done in the business component as there the field can only
        'be read-only if the value is also not part of the datarow
        If Me.ReadOnly = False Then
            If Me.IsPostBack = True Then
                If ButtonType.Value = "D" Then
                    ShowAsButtons.Value = False
                    bc.Prop("ShowAsButtons").Value = False
                End If
            End If
        End If

        If Me.ReadOnly = False Then

            ' Save and Insert are folded into Update, and Delete into ReallyDelete; the
            ' child-record step and the DoClose check test only for these two actions.
            If bc.Action = BCDataSourceAction.Save OrElse bc.Action = BCDataSourceAction.Insert Then
                bc.Action = BCDataSourceAction.Update
            End If

            If bc.Action = BCDataSourceAction.Delete Then
                bc.Action = BCDataSourceAction.ReallyDelete
            End If

            If bc.StartAction = BCDataSourceAction.Start Then

                If Not Me.IsPostBack Then
                    ' DefIDDisabled is set only on the first request and kept across postbacks, so
                    ' InitControls can still lock DefID when the query string no longer carries
                    ' it.
                    If Request.QueryString("DefID") IsNot Nothing OrElse DefID.Value IsNot Nothing Then
                        DefIDDisabled.Value = 1
                    End If
                End If

                ' A new record opened with a DefID is always of button type "D", and that type
                ' cannot be changed.
                If Request.QueryString("DefID") IsNot Nothing _
                OrElse DefID.Value IsNot Nothing Then
                    bc.Prop("ButtonType").Value = "D"
                    ButtonType.Value = "D"
                    ButtonType.Enabled = False
                    ShowAsButtons.Value = False
                End If

            Else : PageID.Enabled = False
                ButtonType.Enabled = False
                DefID.Enabled = False
            End If
        End If

        'THe following statement make sure that after the bc.apply statement
        'is passed the information of the header (and also the bc.PageID.Value), can be used to set the title
        Dim bUpdateCompleted As Boolean = False
        ' The flag is taken before bc.Apply, so the child-record step below runs only for requests
        ' that reached Apply as an Update.
        If Not Me.ReadOnly Then
            If bc.Action = BCDataSourceAction.Update Then
                bUpdateCompleted = True
            End If
        End If

        bc.Apply()

        'In case that we are doing an update or insert and his the ButtonType is D (so integrated Window)
        'we want to create/update the RalnoNoIntegrationPageDefs record
        If bUpdateCompleted = True AndAlso ButtonType.Value = "D" Then
            Try
                Select Case (Not DefID.Value Is Nothing)
                    Case True
                        'Create a new business component
                        Dim bc As New Exact.Repository.BusinessComponent(env, "RalnoNoIntegrationPageDefs")

                        If Me.bc.StartAction = BCDataSourceAction.Start Then
                            'Add a new record
                            With bc
                                .AddNew()
                                ' This reads the integration ID after bc.Apply has stored the page
                                ' record, so a new record already has its ID here.
                                .Prop("IntegrationID").value = Me.bc.Prop("ID").Value
                                .Prop("DefID").value = DefID.Value
                                .Prop("DefColumnName").value = DefColumnName.Value
                                .Prop("DefColumnType").value = DefColumnType.Value
                                .Update()
                            End With
                        Else
                            'Edit the existing record
                            Dim ID = DataHelper.SingleValue("RalnoNoIntegrationPageDefs", "IntegrationID", Me.bc.Prop("ID").Value, "ID")
                            With bc
                                .Edit(ID)
                                .Prop("DefColumnName").value = DefColumnName.Value
                                .Prop("DefColumnType").value = DefColumnType.Value
                                .Update()
                            End With
                        End If

                    Case Else
                        'Value is Nothing , definition per integration is mandatory.
                        If bc.Action = BCDataSourceAction.Update Then
                            ' This error is added only while the page action is still Update.
                            bc.Errors.Add(term.ConstructTerm(1795, "Mandatory", 421008, ":WordMerge Definition"))
                        End If
                End Select
            Catch ex As Exception
                ' After a failure the action falls back to Start or Edit, so the page redisplays
                ' the form with the error instead of closing.
                bc.Errors.Add(ex.Message)
                'An error occured no go back to the previous action
                If bc.StartAction = BCDataSourceAction.Start And bc.Action <> BCDataSourceAction.Update Then
                    bc.Action = BCDataSourceAction.Start
                Else
                    bc.Action = BCDataSourceAction.Edit
                End If
            End Try
        Else
            'So during the updated, the user selected D, but the definition page was the first page.
            'therefore we need to make sure that te DefinitionID is based on the IntegrationsID
            If ButtonType.Value = "D" Then
                ' For an existing definition-type record that was not saved in this request, DefID
                ' and DefColumnName come from its RalnoNoIntegrationPageDefs row.
                If Me.bc.StartAction <> BCDataSourceAction.Start Then
                    'This means that the DefID and DefColumnName is based on the existing RalnoNoIntegrationPageDefs record
                    DefID.Value = DataHelper.SingleValue("RalnoNoIntegrationPageDefs", "IntegrationID", Me.bc.Prop("ID").Value, "DefID")
                    DefColumnName.Value = DataHelper.SingleValue("RalnoNoIntegrationPageDefs", "IntegrationID", Me.bc.Prop("ID").Value, "DefID", DefID.Value, "DefColumnName")
                End If
            End If
        End If

        'Now initialize the controls
        InitControls()

        If Not Me.ReadOnly Then
            'Remark bc.Action is no longer "Update" but the old value is stored in oldBCAction
            'THe update action has only to happen after a post back
            If bc.Action = BCDataSourceAction.Update OrElse bc.Action = BCDataSourceAction.ReallyDelete Then
                ' The page only closes itself after a successful Update or ReallyDelete; any error
                ' keeps it open.
                If bc.Errors.Count = 0 Then
                    DoClose.Value = 1
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True when any definition linked to the integration has Status "R"; the single-value
    ''' query gives Nothing when no row matches.
    ''' </summary>
    Private Function DefinitionReleased(ByVal IntegrationID As Object) As Boolean
        Dim qb As New QueryBuilder(conn)

        qb.AppendSelect("Status")
        qb.AppendFrom("RalnoNoDefs dg")
        qb.AppendFrom(JoinType.InnerJoin, "RalnoNoIntegrationPageDefs dg_ipd", "dg.ID = dg_ipd.DefID")
        qb.AppendWhereParameter("dg_ipd.IntegrationID", Exact.Data.Operators.Equal)
        qb.AppendWhereParameter("Status", Exact.Data.Operators.[Like])

        Dim resStatus = Me.conn.Query(qb, New Object() {IntegrationID, "R"}, EDLQueryOptions.SingleValue)
        'IN case resStatus has no data then resSTatus is Nothing
        Return resStatus IsNot Nothing
    End Function
    Private Sub InitControls()

        If PageID.Value Is Nothing Then
            cfMyWorkflow.Visible = False
            cfSaveRequestFirst.Visible = False
        Else
            'The workflow request page only appears after a record has been edit at least once
            Dim WorkFlowRequestPageID = conn.QueryUnsecure("select [ID] from [RalnoNoASPXSupported] where [PageName] = 'WflRequest.aspx'", Nothing, EDLQueryOptions.SingleValue)
            cfMyWorkflow.Visible = (String.Compare(CStr(PageID.Value), CStr(WorkFlowRequestPageID), True) = 0)
            cfSaveRequestFirst.Visible = (String.Compare(CStr(PageID.Value), CStr(WorkFlowRequestPageID), True) = 0)
        End If

        ' A new record gets DisplayOrder 0, and the order field is hidden.
        If bc.StartAction = BCDataSourceAction.Start Then
            hdr.Caption = term.ConstructTerm(421106, "Integration", 1355, ":New")
            btnDelete.Visible = False
            cfDisplayOrder.Visible = False
            bc.Prop("DisplayOrder").Value = 0
            csIntegrations.Visible = False
        Else
            hdr.Caption = term.ConstructTerm(421106, "Integration", 0, bc.Prop("PageIDPageName").Value)
        End If

        If CanEdit = True Then
            '(EXR-11899) Allow Synergy-integrations when workflow is inactive
            ''Prevent that someone can edit a page when there is an "R" (Released) workflow/integration active
            ''because then you also can edit the definition. When CanEdit = True, then the definition can be edited
            ''If we are linking an active integration to a page, then this page cannot be editied anymore.
            If DefID.Value IsNot Nothing Then
                ' Status "R" or "A" turns off editing; this must come before the read-only loops
                ' and the add-button check further down, which act on CanEdit and ReadOnly.
                Dim v = DataHelper.SingleValue("RalnoNoDefs", "ID", DefID.Value, "Status")
                If v = "R" OrElse v = "A" Then
                    'This integration has be released and therefore page can no longer be modified
                    'Or we are editing an archived record.
                    Me.CanEdit = False
                    Me.ReadOnly = True
                End If
            End If
        End If

        If Me.ReadOnly = True Then
            'Only allow to view the fields, not edit the fields nor add buttons etc..
            For Each cfd As CardField In csGeneral.Controls.OfType(Of Exact.Web.UI.Controls.CardField)()
                cfd.ReadOnly = True
            Next

            For Each cfd As CardField In csQuery.Controls.OfType(Of Exact.Web.UI.Controls.CardField)()
                cfd.ReadOnly = True
            Next
        End If

        If CanEdit Then
            btnIntegrationsAdd.Visible = True
            btnIntegrationsAdd.navigateURL = GetDefURLAdd()
        Else
            btnIntegrationsAdd.Visible = False
        End If

        cfDefColumnType.Visible = False
        ' Byte[] columns are never offered as key columns.
        Dim qbColumns As New QueryBuilder(conn)
        With qbColumns
            .Select = "ColumnName, Alias"
            .From = "RalnoNoDefColumns"
            .AppendWhere("DefID", DefID.Value)
            .AppendWhere("DataType", Operators.Unequal, "Byte[]")
            .OrderBy = "Alias"
        End With

        If DefID.Value IsNot Nothing Then
            ' Once a definition is chosen, the list holds only that definition.
            DefID.ListValues = "select ID, Title from RalnoNoDefs where ID = " & conn.Literal(DefID.Value) & " order by Title"
            If DefIDDisabled.Value <> 0 Then
                DefID.Enabled = False
            End If
        Else
            DefID.ListValues = "select ID, Title from RalnoNoDefs order by Title"
        End If


        ' This must run before ColumnID.ListValues is read, because it may add a DataType filter
        ' to qbColumns, and before the DefColumnType fallback below, because it fills that list.
        Call InitUI_SearchPageIntegration(qbColumns)

        ColumnID.ListValues = qbColumns.SQL

        'If DefColumnType.ListItems.count = 0 then the runtime datatype is not one of the filled datatype values. Means
        'that we have a new datatype. So we wnat to make sure that ColumnType2.listItems contains the value N
        If DefColumnType.ListItems.Count = 0 Then
            DefColumnType.ListItems.Add(New ListItem("N", "N/A", 3502))
        End If


        'THe following sql is used for both Dashboard and Guides datagrids.
        If cfDisplayOrder.Visible Then
            ' The list holds the other entries on the same page, so a position can be chosen
            ' relative to them.
            DisplayOrder.ListValues = "select DisplayOrder, Caption, CaptionTermID from RalnoNoIntegrationPages where PageID = " _
                                        & Me.conn.Literal(bc.Prop("PageID").Value) & " order by DisplayOrder"
        End If

        'Fill the page combobox
        InitUI_IntegrationPages()

        ' In read-only mode, type "D" shows the single definition section and "G" shows the list;
        ' any other type hides both.
        If Me.ReadOnly = True Then
            'If not in edit mode, either view the dashboard or guide data
            csIntegration.Visible = (ButtonType.Value = "D")
            csIntegrations.Visible = (ButtonType.Value = "G")
        End If

        If Me.ReadOnly = True Then
            'To make sure that we can delete a newly added item on screen
            btnSave.Visible = False
        End If

    End Sub
    ''' <summary>
    ''' Each group becomes a bold header item whose value has a leading "-", so it cannot be
    ''' mistaken for a page ID; a group without pages gets no header.
    ''' </summary>
    Private Sub InitUI_IntegrationPages()
        Dim qbGroups As New Exact.Data.QueryBuilder(conn)
        With qbGroups
            .Select = "ID, TermID, Caption"
            .From = "RalnoNoASPXSupportedGroups"
            .OrderBy = "DisplayOrder"
        End With

        'Now loop through the grousp and add for each group all pages in the group.
        Dim qbPages As New QueryBuilder(conn)
        With qbPages
            .Select = "ID, PageName, CaptionID, Caption, CaptionSuffixID, CaptionSuffix"
            .From = "[RalnoNoASPXSupported]"
            .AppendWhereParameter("GroupID", Operators.Equal)
            .OrderBy = "PageName"
        End With

        Dim ResultGroup = conn.Query(qbGroups)

        If ResultGroup IsNot Nothing Then
            For iLevel1 = 0 To UBound(ResultGroup, 1)
                ' This runs one page query per group, and the column indexes below follow the
                ' Select lists above.
                Dim ResultPages = conn.Query(qbPages, ResultGroup(iLevel1, 0))

                If ResultPages IsNot Nothing Then
                    'Pages are based on the name, so we taken the TermID after #. Do add the group as an item
                    PageID.ListItems.Add(CreateListItem("-" & CStr(ResultGroup(iLevel1, 0)), CInt(ResultGroup(iLevel1, 1)), CStr(ResultGroup(iLevel1, 2)), Nothing, Nothing, ListItemStyles.Bold))

                    For iLevel2 = 0 To UBound(ResultPages, 1)
                        PageID.ListItems.Add(CreateListItem(CStr(ResultPages(iLevel2, 0)), CInt(ResultPages(iLevel2, 2)), CStr(ResultPages(iLevel2, 3)), ResultPages(iLevel2, 4), ResultPages(iLevel2, 5), ListItemStyles.Italic))
                    Next
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' A Nothing caption becomes an empty string; suffix attributes are set only when termSuffixID
    ''' is not Nothing.
    ''' </summary>
    Private Function CreateListItem(ByVal val As String, ByVal termID As Integer, ByVal termText As String, ByVal termSuffixID As Object, ByVal termSuffixText As Object, ByVal listItemStyle As ListItemStyles) As ListItem
        'Method to create listItems. 
        'If termSuffixID = Nothing, it builds a Listitem without TermSuffixID (and therefore without suffix), otherwise it builds a listitem with TermSuffix attributes.
        If termText Is Nothing Then
            termText = ""
        End If

        If termSuffixID Is Nothing Then
            Return New ListItem With {.Value = val, .Caption = termText, .CaptionID = termID, .ListItemStyle = listItemStyle}
        Else
            Return New ListItem With {.Value = val, .Caption = termText, .CaptionID = termID, .CaptionSuffixID = CInt(termSuffixID), .CaptionSuffix = CStr(termSuffixText), .ListItemStyle = listItemStyle}
        End If

    End Function
    ''' <summary>
    ''' If the Integration cannot be built, the error is shown and no DataType filter or column
    ''' types are added.
    ''' </summary>
    Private Sub InitUI_SearchPageIntegration(Optional ByRef qbColumns As QueryBuilder = Nothing)
        If Me.PageID.Value IsNot Nothing Then
            Dim PageName = Me.DataHelper.SingleValue("RalnoNoASPXSupported", "ID", Me.PageID.Value, "PageName")
            Dim Integration As Integration
            Try
                Integration = New Integration(PageName, Me.env, Me.conn)
            Catch ex As Exception
                Me.errMsg.Errors.Add(ex.Message)
                Exit Sub
            End Try

            If qbColumns IsNot Nothing Then
                qbColumns.AppendWhere("DataType", Integration.DatatypeName)
            End If


            ' Search pages take no display criteria, and the user picks a column type instead.
            If Integration.IsSearchPage Then
                Me.DisplayCriteria.Value = Nothing
                Me.DisplayCriteria.ReadOnly = True
                Me.cfDefColumnType.Visible = True
                For Each ci In Integration.ColumnTypeInfo
                    Me.DefColumnType.ListItems.Add(New ListItem(ci.Code, ci.Caption, ci.CaptionID))
                Next

                'Set the column type based on the column name.
                ''Got to convert the column name into a RunTime value Like ( Address, ContactPerson,..)
                If String.Compare(PageName, "CRMSearch.aspx", True) = 0 Then
                    'In some cases we set DefColumnName already by querystring. This should be our knowlegde
                    If Me.DefColumnType.Value Is Nothing AndAlso Me.DefColumnName.Value IsNot Nothing Then
                        'If the type has not been set yet, see if we can guess it * no better way for this unfortunately *
                        Dim columnName As String = Me.DefColumnName.Value.ToString().ToLower()
                        ' The type is guessed from the column name suffix only when no type is set
                        ' yet, for example "Cust_Cnt_ID" gives "C" and "Address_ID" gives "A".
                        If columnName.EndsWith("cnt_id") OrElse columnName.EndsWith("customercontactid") OrElse columnName.EndsWith("contactid") OrElse columnName.EndsWith("cntid") Then
                            'Possibly a contact, which type is of 'C'
                            Me.DefColumnType.Value = "C"
                        Else
                            Me.DefColumnType.Value = "A"
                        End If
                    End If
                Else
                    ' Other search pages default to the first column type offered.
                    Me.DefColumnType.Value = Integration.ColumnTypeInfo(0).Code
                End If
            Else
                'Direct call from a page, not the search page, hide the columntype
                Me.cfDefColumnType.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The integration list is filled only for records not of type "D"; the DDTests join supplies
    ''' the status term and description.
    ''' </summary>
    Protected Sub ListIntegrationsOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        If ButtonType.Value <> "D" Then
            Dim qb As New QueryBuilder(conn)
            qb.Select = "pd.ID, d.ID, d.Title, dd.TermID, dd.Description, pd.DefColumnName"
            qb.From = "RalnoNoIntegrationPageDefs pd"
            qb.AppendFrom(Exact.Data.JoinType.InnerJoin, "RalnoNoDefs d", "d.ID = pd.DefID")
            qb.AppendFrom(Exact.Data.JoinType.InnerJoin, "DDTests dd", "dd.TableName = 'RalnoNoDefs' and dd.FieldName = 'Status' and dd.DatabaseChar = d.Status")
            qb.AppendWhereParameter("pd.IntegrationID", Operators.Equal)
            qb.OrderBy = "d.Title"

            ListIntegrations.Data = CType(Me.conn.Query(qb, bc.Prop("ID").Value), Object(,))
        End If
    End Sub

    Protected Sub ListIntegrationsOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        If ButtonType.Value <> "D" Then
            With ListIntegrations
                ' Rows are written only when the query returned data.
                If .Rows <> 0 AndAlso CType(.Data, Object(,)) IsNot Nothing Then
                    Dim dr As Integer
                    For dr = 0 To UBound(CType(.Data, Object(,)), 1)
                        .RowStart(dr)
                        .RowCellRef(CStr(CType(.Data, Object(,))(dr, CInt(Fields.DefTitle))), GetDefURLEdit(CType(.Data, Object(,))(dr, CInt(Fields.ID))), "", "")
                        .RowCellTerm(CInt(CType(.Data, Object(,))(dr, CInt(Fields.DefStatusTermID))), CStr(CType(.Data, Object(,))(dr, CInt(Fields.DefStatusDescription))))
                        .RowCell(CStr(CType(.Data, Object(,))(dr, CInt(Fields.ColumnName))), "", True)
                        .RowEnd()
                    Next dr
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' The edit link passes the ID of the RalnoNoIntegrationPageDefs row.
    ''' </summary>
    Private Function GetDefURLEdit(ByVal ID As Object) As String
        Dim url As New Exact.Core.UrlCreator(Me.env)
        url.Ref = "RalnoNoSynergyIntegrationDef.aspx"
        url.Add("BCAction", 1)
        url.Add("ID", ID)
        Return url.ToString()
    End Function
    ''' <summary>
    ''' The add link passes this record's ID as IntegrationID.
    ''' </summary>
    Private Function GetDefURLAdd() As String
        Dim url As New Exact.Core.UrlCreator(Me.env)
        url.Ref = "RalnoNoSynergyIntegrationDef.aspx"
        url.Add("BCAction", 0)
        url.Add("IntegrationID", bc.Prop("ID").Value)
        Return url.ToString()
    End Function
#End Region
End Class
