' Renders an administrator-oriented list of section records with filter fields. Page_Load takes
' edit rights from env.IsAdmin, then fills the toolbar and filter combos, then applies any pending
' Enabled toggle whose ID sits in ChangeState. The list control's query and data handlers call
' GetData and then write each returned row cell by cell. Cells are read by the Fields enum
' positions, which must follow GetData's select order. CreateURL carries the current filter values
' into every link to the maintenance page.
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports Exact
Imports Exact.Core
Imports Exact.Data
Imports Exact.Common
Imports Exact.Repository

Public Class BribeNoSections
    Inherits Base

    Protected WithEvents ChangeState As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents Card As Global.Exact.Web.UI.Controls.CardControl
    Protected WithEvents hdr As Global.Exact.Web.UI.Controls.Header
    Protected WithEvents hbFavorite As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hbExcel As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hbPrint As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hdrProps As Global.Exact.Web.UI.Controls.HeaderProperties
    Protected WithEvents btnBar As Global.Exact.Web.UI.Controls.ButtonBar
    Protected WithEvents btnRefresh As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents btnNew As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents errMsg As Global.Exact.Web.UI.Controls.BCErrorMessages
    Protected WithEvents crFilter As Global.Exact.Web.UI.Controls.CardRow
    Protected WithEvents ccFilter1 As Global.Exact.Web.UI.Controls.CardColumn
    Protected WithEvents csFilter1 As Global.Exact.Web.UI.Controls.CardSection
    Protected WithEvents cfFilterEnabled As Global.Exact.Web.UI.Controls.CardField
    Protected WithEvents FilterEnabled As Global.Exact.Web.UI.Controls.ComboBox
    Protected WithEvents cfFilterTitle As Global.Exact.Web.UI.Controls.CardField
    Protected WithEvents FilterTitleOperator As Global.Exact.Web.UI.Controls.ImageButtonList
    Protected WithEvents FilterTitle As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents cfFilterModified As Global.Exact.Web.UI.Controls.CardField
    Protected WithEvents FilterModified As Global.Exact.Web.UI.Controls.DateRange
    Protected WithEvents ccFilter2 As Global.Exact.Web.UI.Controls.CardColumn
    Protected WithEvents csFilter2 As Global.Exact.Web.UI.Controls.CardSection
    Protected WithEvents cfFilterSectionType As Global.Exact.Web.UI.Controls.CardField
    Protected WithEvents FilterSectionType As Global.Exact.Web.UI.Controls.ComboBox
    Protected WithEvents cfFilterTabPage As Global.Exact.Web.UI.Controls.CardField
    Protected WithEvents FilterTabPage As Global.Exact.Web.UI.Controls.ComboBox
    Protected WithEvents cfFilterPage As Global.Exact.Web.UI.Controls.CardField
    Protected WithEvents FilterPage As Global.Exact.Web.UI.Controls.ComboBox
    Protected WithEvents cfFilterCategory As Global.Exact.Web.UI.Controls.CardField
    Protected WithEvents FilterCategory As Global.Exact.Web.UI.Controls.ComboBox
    Protected WithEvents crData As Global.Exact.Web.UI.Controls.CardRow
    Protected WithEvents ccData As Global.Exact.Web.UI.Controls.CardColumn
    Protected WithEvents csDefinitions As Global.Exact.Web.UI.Controls.CardListView
    Protected WithEvents List As Global.Exact.Web.UI.Controls.ListView
    Protected WithEvents colCaption As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents colDescription As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents colPage As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents colCategory As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents colType As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents colParent As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents colCriteria As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents colEnabled As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents colFullRow As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents colModified As Global.Exact.Web.UI.Controls.ListViewColumn
    Protected WithEvents errNoDataFound As Global.Exact.Web.UI.Controls.BCErrorMessages

    ''' <summary>
    ''' Set on every load from env.IsAdmin. It decides whether the New button shows, whether
    ''' DoChangeState may change a record, and whether the Enabled cells in the list are clickable.
    ''' </summary>
    Private IsEditable As Boolean                   ' Is the table able to edit by the current user?

    '--- define the maint page for this list

    Private Const PAGE_MAINT As String = "BribeNoSection.aspx"

