' Lists request records of one configured request type in a list view that can be filtered and
' sorted, with links to create, edit and preview them. Page_Load reads the request type from an
' ESpace setting and sends the user to the settings page when none is set. It then uses that type
' to build the New link and the status choices. When the list asks for data, GetData turns the
' filter controls and the current sort column into a query. ListDefinitionsOnGetData then renders
' each returned row by column position through the Fields enum, using GetEditURL and GetViewURL
' for the row links.
Imports Exact.Web.UI.Controls
Imports SelvoRio.General
Imports GarlaTor.General
Imports Exact.Core
Imports Exact.Common
Imports Exact.Data

Public Class SelvoRio
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents ExactCSS As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Card As Exact.Web.UI.Controls.CardControl
    Protected WithEvents hdr As Exact.Web.UI.Controls.Header
    Protected WithEvents hdrProps As HeaderProperties
    Protected WithEvents Buttons As ButtonBar
    Protected WithEvents btnClose As Button
    Protected WithEvents btnNew As Button
    Protected WithEvents btnRefresh As Button
    Protected WithEvents errmsg As BCErrorMessages
    Protected WithEvents crFilter As CardRow
    Protected WithEvents ccFilter As CardColumn
    Protected WithEvents csFilter As CardSection
    Protected WithEvents cfFilter As CardField
    Protected WithEvents Status As CheckBoxList
    Protected WithEvents cfFilterDescription As CardField
    Protected WithEvents DescriptionOperator As ImageButtonList
    Protected WithEvents Description As InputField
    Protected WithEvents cfFilterCategory As CardField
    Protected WithEvents FilterCategory As ComboBox
    Protected WithEvents cfFilterModified As CardField
    Protected WithEvents Modified As DateRange
    Protected WithEvents crDefinitions As CardRow
    Protected WithEvents ccDefinitions As CardColumn
    Protected WithEvents csDefinitions As CardListView
    Protected WithEvents ListDefinitions As ListView
    Protected WithEvents colTitle As ListViewColumn
    Protected WithEvents colCategory As ListViewColumn
    Protected WithEvents colID As ListViewColumn
    Protected WithEvents colStatus As ListViewColumn
    Protected WithEvents colCreated As ListViewColumn
    Protected WithEvents colModified As ListViewColumn

    ''' <summary>
    ''' Column positions in the result of GetData; each value must match the order of that select
    ''' list, so changing one means changing the other.
    ''' </summary>
    Private Enum Fields
        ID = 0
        HID = 1
        Title = 2
        StatusDescription = 3
        StatusTermID = 4
        Created = 5
        Modified = 6
        CategoryDescription = 7
    End Enum

    ''' <summary>
    ''' Sets the page requirements before loading: multi-browser support, an employee license type
    ''' and security level 10.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        MultiBrowserSupport = True
        AppUserLicenseType = UserLicenseType.Exact_Employee
        AppSecurityLevel = 10
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim requestType As Integer
        ' -1 is the fallback when no setting is stored, and any negative value counts as not
        ' configured; the redirect with True ends the response so nothing below runs.
        requestType = env.Setting(SettingType.ESpace, "AlreTorListRequestType", -1)
        If requestType < 0 Then
            Response.Redirect("SelvoRioettings.aspx", True)
        End If

        ' The New button opens the request form with BCAction 0 and the configured type, while
        ' edit links use BCAction 1 with a record ID.
        Dim url As New UrlCreator(env)
        url.Ref = "WflRequest.aspx"
        url.Add("BCAction", 0)
        url.Add("Type", requestType)
        btnNew.navigateURL = url.ToString

        hdrProps.InnerHTML = $"<b>{term.String(3823, "Version")}</b>: {Settings.GetVersion()}"
        ' Status choices are limited to the statuses of the configured type and follow their
        ' OrderID sequence; requestType is an Integer, so the concatenated text is a number.
        Status.ListValues = "select StatusID, Description, DescriptionTermID from RequestTypeStatus where AbsenceTypesID = " & requestType & " order by OrderID"
        UIHelpers.LoadCategoriesIntoDropDown(env, FilterCategory)

        Settings.ShowLicenseErrors(env, errmsg)
    End Sub

    Private Function GetData()
        Dim qb As New QueryBuilder(conn)
        With qb
            .AppendSelect("a.ID, a.HID, a.Description, rs.Description, rs.DescriptionTermID, a.Syscreated, a.Sysmodified, cat.Description")
            .From = "Absences a"
            ' The inner join drops any record whose status has no row for its own type in
            ' RequestTypeStatus, so such records never appear in the list.
            .AppendFrom(JoinType.InnerJoin, "RequestTypeStatus rs", "rs.StatusID = a.Status and rs.AbsenceTypesID = a.Type")
            ' try_cast yields NULL for a free-text value that is not a valid GUID, so the left
            ' join leaves the category columns empty instead of failing the query.
            .AppendFrom(JoinType.LeftJoin, "GarlaTorCategories cat", "cat.ID = try_cast(a.FreeTextField_11 as uniqueidentifier)")
            ' a.Type is bound to parameter 1, whose value is the same request-type setting passed
            ' to conn.Query at the end.
            .AppendWhereParameter("a.Type", 1)

            Dim fieldValue As Operators
            ' Each filter is added only when its control has a value, so an empty filter card
            ' returns every record of the type.
            If Status.Value IsNot Nothing Then .AppendWhere("a.Status", Operators.OpIn, Status.Value)
            If Description.Value IsNot Nothing Then
                ' The operator picked in DescriptionOperator is cast to Operators and decides how
                ' the entered description is compared.
                fieldValue = CType(DescriptionOperator.Value, Operators)
                .AppendWhere("a.Description", fieldValue, Description.Value)
            End If
            If Modified.Value IsNot Nothing Then .AppendWhere("a.Sysmodified", Modified.ValueFrom, Modified.ValueTo)
            If FilterCategory.Value IsNot Nothing Then
                .AppendWhere("cat.ID", FilterCategory.Value)
            End If

            ' Status sorts by the numeric a.Status rather than the shown description. Any other or
            ' missing sort column, including colModified, falls back to the modification date.
            Select Case ListDefinitions.SortColumn
                Case "colTitle"
                    .AppendOrderBy("a.Description", ListDefinitions.SortDescending)
                Case "colID"
                    .AppendOrderBy("a.HID", ListDefinitions.SortDescending)
                Case "colCategory"
                    .AppendOrderBy("cat.Description", ListDefinitions.SortDescending)
                Case "colStatus"
                    .AppendOrderBy("a.Status", ListDefinitions.SortDescending)
                Case "colCreated"
                    .AppendOrderBy("a.Syscreated", ListDefinitions.SortDescending)
                Case Else
                    .AppendOrderBy("a.Sysmodified", ListDefinitions.SortDescending)
            End Select
        End With
        Return conn.Query(qb, env.Setting(SettingType.ESpace, "AlreTorListRequestType", -1))
    End Function

    Protected Sub ListDefinitionsOnQuery(ByVal sender As Object, ByVal e As EventArgs)
        ListDefinitions.Data = GetData()
    End Sub

    Protected Sub ListDefinitionsOnGetData(ByVal sender As Object, ByVal e As EventArgs)
        With ListDefinitions
            ' Cells are written in a fixed order: title, human ID, category, status, created,
            ' modified, then a preview icon.
            For i As Integer = 0 To .Rows - 1
                .RowStart(i)
                ' Only admins get the title as an edit link; the human ID cell below links to the
                ' edit page for every user.
                If env.IsAdmin() Then
                    .RowCellRef(.Data(i, Fields.Title), GetEditURL(.Data(i, Fields.ID)))
                Else
                    .RowCell(.Data(i, Fields.Title))
                End If
                .RowCellRef(Tools.FormatHumanID(.Data(i, Fields.HID)), GetEditURL(.Data(i, Fields.ID)))
                ' A record without a category still gets a blank cell, so the later cells stay in
                ' their columns.
                If (.Data(i, Fields.CategoryDescription) Is Nothing) Then
                    .RowCellSpace()
                Else
                    .RowCell(.Data(i, Fields.CategoryDescription))
                End If
                ' The status cell uses the term ID from RequestTypeStatus, with the stored
                ' description passed alongside.
                .RowCellTerm(.Data(i, Fields.StatusTermID), .Data(i, Fields.StatusDescription))
                .RowCellDate(.Data(i, Fields.Created))
                .RowCellDate(.Data(i, Fields.Modified))
                .RowCellImageRef("preview.svg", GetViewURL(.Data(i, Fields.ID)))
                .RowEnd()
            Next
        End With
    End Sub

    ''' <summary>
    ''' Builds the request form link in edit mode, BCAction 1, for the given record ID.
    ''' </summary>
    Private Function GetEditURL(ByVal ID As Object) As String
        Dim url As New UrlCreator(env)
        url.Ref = "WflRequest.aspx"
        url.Add("BCAction", 1)
        url.Add("ID", ID)
        Return url.ToString
    End Function

    ''' <summary>
    ''' Builds the link on AlreTorList.aspx for the given record ID, used by the preview icon in
    ''' each row's last cell.
    ''' </summary>
    Private Function GetViewURL(ByVal ID As Object) As String
        Dim url As New UrlCreator(env)
        url.Ref = "AlreTorList.aspx"
        url.Add("ID", ID)
        Return url.ToString
    End Function

End Class
