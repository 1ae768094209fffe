Imports Exact.Core
Imports Exact.Common
Imports Exact.Data
Imports Exact.Web.UI.Controls
Imports Exact.Repository
Imports BribeNo.General

Public Class BribeNoSection
    Inherits Exact.Web.UI.Page.Base

    Private Enum Fields
        ID
        Caption
        CaptionID
        Enabled
    End Enum

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Me.MultiBrowserSupport = True

        'Setting this property enables page level security based on the selected module and role.
        Me.AppSecurityLevel = 10

        Me.AppUserLicenseType = UserLicenseType.UserLookup
        UIHelpers.LoadSupportedPages(env, Me.PageID)
        GarlaTor.General.UIHelpers.LoadCategoriesIntoDropDown(env, Me.CategoryID)
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.ReadOnly = Not env.IsAdmin

        If bc.StartAction = BCDataSourceAction.New AndAlso Not env.IsAdmin Then
            AccessDenied()
        End If

        If IsPostBack Then
            If bc.Action = BCDataSourceAction.Save OrElse bc.Action = BCDataSourceAction.SaveNew OrElse bc.Action = BCDataSourceAction.Save Then
                If Me.SectionType.Value = "T" Then
                    Script.Value = Nothing
                    ParentSectionID.Value = Nothing
                End If
            End If
        End If

        bc.ListPage = Me.CreateURL("BribeNoSections.aspx")

        bc.Apply()

        If Me.DoTranslate.Value = 1 AndAlso bc.Errors.Count = 0 Then
            Dim url As Object = "BribeNoSectionTitle.aspx?SectionID=" & bc.Prop("ID").Value
            AppendStartUpScript($"showTranslate('{url}');")
        End If

        InitUI()

        HandleUpDown()

        HandleActive()

        Me.DoTranslate.Value = 0
        Me.MoveDirection.Value = ""
        Me.MoveID.Value = Nothing
        ChangeActiveID.Value = Nothing
    End Sub

    Private Sub InitUI()
        'Adds a CaptionSuffix to the Header. The suffix is read from the Caption column. The Header is used to show the name of the DataRecord and the BC Action.
        hdr.Caption = "Easy Script - " & term.String(11133, "Section")
        hdr.CaptionID = 0
        If bc.StartAction <> BCDataSourceAction.New Then
            'First disable the PageID and SectionType as they may not be changed anymore after they are saved
            PageID.Enabled = False
            SectionType.Enabled = False
            hdr.CaptionSuffix = ":" & Caption.Value
            hdr.CaptionSuffixID = CaptionID.Value


            'On edit existing record: startfocus
            Script.StartFocus = True

            'Show translated bullet for title
            If Not String.IsNullOrWhiteSpace(bc.Prop("CaptionXML").Value) Then
                imgTranslated.Visible = True
            End If
        Else
            'On new record: give startfocus to PageID
            hdr.CaptionSuffix = ":New"
            hdr.CaptionSuffixID = 1355

            PageID.StartFocus = True
        End If


        'Show the Script card only for records other than the Section for Tabs
        csScript.Visible = SectionType.Value <> "T"

        Dim readonlyRequest As Boolean
        Dim availableMonitorCommands As Boolean

        'PageId was chosen, is it a request? - IsRequest
        If Me.PageID.Value IsNot Nothing Then
            If conn.QueryUnsecure("select ID from BribeNoSupportedPages where ID = @P1 and ASPXPage in ('WflRequest.aspx', 'AlreTorList.aspx')", Me.PageID.Value) IsNot Nothing Then
                Me.IsRequest.Value = 1
            Else
                Me.IsRequest.Value = 0
            End If

            If conn.QueryUnsecure("select ID from BribeNoSupportedPages where ID = @P1 and ASPXPage in ('AlreTorList.aspx')", Me.PageID.Value) IsNot Nothing Then
                readonlyRequest = True
            Else
                readonlyRequest = False
            End If

            Dim containsMonitor = conn.QueryUnsecure("select ContainsMonitor from BribeNoSupportedPages where ID = @P1", Me.PageID.Value)
            availableMonitorCommands = (containsMonitor IsNot Nothing AndAlso containsMonitor <> 0)

            'PageId was chosen, is it a search? - IsSearch
            Dim pageType = conn.QueryUnsecure("select PageType from BribeNoSupportedPages where ID = @P1", Me.PageID.Value)
            If pageType IsNot Nothing AndAlso pageType = "S" Then
                Me.IsSearch.Value = 1
            Else
                Me.IsSearch.Value = 0
            End If
            'PageId was chosen, is it a workspace? - IsWorkspace
            If pageType IsNot Nothing AndAlso pageType = "W" Then
                Me.IsWorkspace.Value = 1
            Else
                Me.IsWorkspace.Value = 0
            End If
        Else
            'PageId was not yet chosen - so it is neither a request, a search nor a workspace
            Me.IsRequest.Value = 0
            Me.IsSearch.Value = 0
            Me.IsWorkspace.Value = 0
            availableMonitorCommands = False
        End If

        SectionType.ListItems.Clear()
        'When requests are formed, the user may NOT say anything about the sections or zones on the page.
        If Me.IsRequest.Value = 1 OrElse Me.IsSearch.Value = 1 Then
            SectionType.ListItems.Add(New ListItem("J", "Script", 0))

            SectionType.Value = "J"
            bc.Prop("SectionType").Value = "J"
        ElseIf Me.IsWorkspace.Value = 1 Then
            SectionType.ListItems.Add(New ListItem("J", "Script", 0))
            SectionType.ListItems.Add(New ListItem("W", "Widget", 42207))
        Else
            SectionType.ListItems.Add(New ListItem("S", "Section", 11133))
            SectionType.ListItems.Add(New ListItem("T", "Tab", 15938))
            SectionType.ListItems.Add(New ListItem("J", "Script", 0))
        End If

        'Section: Only on FINAL tab content possible to show a tab. The Section-card is a subcard of the Tab-card.
        'Tab: Only on FIRST sections, Tabs are visible and a Tab-card is possible.
        If SectionType.Value = "S" Then
            '=Tabs are not possible for first sections
            cfParentSectionID.Visible = True

            '=Create list of all available TABS with tab-name and page
            If Me.PageID.Value IsNot Nothing Then
                ParentSectionID.ListValues = $"select ID, Caption, CaptionID from BribeNoSections where SectionType = '{"T"}' and PageID = '{Replace(CStr(Me.PageID.Value), "'", "''")}' order by Caption"
            End If
            '=No items of sections may be added, because the section is now a basic card
            csSections.Visible = False
            '=By definition there may only be a caption:
            cfShowCaption.Visible = False

            '=In case a parent-Tab is chosen, the cfFullRow may no longer be visible
            If ParentSectionID.Value Is Nothing Then
                'Only in case there is no Tab, the Section should become one, very wide Card-column
                cfFullRow.Visible = Me.IsRequest.Value = 0 AndAlso Me.IsSearch.Value = 0
            Else
                'When the sections is part of a Tab, it may only contain one card-column
                cfFullRow.Visible = False
            End If
        ElseIf SectionType.Value = "T" Then
            '=Tabs on tabs are not possible
            cfParentSectionID.Visible = False
            '=table that shows the subsections in this tabcontent
            csSections.Visible = True
            '=by defintion there is an option for showing a caption
            cfShowCaption.Visible = True
        ElseIf SectionType.Value = "J" OrElse SectionType.Value = "W" Then
            '=Tabs on scripts are not possible, scripts can only be defined for sections
            cfParentSectionID.Visible = False
            '=subsections can only be defined inside sections
            csSections.Visible = False
            '=By definition there may only be a caption:
            cfShowCaption.Visible = False
            '=By definition there is only one cardcolumn for scripts
            cfFullRow.Visible = False
        End If
        If Not cfFullRow.Visible Then
            FullRow.Value = False
            bc.Prop("FullRow").Value = False
        End If


        If Me.ReadOnly Then
            btnSave.Visible = False
            btnDelete.Visible = False
        End If
        'On Delete-action for tabs there should only be deleted if there are no subsections left, otherwise an error should appearing, so earlier the delete-command should be disabled
        If btnDelete.Visible AndAlso SectionType.Value = "T" Then
            Dim qb As New QueryBuilder(conn)
            qb.Select = "1"
            qb.From = "BribeNoSections"
            qb.AppendWhereParameter("ParentSectionID", 1)
            Dim remainingsection = conn.Query(qb, bc.Prop("ID").Value)
            If remainingsection IsNot Nothing Then
                btnDelete.Enabled = False
            End If
        End If

        Dim btnAddEasyListVisible As Boolean = False
        Dim btnAddButtonsVisible As Boolean = False
        Dim btnAddButtonsToButtonBarVisible As Boolean = False
        Dim btnAddMonitorVisible As Boolean = False
        If Not Me.ReadOnly Then
            If SectionType.Value = "S" OrElse SectionType.Value = "J" OrElse SectionType.Value = "W" Then
                btnAddButtonsVisible = True
                btnAddButtonsToButtonBarVisible = True
                btnAddMonitorVisible = availableMonitorCommands

                btnAddEasyListVisible = env.Setting(SettingType.Custom, "AlreTorListRequestType", -1) > -1
                'And disable the different options for script-sections
                If btnAddEasyListVisible Then
                    If (SectionType.Value = "J" AndAlso Not IsRequest.Value = 1) OrElse readonlyRequest Then
                        btnAddEasyListVisible = False
                    End If
                    If IsSearch.Value = 1 Then
                        btnAddEasyListVisible = False
                        btnAddButtonsVisible = False
                        btnAddMonitorVisible = False
                    End If
                End If
            End If
        End If
        'Only one List can be shown and only for the the Main List
        Me.btnAddEasyList.Visible = btnAddEasyListVisible
        Me.btnAddButtons.Visible = btnAddButtonsVisible
        Me.btnAddButtonsToButtonBar.Visible = btnAddButtonsToButtonBarVisible
        Me.btnAddMonitorItems.Visible = btnAddMonitorVisible
        Me.btnAddMonitorItems.CaptionSuffix = ": " & term.String(35024, "Monitor items") 'monitor items
        Me.btnAddMonitorReplace.Visible = btnAddMonitorVisible
        Me.btnAddMonitorReplace.CaptionSuffix = ": " & term.ConstructTerm(225, "Monitor", 23780, "Replace") 'monitor-replace

        btnClose.navigateURL = CreateURL("BribeNoSections.aspx")

        Me.btnAddMonitorItems.Visible = Me.btnAddMonitorItems.Visible AndAlso Me.IsRequest.Value = 0 AndAlso Me.IsSearch.Value = 0
        Me.btnAddMonitorReplace.Visible = Me.btnAddMonitorReplace.Visible AndAlso Me.IsRequest.Value = 0 AndAlso Me.IsSearch.Value = 0

        If Me.IsSearch.Value = 1 OrElse Me.IsWorkspace.Value = 1 Then
            Me.csCriteria.Visible = False
            IsSqlCriteria.Value = False
            Criteria.Value = ""
            bc.Prop("Criteria").Value = ""
        End If
        If Me.IsSqlCriteria.Value Then
            cmbPropsCriteria.Visible = False
            btnPropsCriteria.Visible = False
        Else
            Dim pageGuid As String = VerifyPageIDForPropertyCriteria()
            If pageGuid IsNot Nothing Then
                cmbPropsCriteria.Visible = True
                btnPropsCriteria.Visible = True
                Dim LoadPropertiesCommand = New QuavaVan.General.UIHelpers.LoadPropertiesCommand()
                LoadPropertiesCommand.cmb = cmbPropsCriteria
                LoadPropertiesCommand.env = env
                LoadPropertiesCommand.PageID = Guid.Parse(pageGuid)
                LoadPropertiesCommand.ShowChangedProperties = False
                LoadPropertiesCommand.ShowModeProps = True
                LoadPropertiesCommand.ShowPreviousValueProperties = False
                LoadPropertiesCommand.ShowSessionID = False
                QuavaVan.General.UIHelpers.LoadBusinessComponentPropertiesIntoDropDown(LoadPropertiesCommand)
            Else
                Me.IsSqlCriteria.Value = True
                bc.Prop("IsSqlCriteria").Value = True
                cmbPropsCriteria.Visible = False
                btnPropsCriteria.Visible = False
            End If
        End If

        BribeNo.General.UIHelpers.ShowLicenseMessage(env, errMsg)
    End Sub

    Private Function CreateURL(url As String, Optional ID As String = "") As String
        Dim u As New UrlCreator(env)

        u.Ref = url

        If FilterEnabled.Value > -1 Then u.Add("FilterEnabled", FilterEnabled.Value)
        If FilterTitleOperator.Value > -1 Then u.Add("FilterTitleOperator", FilterTitleOperator.Value)
        If Not String.IsNullOrWhiteSpace(FilterTitle.Value) Then u.Add("FilterTitle", FilterTitle.Value)
        If Not String.IsNullOrWhiteSpace(FilterSectionType.Value) Then u.Add("FilterSectionType", FilterSectionType.Value)
        If Not String.IsNullOrWhiteSpace(FilterTabPage.Value) Then u.Add("FilterTabPage", FilterTabPage.Value)
        If Not String.IsNullOrWhiteSpace(FilterPage.Value) Then u.Add("FilterPage", FilterPage.Value)
        If Not String.IsNullOrWhiteSpace(FilterModified_From.Value) Then u.Add("FilterModified_From", FilterModified_From.Value)
        If Not String.IsNullOrWhiteSpace(FilterModified_To.Value) Then u.Add("FilterModified_To", FilterModified_To.Value)

        If ID.Length > 0 Then
            u.Add("BCAction", 1)
            u.Add("ID", ID)
        End If
        Return u.ToString
    End Function

    ' List_OnQuery executes an SQL query that returns all the data that can be shown in the list.
    Protected Sub List_OnQuery(sender As System.Object, e As System.EventArgs)
        List.Data = GetData()
    End Sub

    Protected Sub List_OnGetData(sender As Object, e As System.EventArgs)
        Dim cols As Integer = List.Columns.Count
        Dim r As Integer = 0

        Dim url As String
        With List
            For r = 0 To .Rows - 1
                .RowStart(r)

                url = CreateURL("BribeNoSection.aspx", .Data(r, Fields.ID))

                'Caption:
                '=++++++++
                .RowCellRef(term.String(.Data(r, Fields.CaptionID), .Data(r, Fields.Caption)), url, "", "")

                'Enabled:
                '=+++++++++
                Dim img As String
                If .Data(r, Fields.Enabled) Then
                    img = "check.svg"
                Else
                    img = "cross.svg"
                End If
                .RowCellImageRef(img, "#", "",
                    "title=""" & term.ConstructTerm(37674, "Change", 9086, ":Enabled") & """ onClick=""ChangeActive('" & .Data(r, Fields.ID) & "');""", "")

                If r = 0 Then
                    .RowCellSpace(1, "")
                Else
                    .RowCellImageRef("sort_asc_active_.svg", "#", "", "title=""" & term.ConstructTerm(10535, "Move", 31309, ":Up") & """ onClick=""MoveUpDown('" & "U" & "', '" & .Data(r, Fields.ID) & "');""", "")
                End If


                If r < List.Rows - 1 Then
                    .RowCellImageRef("sort_desc_active_.svg", "#", "", "title=""" & term.ConstructTerm(10535, "Move", 31310, ":Down") & """ onClick=""MoveUpDown('" & "D" & "', '" & .Data(r, Fields.ID) & "');""", "")
                Else
                    .RowCellSpace(1, "")
                End If

                .RowEnd()
            Next
        End With
    End Sub

    Private Function GetData()
        Dim qb As New QueryBuilder(conn)

        qb.AppendSelect("s.ID, s.Caption, s.CaptionID, s.Enabled")
        qb.AppendFrom("BribeNoSupportedPages p")
        qb.AppendFrom(JoinType.Join, "BribeNoSections s", "s.PageID = p.ID")

        qb.AppendWhere("s.ParentSectionID", bc.Prop("ID").Value)

        qb.OrderBy = "s.DisplayOrder, s.Caption"

        Return conn.Query(qb)
    End Function

    Private Sub bc_BeforeUpdate(Sender As System.Object, e As EventArgs) Handles bc.BeforeUpdate
        bc.Prop("RoleIDs").Value = RoleIDs.StorageValue

        If Not (bc.Prop("IsSqlCriteria").Value IsNot Nothing AndAlso bc.Prop("IsSqlCriteria").Value) AndAlso VerifyPageIDForPropertyCriteria() Is Nothing Then
            bc.Prop("IsSqlCriteria").Value = True
        End If
    End Sub

    Private Function VerifyPageIDForPropertyCriteria() As String
        If PageID.Value Is Nothing Then Return Nothing

        Dim bc As Object = conn.QueryUnsecure("select BusinessComponent from BribeNoSupportedPages where ID = @P1", PageID.Value)
        If bc Is Nothing OrElse String.IsNullOrWhiteSpace(bc.ToString) Then Return Nothing

        Dim verifyPageID As Object = conn.QueryUnsecure("select top 1 ID from QuavaVanPages where BusinessComponent = @P1 and IsMaintScreen = 1", bc)
        If verifyPageID Is Nothing OrElse String.IsNullOrWhiteSpace(verifyPageID.ToString) Then Return Nothing

        Return verifyPageID.ToString
    End Function

    Private Sub bc_AfterEdit(Sender As System.Object, e As EventArgs) Handles bc.AfterEdit
        Dim listRoleIDs As List(Of Integer) = SelvoRio.General.MultiSelectHelper.MultiSelectToInteger(bc.Prop("RoleIDs").Value)
        If listRoleIDs.Count > 0 Then
            RoleIDs.Value = listRoleIDs.ToArray
        Else
            RoleIDs.Value = Nothing
        End If
    End Sub

    Private Sub HandleUpDown()
        If Not env.IsAdmin Then Return
        If String.IsNullOrWhiteSpace(MoveDirection.Value) Then Return
        If MoveDirection.Value <> "U" AndAlso MoveDirection.Value <> "D" Then Return

        If MoveID.Value Is Nothing Then Return

        General.ScriptDisplayOrderQueries.ChangeDisplayOrder(
            env,
            MoveID.Value,
            MoveDirection.Value = "U",
            PageID.Value
            )
    End Sub

    Private Sub HandleActive()
        If Not env.IsAdmin Then Return
        If ChangeActiveID.Value Is Nothing Then Return

        Dim bc As New Exact.Repository.BusinessComponent(env, "BribeNoSections")
        bc.Edit(ChangeActiveID.Value, ERLockMode.ForUpdate)
        bc.Prop("Enabled").Value = Not bc.Prop("Enabled").Value
        bc.Update()
        bc = Nothing
    End Sub

End Class