#Region "events"
    ''' <summary>
    ''' Column ordinals into List.Data. They must match the column order of the select in GetData
    ''' exactly: 21 columns, 0 to 20. Inserting or reordering a select column without updating this
    ''' enum shifts every cell after it.
    ''' </summary>
    Private Enum Fields As Integer
        ID = 0
        Caption = 1
        CaptionID = 2
        IsTranslated = 3
        PageCaption = 4
        PageCaptionID = 5
        IsMaint = 6
        Type = 7
        TypeDescription = 8
        TypeDescriptionTermId = 9
        Criteria = 10
        Enabled = 11
        Description = 12
        Created = 13
        Modified = 14
        ParentID = 15
        ParentCaption = 16
        ParentCaptionID = 17
        FullRow = 18
        PageType = 19
        CategoryDescription = 20
    End Enum
    ''' <summary>
    ''' Runs on Init, before Page_Load, so the security and license settings are in place before any
    ''' UI work.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init

        ' Sets the browser support, security level and license type of the current page
        Me.MultiBrowserSupport = True

        ' Set application security level
        Me.AppSecurityLevel = 10

        ' Indicate the type of user licensing needed to execute this program. This parameter affects menus, 
        ' but does not necessarily affect the execution itself.

        Me.AppUserLicenseType = UserLicenseType.Full

    End Sub

    ''' <summary>
    ''' The order matters: IsEditable must be set before InitUI, which uses it for the New button,
    ''' and before DoChangeState, which refuses to toggle without it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        IsEditable = env.IsAdmin
        InitUI()
        DoChangeState()
    End Sub

    Private Sub InitUI()
        'Toolbar
        btnNew.Visible = IsEditable
        If btnNew.Visible Then
            ' BCAction 0 makes CreateURL also pass the selected page and tab filters as PageID and
            ' ParentSectionID to the maintenance page.
            btnNew.navigateURL = CreateURL(PAGE_MAINT, 0)
        End If

        ' Load Combo boxes
        BribeNo.General.UIHelpers.LoadSupportedPages(env, FilterPage)
        ' The categories come from the GarlaTor helpers rather than the BribeNo ones. Their IDs
        ' are matched against s.CategoryID in GetData.
        GarlaTor.General.UIHelpers.LoadCategoriesIntoDropDown(env, FilterCategory)

        'check and show if license message for verify needs to be shown    
        BribeNo.General.UIHelpers.ShowLicenseMessage(env, errMsg)

        ' The tab-page combo only offers sections of type 'T'. Once a page is chosen, it is
        ' narrowed to tabs on that page, with the page value passed through conn.Literal.
        If FilterPage.Value Is Nothing Then
            FilterTabPage.ListValues = "select ID, Caption, CaptionID from BribeNoSections where SectionType = 'T' order by Caption"
        Else
            FilterTabPage.ListValues = String.Concat("select ID, Caption, CaptionID from BribeNoSections where SectionType = 'T' and PageID = ", conn.Literal(FilterPage.Value, 0), " order by Caption")
        End If

        ' Header
        hdrProps.InnerHTML = String.Format("<b>{0}</b>: {1}", term.String(3823, "Version"), BribeNo.General.Settings.GetVersion)

    End Sub
#End Region

#Region "ChangeState"
    ''' <summary>
    ''' Applies one Enabled toggle for the record ID held in ChangeState.
    ''' </summary>
    Private Sub DoChangeState()
        If IsEditable AndAlso ChangeState.Value IsNot Nothing Then
            Try
                Dim bc As New BusinessComponent(env, "BribeNoSections")
                ' The record is opened in Updating lock mode before it is changed.
                bc.Edit(ChangeState.Value, ERLockMode.Updating, EREditOptions.None)
                ' Flips the stored flag, so a record that is True becomes False and the reverse.
                bc.Prop("Enabled").Value = Not bc.Prop("Enabled").Value
                ' A failed update leaves the record unchanged and shows the component's own
                ' errors. Exceptions from the edit or update are caught below and shown as their
                ' message text.
                If Not bc.Update(False) Then errMsg.Errors.AddRange(bc.Errors)
                bc = Nothing
            Catch ex As Exception
                errMsg.Errors.Add(ex.Message)
            End Try
        End If
        ' Cleared in every case, including non-admins and failures. The same ID is then not
        ' toggled again on a later load.
        ChangeState.Value = Nothing
    End Sub
#End Region

#Region "BribeNoSections list"
    ''' <summary>
    ''' Loads the rows for the list. When the query returns zero rows, a "No data found." message is
    ''' shown and the list is hidden.
    ''' </summary>
    Protected Sub List_OnQuery(ByVal sender As Object, ByVal e As EventArgs)

        ' Gets the data to display in the List
        Me.List.Data = GetData()

        ' Determine if the gathered data has found any results
        If Me.List.Rows = 0 Then
            Me.errNoDataFound.Errors.Add(term.String(6450, "No data found."))
            List.Visible = False

        End If

    End Sub

    ''' <summary>
    ''' Creates the url of the next page to call. Passes information about the current record seleted
    ''' </summary>
    Private Function CreateURL(ByVal url As String, Optional BCAction As Integer = -1, Optional ID As String = "") As String

        ' Create an object of UrlCreator
        Dim urlCreator As New UrlCreator(env)
        ' Sets the reference to the page called
        urlCreator.Ref = url

        ' Adds values that will trigger the filters on the next page
        If FilterEnabled.Value IsNot Nothing Then
            ' Every filter with a value is copied into the URL, so the maintenance page gets the
            ' current filter state. A blank filter is left out.
            urlCreator.Add("FilterEnabled", FilterEnabled.Value)
        End If
        If Not String.IsNullOrWhiteSpace(FilterTitle.Value) Then
            ' The title operator is only sent together with a non-blank title. An operator on its
            ' own is dropped.
            urlCreator.Add("FilterTitleOperator", FilterTitleOperator.Value)
            urlCreator.Add("FilterTitle", FilterTitle.Value)
        End If
        If Not String.IsNullOrWhiteSpace(FilterSectionType.Value) Then
            urlCreator.Add("FilterSectionType", FilterSectionType.Value)
        End If
        If Not String.IsNullOrWhiteSpace(FilterTabPage.Value) Then
            urlCreator.Add("FilterTabPage", FilterTabPage.Value)
        End If
        If Not String.IsNullOrWhiteSpace(FilterPage.Value) Then
            urlCreator.Add("FilterPage", FilterPage.Value)
        End If
        If Not String.IsNullOrWhiteSpace(FilterCategory.Value) Then
            urlCreator.Add("FilterCategory", FilterCategory.Value)
        End If

        If FilterModified.ValueFrom IsNot Nothing Then
            ' Both range ends are written as ISO date-only strings, so any time part is not
            ' carried over.
            urlCreator.Add("FilterModified_From", env.FormatDateTime(FilterModified.ValueFrom, DateTimeFormat.ISODateOnly))
        End If
        If FilterModified.ValueTo IsNot Nothing Then
            urlCreator.Add("FilterModified_To", env.FormatDateTime(FilterModified.ValueTo, DateTimeFormat.ISODateOnly))
        End If

        ' The default of -1 leaves BCAction out. For example, a row link calls
        ' CreateURL(PAGE_MAINT, 1, "42") and gets BCAction=1 and ID=42 plus the filters.
        If BCAction > -1 Then
            urlCreator.Add("BCAction", BCAction)
        End If
        If ID.Length > 0 Then
            urlCreator.Add("ID", ID)
        End If
        ' Only for action 0 are the selected page and tab added as PageID and ParentSectionID. Row
        ' links using action 1 never carry them.
        If BCAction = 0 Then
            If FilterPage.Value IsNot Nothing Then
                urlCreator.Add("PageID", FilterPage.Value)
            End If
            If FilterTabPage.Value IsNot Nothing Then
                urlCreator.Add("ParentSectionID", FilterTabPage.Value)
            End If

        End If

        ' Creates the url in string format
        Return urlCreator.ToString()

    End Function

    ''' <summary>
    ''' Writes each row as ten cells in this order: caption link, description, page, category, type,
    ''' parent, criteria, enabled, full row, modified. The order must follow the declared list
    ''' columns. Each value is read through the Fields enum.
    ''' </summary>
    Protected Sub List_OnGetData(ByVal sender As Object, ByVal e As EventArgs)
        Dim ColCount As Integer = Me.List.Columns.Count

        ' Display each columns
        For row As Integer = 0 To Me.List.Rows - 1

            List.RowStart(row)

            ' Create a link around the Caption
            Dim url As String = CreateURL(PAGE_MAINT, 1, List.Data(row, Fields.ID))

            ' The caption is looked up as a term by its CaptionID, with the stored caption as
            ' fallback. It links to the maintenance page in edit mode for that row's ID.
            Me.List.RowCellRef(term.String(List.Data(row, Fields.CaptionID), List.Data(row, Fields.Caption)), url, String.Empty, String.Empty)

            ' Description
            List.RowCell(List.Data(row, Fields.Description), "", True)

            ' Page
            If List.Data(row, Fields.IsMaint) Then
                ' For maintenance-screen pages, RowCellTerm is also given term 25319 with the
                ' fallback "Edit". Other pages get no extra term.
                List.RowCellTerm(List.Data(row, Fields.PageCaptionID), List.Data(row, Fields.PageCaption), 25319, "Edit")
            Else
                List.RowCellTerm(List.Data(row, Fields.PageCaptionID), List.Data(row, Fields.PageCaption), 0, "")
            End If

            ' A section without a category still gets a blank cell, so the later cells stay under
            ' their own columns.
            If List.Data(row, Fields.CategoryDescription) Is Nothing Then
                List.RowCellSpace(1, "")
            Else
                ' Category
                List.RowCell(List.Data(row, Fields.CategoryDescription), "", True)
            End If

            'Type
            List.RowCellTerm(List.Data(row, Fields.TypeDescriptionTermId), List.Data(row, Fields.TypeDescription), 0, "")


            ' ParentID is null when the left join found no parent section. A blank cell keeps the
            ' columns aligned.
            If List.Data(row, Fields.ParentID) Is Nothing Then
                List.RowCellSpace(1, "")
            Else
                List.RowCellTerm(List.Data(row, Fields.ParentCaptionID), List.Data(row, Fields.ParentCaption), 0, "")
            End If

            'Criteria
            If String.IsNullOrWhiteSpace(List.Data(row, Fields.Criteria)) Then
                ' Criteria that are null, empty or only whitespace show as a blank cell.
                List.RowCellSpace(1, "")
            Else
                List.RowCell(List.Data(row, Fields.Criteria), "", True)
            End If

            'Enabled
            If IsEditable Then
                ' Administrators get a pointer-cursor cell whose click calls the client function
                ' ChangeActiveState with the row ID. The ID is concatenated straight into the
                ' attribute text.
                List.RowCellCheck(List.Data(row, Fields.Enabled), Base.Checkmark.Transparent, "align=""center"" style=""cursor: pointer;"" onClick=""ChangeActiveState('" & List.Data(row, Fields.ID) & "');""")
            Else
                List.RowCellCheck(List.Data(row, Fields.Enabled), Checkmark.Transparent, "align=""center""")
            End If

            'Full row
            List.RowCellCheck(List.Data(row, Fields.FullRow), Checkmark.Green, "align=""center""")

            'Modified
            List.RowCellDate(List.Data(row, Fields.Modified), DateTimeFormat.Unformatted, "")

            ' Close the row data
            List.RowEnd()

        Next


    End Sub


    ''' <summary>
    ''' Builds a single query over supported pages, sections, section-type descriptions, parent
    ''' sections and categories. It adds a WHERE term only for each filter that has a value, then
    ''' one ORDER BY from the list's sort column.
    ''' </summary>
    Private Function GetData()

        ' Create a new instance of QueryBuilder
        Dim qb As New QueryBuilder(conn)

        With qb
            ' Define the select statement           
            .AppendSelect("s.ID, s.Caption, s.CaptionID, case when s.CaptionXML is null then 0 else 1 end as CaptionTranslated, p.Caption, p.CaptionID, p.IsMaintScreen, s.SectionType, dd.Description, dd.TermID, s.Criteria, s.Enabled, s.Description, s.syscreated, s.sysmodified, parent.ID, parent.Caption, parent.CaptionID, s.FullRow, p.PageType, cat.Description")
            ' Define the FROM clause
            .AppendFrom("BribeNoSupportedPages p")
            ' These are inner joins, so a section whose page is not in BribeNoSupportedPages
            ' is never listed.
            .AppendFrom(JoinType.Join, "BribeNoSections s", "s.PageID = p.ID")
            ' An inner join. A section whose SectionType has no matching DDtests row for that
            ' table and field is left out of the list. The matched row supplies the type
            ' description and its term ID.
            .AppendFrom(JoinType.Join, "DDtests dd", "dd.TableName = 'BribeNoSections' and dd.FieldName = 'SectionType' and dd.DatabaseChar = s.SectionType")
            ' Left joins, so sections without a parent or a category are still listed. The parent
            ' and category columns then come back null, which List_OnGetData handles.
            .AppendFrom(JoinType.LeftOuterJoin, "BribeNoSections parent", "parent.ID = s.ParentSectionID")
            .AppendFrom(JoinType.LeftOuterJoin, "GarlaTorCategories cat", "cat.ID = s.CategoryID")

            If FilterEnabled.Value IsNot Nothing Then
                .AppendWhere("s.Enabled", FilterEnabled.Value)
            End If

            If FilterTitle.Value IsNot Nothing Then
                ' The operator chosen in the image button list is cast to Operators and applied to
                ' the caption.
                .AppendWhere("s.Caption", CType(FilterTitleOperator.Value, Operators), FilterTitle.Value)
            End If

            If FilterModified.Value IsNot Nothing Then
                ' The date range is applied to s.Sysmodified using the From and To ends of the
                ' range control.
                .AppendWhere("s.Sysmodified", FilterModified.ValueFrom, FilterModified.ValueTo)
            End If

            If FilterSectionType.Value IsNot Nothing Then
                .AppendWhere("s.SectionType", FilterSectionType.Value)
            End If

            If FilterTabPage.Value IsNot Nothing Then
                ' The tab-page filter matches sections whose parent is the chosen tab section.
                .AppendWhere("s.ParentSectionID", FilterTabPage.Value)
            End If

            If FilterPage.Value IsNot Nothing Then
                .AppendWhere("s.PageID", FilterPage.Value)
            End If

            If FilterCategory.Value IsNot Nothing Then
                .AppendWhere("s.CategoryID", FilterCategory.Value)
            End If

            ' User has clicked on a ColumnHeader to sort by that column

            Select Case List.SortColumn
                ' Maps the sort column's ID to an SQL expression, and the list's SortDescending
                ' flag sets the direction.
                Case "colCaption"
                    .AppendOrderBy("s.Caption", List.SortDescending)
                Case "colCaptionTranslated"
                    .AppendOrderBy("CaptionTranslated", List.SortDescending)
                Case "colDescription"
                    .AppendOrderBy("s.Description", List.SortDescending)
                Case "colPage"
                    .AppendOrderBy("p.Caption", List.SortDescending)
                Case "colCategory"
                    .AppendOrderBy("cat.Description", List.SortDescending)
                Case "colIsMaint"
                    .AppendOrderBy("p.IsMaintScreen", List.SortDescending)
                Case "colType"
                    .AppendOrderBy("s.SectionType", List.SortDescending)
                Case "colCriteria"
                    .AppendOrderBy("s.Criteria", List.SortDescending)
                Case "colEnabled"
                    .AppendOrderBy("s.Enabled", List.SortDescending)
                Case "colParent"
                    .AppendOrderBy("parent.Caption", List.SortDescending)
                Case "colFullRow"
                    .AppendOrderBy("s.FullRow", List.SortDescending)
                Case "colCreated"
                    .AppendOrderBy("s.Syscreated", List.SortDescending)
                Case Else

                    ' Any other value, including no sort column chosen, sorts by last
                    ' modification.
                    .AppendOrderBy("s.Sysmodified", List.SortDescending)
            End Select

        End With

        ' Execute the query and return the data
        Return conn.Query(qb, Nothing, EDLQueryOptions.None, Nothing, -1)

    End Function
#End Region

End Class
