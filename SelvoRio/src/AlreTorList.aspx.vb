' Renders a configured list as an HTML page, a JSON payload or an xlsx download, choosing one per
' request from input fields such as json and Excel. Page_Load checks a user setting, resolves the
' list key and builds a single EasyListWorker, then passes it to DoDisplay, DoJson or DoExcel.
' Each of those calls the worker's InitList before InitListData and only then reads data. Shared
' helpers rebuild this page's URL from the current query string plus the worker's parameters, and
' escape text placed inside generated JavaScript.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Exact.Common
Imports Exact.Core
Imports Exact.Core.Tools
Imports SelvoRio.General
Imports Exact.Web.UI.Controls
Imports System.Text

Public Class AlreTorList
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents ExactCSS As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents phCSS As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents noheader As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents nocaption As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents noparam As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents notitle As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents js As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents inscript As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents jquery As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents json As Global.Exact.Web.UI.Controls.InputField
    Protected Title As Global.Exact.Web.UI.Controls.InputField
    Protected ID As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents HID As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents Excel As Global.Exact.Web.UI.Controls.InputField
    Protected WithEvents Card As Global.Exact.Web.UI.Controls.CardControl
    Protected WithEvents hdr As Global.Exact.Web.UI.Controls.Header
    Protected WithEvents hbExcel As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hbPrint As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hbDefinition As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hbFavorite As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hbAddWidget As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents btnBar As Global.Exact.Web.UI.Controls.ButtonBar
    Protected WithEvents btnRefresh As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents btnParameters As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents errLicense As Global.Exact.Web.UI.Controls.BCErrorMessages
    Protected WithEvents cr As Global.Exact.Web.UI.Controls.CardRow
    Protected WithEvents List As Global.Exact.Web.UI.Controls.ListView
    Protected WithEvents errNoDataFound As Global.Exact.Web.UI.Controls.BCErrorMessages

    ''' <summary>
    ''' Sets IgnoreCallStack to true when any embed flag (js, inscript, jquery), the modal query
    ''' flag or notitle is set. For example, a request with js=1 sets it whatever the other values
    ''' are.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        Me.AppSecurityLevel = SecurityLevel.None
        Me.AppUserLicenseType = UserLicenseType.None
        Dim IgnoreCallStack = (Me.js.Value = 1 OrElse Me.inscript.Value = 1 OrElse Me.jquery.Value = 1 OrElse Me.IsModal OrElse Me.notitle.Value = 1)
        Me.IgnoreCallStack = IgnoreCallStack
    End Sub


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A user without the AlreTorListRequestType setting (default -1) is sent to the settings
        ' page first.
        If MyBase.env.Setting(SettingType.User, "AlreTorListRequestType", -1) < 0 Then
            ' A user whose setting is missing gets the default -1 and is sent here. Passing True
            ' ends the response, so nothing below runs for that user.
            Response.Redirect("SelvoRioettings.aspx", True)
            Exit Sub
        End If

        'set key / addhid
        Dim AddHID As Integer = 0
        If Me.HID.Value IsNot Nothing Then
            ' A value with a dot after its first character is treated as a formatted human ID. Any
            ' other value, including one starting with a dot, is parsed as a plain number.
            If Me.HID.Value.ToString.IndexOf(".") > 0 Then
                AddHID = Tools.ParseHumanID(CStr(Me.HID.Value))
            Else
                AddHID = MyBase.env.ParseNumber(CStr(Me.HID.Value))
            End If
        End If
        ' Negative results are clamped, so an HID of "-5" becomes 0.
        If AddHID < 0 Then AddHID = 0

        'parse guid
        Dim sGUID As String = Tools.ValidateGuid(CStr(Me.ID.Value))

        'get easy list worker
        Dim elWorker As New EasyListWorker(MyBase.env, MyBase.term, Me.List, Me.errNoDataFound, Me.errLicense, Me.IsExporting, Me.Printable, Me.IsPostBack, AddHID, sGUID, False, Me.IsModal, (Me.json.Value = 1), "", (Me.js.Value = 1))

        'create list and fill data
        If Me.json.Value = 0 Then
            ' The json flag takes priority: with json=1 the Excel flag is ignored and DoJson runs
            ' instead.
            If Me.Excel.Value = 1 Then
                DoExcel(elWorker)
            Else
                DoDisplay(elWorker)
            End If
        Else
            DoJson(elWorker)
        End If
        ' Cleared after the request is handled, so the export flag is not left set on the rendered
        ' page.
        Me.Excel.Value = 0
    End Sub

    Public ReadOnly Property IsModal As Boolean
        Get
            ' Read straight from the query string rather than from an input field, and only the
            ' exact string "1" counts as modal.
            Return (Request.QueryString("IsModal") = "1")
        End Get
    End Property

    Private Sub DoDisplay(ByRef elWorker As EasyListWorker)
        'init list
        If Not elWorker.InitList Then
            ' When InitList fails, missing SQL parameters produce an error message
            ' (AskParameters.No) or a client redirect to the parameter page carrying the full
            ' query string (Button). A failure with no request info, or with no parameters needed,
            ' calls AccessDenied. For AboveEasyList nothing happens here, because the inputs are
            ' built further down.
            If elWorker.EasyListRequestInfo IsNot Nothing AndAlso elWorker.NeedSQLParameters Then
                If elWorker.EasyListRequestInfo.AskParameter = RequestInformation.AskParameters.No Then
                    Me.errNoDataFound.Errors.Add(Me.term.ConstructTerm(20005, "Missing", 26031, ":Parameters")) 'Missing:Parameters"
                ElseIf elWorker.EasyListRequestInfo.AskParameter = RequestInformation.AskParameters.Button Then
                    Dim URLParams As String = "AlreTorListParams.aspx?" & Me.Request.QueryString.ToString
                    Me.RedirectClient(URLParams, True)
                End If
            Else
                Me.AccessDenied()
            End If
        End If

        'kolomnamen onzichtbaar !
        If Me.nocaption.Value = 1 Then
            elWorker.EasyListRequestInfo.ShowColumnHeaders = False
        End If
        ' Forcing No here means the parameter-UI branches below are skipped.
        If Me.noparam.Value = 1 Then
            elWorker.EasyListRequestInfo.AskParameter = RequestInformation.AskParameters.No
        End If

        If Me.notitle.Value = 1 Then
            Me.hdr.Visible = False
            Me.btnClose.Visible = False
        End If

        'create params input
        Me.btnParameters.Visible = False
        ' Button shows a link to the parameter page and loads data at once. AboveEasyList builds
        ' inputs into cr and loads only if the helper succeeds. Every other mode loads
        ' immediately.
        If elWorker.EasyListRequestInfo.AskParameter = RequestInformation.AskParameters.Button Then
            'params button
            SetParamsButton(elWorker.NeedSQLParameters, elWorker.GetParams)

            elWorker.InitListData()
        ElseIf elWorker.EasyListRequestInfo.AskParameter = RequestInformation.AskParameters.AboveEasyList Then
            If CreateParamsInput(elWorker) Then
                elWorker.InitList()
                elWorker.InitListData()
            End If
        Else
            'create parameters
            elWorker.InitListData()
        End If

        'definition button
        If elWorker.EasyListRequestInfo IsNot Nothing Then
            Me.hbDefinition.navigateURL = MyBase.GetStandardRef(Exact.Web.Standard.StandardRef.SelvoRio, elWorker.EasyListRequestInfo.ID)
        Else
            Me.hbDefinition.Visible = False
        End If

        'excel click
        Me.hbExcel.OnClick = "AlreTorListExcelExport();"

        'get title
        Dim PageTitle As String = GetEasyListTitle(elWorker)
        Me.hdr.Caption = PageTitle
        Me.hdr.CaptionID = 0

        'only show no header if requested
        If Me.noheader.Value = 1 Then
            'only header
            Me.hdr.Visible = False
            ' Hiding btnBar also hides the bulk action buttons that AddBulkActionButtons inserts
            ' into it later.
            Me.btnBar.Visible = False
        End If

        ' The worker's alignment CSS is wrapped in a style block and added to phCSS. A null or
        ' whitespace result adds nothing.
        Dim ColumnStatistics As String = elWorker.GetCSSAlignment()
        If Not String.IsNullOrWhiteSpace(ColumnStatistics) Then
            Me.phCSS.Controls.Add(New LiteralControl("<style>" & vbNewLine & ColumnStatistics & vbNewLine & "</style>"))
        End If

        SetSysPageUrl(elWorker.GetParams)

        'set onclick for favorite
        FavoriteOnClick(elWorker, PageTitle)
        ' Runs after InitList, so the list columns it searches for the checkbox column already
        ' exist.
        AddBulkActionButtons(elWorker)
    End Sub

    ''' <summary>
    ''' Adds bulk buttons only on a normal interactive page. The list must allow bulk actions and
    ''' the license must be present. None of the json, js, inscript, jquery or Excel flags may be
    ''' set, and the page must not be exporting or printable.
    ''' </summary>
    Private Sub AddBulkActionButtons(ByRef elWorker As EasyListWorker)
        Dim EasyList As RequestInformation = elWorker.EasyListRequestInfo
        If EasyList Is Nothing OrElse (Not EasyList.AllowBulkActions) Then
            Return
        End If
        Dim EasyVerify As Boolean = General.Settings.HasEasyVerifyLicense(MyBase.env)
        If Not EasyVerify Then
            Return
        End If

        If Me.json.Value = 1 Then
            Return
        End If
        If Me.js.Value = 1 Then
            Return
        End If
        If Me.inscript.Value = 1 Then
            Return
        End If
        If Me.jquery.Value = 1 Then
            Return
        End If
        If Me.Excel.Value = 1 Then
            Return
        End If
        If Me.IsExporting > 0 Then
            Return
        End If
        If Me.Printable Then
            Return
        End If

        Dim CheckboxColumnId As String = elWorker.ColumnNamePrefix & "chk"
        Dim HasCheckboxColumn As Boolean = False
        ' The list must contain a checkbox column whose ID is the worker's column prefix plus
        ' "chk", compared case-insensitively. Without it, no buttons are added.
        For Each column In List.Columns
            Dim asCheckbox = TryCast(column, Exact.Web.UI.Controls.ListViewCheckBoxColumn)
            If asCheckbox IsNot Nothing AndAlso String.Equals(asCheckbox.ID, CheckboxColumnId, StringComparison.OrdinalIgnoreCase) Then
                HasCheckboxColumn = True
                Exit For
            End If
        Next
        If Not HasCheckboxColumn Then
            Return
        End If
        ' Built as the list ID, then "$", then the column ID, and handed to AlreTorListBulkExecute
        ' as its third argument.
        Dim CheckboxColumnName As String = Me.List.ID & "$" & CheckboxColumnId

        Dim actions = BulkActionWorker.GetActions(MyBase.env, MyBase.conn, EasyList.ID, True)
        ' Buttons are inserted just before btnClose, in the order the actions are returned. If
        ' btnClose is at index 2, three actions land at 2, 3 and 4 and Close moves to 5. If
        ' btnClose is not in the bar, the buttons are appended at the end.
        Dim StartIndex As Integer = btnBar.Controls.IndexOf(btnClose)
        If StartIndex < 0 Then
            StartIndex = btnBar.Controls.Count
        End If

        For Each action In actions
            If BulkActionWorker.UserMayExecute(MyBase.env, action) Then
                Dim ConfirmText = ""
                ' Confirm text is resolved through the term only when the action has a text or a
                ' positive term ID. Otherwise it stays empty.
                If Not String.IsNullOrWhiteSpace(action.ConfirmText) OrElse action.ConfirmTermID > 0 Then
                    ConfirmText = CStr(Me.term.String(action.ConfirmTermID, If(action.ConfirmText, "")))
                End If

                Dim btn As New Exact.Web.UI.Controls.Button()
                ' Braces and hyphens are stripped from the action ID, so "{a-b}" yields the
                ' control ID "btnBulkab".
                btn.ID = "btnBulk" & action.ID.Replace("{", "").Replace("}", "").Replace("-", "")
                btn.Caption = action.Caption
                btn.CaptionID = action.CaptionID
                ' All three arguments sit inside single-quoted JavaScript literals, so each one
                ' passes through JsString first.
                btn.OnClick = String.Format("AlreTorListBulkExecute('{0}', '{1}', '{2}');", JsString(action.ID), JsString(ConfirmText), JsString(CheckboxColumnName))
                If Not String.IsNullOrWhiteSpace(action.CaptionSuffix) Then
                    btn.CaptionSuffix = action.CaptionSuffix
                    btn.CaptionSuffixID = action.CaptionSuffixID
                End If
                btnBar.Controls.AddAt(StartIndex, btn)
                StartIndex = StartIndex + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Escapes text for a single-quoted JavaScript literal and returns "" for Nothing. Backslashes
    ''' are escaped first, so the backslashes added later are not doubled. CR is dropped and LF
    ''' becomes \n, so CRLF turns into a single \n. Double quotes and angle brackets become hex
    ''' escapes, so they cannot end an HTML attribute or a script tag. For example, a'b becomes
    ''' a\'b.
    ''' </summary>
    Private Function JsString(s As String) As String
        If s Is Nothing Then
            Return ""
        End If
        Return s.
            Replace("\", "\\").
            Replace("'", "\'").
            Replace("""", "\x22").
            Replace(vbCr, "").
            Replace(vbLf, "\n").
            Replace("<", "\x3c").
            Replace(">", "\x3e")
    End Function

    ''' <summary>
    ''' Uses this precedence: any non-Nothing Title field value (even an empty one), then the list's
    ''' CustomPageTitle, then a term combining the formatted HID and the description.
    ''' </summary>
    Private Function GetEasyListTitle(ByVal elWorker As EasyListWorker) As String
        'get title
        Dim PageTitle As String = ""
        If Me.Title.Value IsNot Nothing Then
            PageTitle = CStr(Me.Title.Value)
        ElseIf elWorker.EasyListRequestInfo.CustomPageTitle <> "" Then
            PageTitle = elWorker.EasyListRequestInfo.CustomPageTitle
        Else
            PageTitle = Me.term.ConstructTerm(0, "Easy Lists", 0, String.Format(":{0} - {1}", Tools.FormatHumanID(CStr(elWorker.EasyListRequestInfo.HID)), elWorker.EasyListRequestInfo.Description))
        End If
        Return PageTitle
    End Function

    ''' <summary>
    ''' Every path ends in ReturnJsonData, which ends the response. A failed InitList yields either
    ''' an error object for missing parameters or an empty body.
    ''' </summary>
    Private Sub DoJson(ByRef elWorker As EasyListWorker)
        Dim JsonData As String = ""
        'init list
        If Not elWorker.InitList Then
            If elWorker.EasyListRequestInfo IsNot Nothing AndAlso elWorker.NeedSQLParameters Then
                JsonData = "{""error"":""" & Me.term.ConstructTerm(20005, "Missing", 26031, ":Parameters") & """}" '"Missing:Parameters"
                ReturnJsonData(JsonData)
                Return
            Else
                ReturnJsonData("")
                Return
            End If
        End If

        ' InitList is called again here before InitListData.
        elWorker.InitList()
        If elWorker.InitListData Then
            JsonData = elWorker.GetDataAsJson()
        Else
            ' Double quotes in the message are replaced with single quotes so the text cannot end
            ' the JSON string it is placed in.
            JsonData = "{""error"":""" & elWorker.GetNoDataFoundMessage.Replace("""", "'") & """}"
        End If

        ReturnJsonData(JsonData)
    End Sub

    Private Sub DoExcel(ByRef elWorker As EasyListWorker)
        If elWorker.InitList Then
            ' Switches the worker to JSON output with totals appended, so the grid is built from
            ' the same JSON format that DoJson returns. If InitList or InitListData fails, no file
            ' is written.
            elWorker.IsJson = True
            elWorker.AppendTotalsToJson = True
            If Not elWorker.InitListData Then
                Return
            End If

            Dim Report As ExcelReport = ExcelReportBuilder.Create(GetEasyListTitle(elWorker), MyBase.env.Division, MyBase.env.DivisionName, MyBase.env.UserInfo.FullName, elWorker.EasyListRequestInfo.Parameters_Info, elWorker.EasyListRequestInfo.ParametersNumberOfColumns, elWorker.EasyListRequestInfo.ParametersShowSectionTitle)
            Dim JsonData = elWorker.GetDataAsJson()
            Report.Grid = ExcelGrid.FromJson(JsonData)
            ' Totals rows are recognised by the "__easylisttotal" field and emphasised.
            ' ApplyListColumns then removes that column from the output.
            Report.Grid.EmphasisField = "__easylisttotal"
            ApplyListColumns(Report.Grid, elWorker)
            ' The download's file name is the report title followed by .xlsx.
            XlsxWriter.Download(Report, Report.Title & ".xlsx")
        End If
    End Sub

    ''' <summary>
    ''' Always removes the totals column. When VisibleColumns is Nothing it stops there, skipping
    ''' both term translation and header captions.
    ''' </summary>
    Private Sub ApplyListColumns(ByRef grid As ExcelGrid, ByRef elWorker As EasyListWorker)
        If grid Is Nothing Then
            Return
        End If

        'Don't show "easylisttotal" column in export
        For index As Integer = grid.Columns.Count - 1 To 0 Step -1
            If String.Equals(grid.Columns(index).Field, "__easylisttotal", StringComparison.OrdinalIgnoreCase) Then
                grid.Columns.RemoveAt(index)
            End If
        Next

        If elWorker.VisibleColumns Is Nothing Then
            Return
        End If

        ' Must run before the visibility pass, because it pairs each TERMID column with the column
        ' that follows it. Removing hidden columns first would break that adjacency.
        TranslateTermValues(grid)

        'Remove columns that are not visible in the web grid (also on the totals tab)
        For index As Integer = grid.Columns.Count - 1 To 0 Step -1
            Dim gridColumn As ExcelGridColumn = grid.Columns(index)
            Dim targetColumn As TotalsWorker.ColumnInfo = Nothing
            For Each visibleColuln As TotalsWorker.ColumnInfo In elWorker.VisibleColumns
                If String.Equals(visibleColuln.InternalName, gridColumn.Field, StringComparison.OrdinalIgnoreCase) Then
                    targetColumn = visibleColuln
                    Exit For
                End If
            Next

            ' A grid column with no matching InternalName, or one matched to a checkbox column, is
            ' dropped. Every other column gets its caption from TotalsWorker.ColumnCaption.
            If targetColumn Is Nothing OrElse targetColumn.IsCheckbox Then
                grid.Columns.RemoveAt(index)
            Else
                gridColumn.Header = TotalsWorker.ColumnCaption(Me.term, targetColumn.Label, targetColumn.TermID)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pairs each column whose field starts with TERMID (any case) with the column right after it.
    ''' With columns TermID_Status, Status and Amount, only Status is translated, using
    ''' TermID_Status. Of two TERMID columns in a row, only the second is paired, and a TERMID
    ''' column is never itself a target.
    ''' </summary>
    Private Sub TranslateTermValues(ByRef grid As ExcelGrid)
        If grid.Rows Is Nothing Then
            Return
        End If

        Dim translateColumns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim LastTermColumn As String = Nothing

        For Each gridColumn In grid.Columns
            ' A Nothing field is treated as "", so it never counts as a term column.
            If (If(gridColumn.Field, "")).ToUpperInvariant.StartsWith("TERMID") Then
                LastTermColumn = gridColumn.Field
            Else
                If Not LastTermColumn Is Nothing Then
                    translateColumns(gridColumn.Field) = LastTermColumn
                End If
                LastTermColumn = Nothing
            End If
        Next

        If translateColumns.Count = 0 Then
            Return
        End If

        For Each row In grid.Rows
            For Each Value In translateColumns
                Dim FieldValue As Object = Nothing
                Dim TermIdValue As Object = Nothing
                If row.TryGetValue(Value.Key, FieldValue) AndAlso row.TryGetValue(Value.Value, TermIdValue) Then
                    Dim VarcharValue = TryCast(FieldValue, String)
                    Dim TermIdValueAsInteger As Integer
                    ' A value is replaced only when it is a string and the term ID parses to a
                    ' positive integer. The original text is passed to term.String as well.
                    If VarcharValue IsNot Nothing AndAlso TermIdValue IsNot Nothing AndAlso Integer.TryParse(TermIdValue.ToString(), TermIdValueAsInteger) AndAlso TermIdValueAsInteger > 0 Then
                        row(Value.Key) = Me.term.String(TermIdValueAsInteger, VarcharValue)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Response.End stops the rest of page processing, so the callers' Return statements and later
    ''' page events do not run.
    ''' </summary>
    Private Sub ReturnJsonData(data As String)
        Response.ContentType = "application/json"
        Response.Charset = "utf-8"
        Response.Write(data)
        Response.End()
    End Sub

    Private Sub SetSysPageUrl(ByVal params As Object())
        Dim url As String = GetFullURL("AlreTorList.aspx", params)

        'Use script in (ASP.NET) page to set the 'sysPageUrl' variable
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("function SelvoRioysPageURL() {")
        sb.AppendLine(String.Format("sysPageUrl='{0}';", JsString(url)))
        sb.AppendLine("}")
        ' The script block is registered under a fixed key with this page's type, so repeat
        ' registrations with the same key add nothing more. The final True makes the framework add
        ' the script tags.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SelvoRioetSysPageUrl", sb.ToString, True)
        sb = Nothing
    End Sub

    ''' <summary>
    ''' Hides the favorite button when there is no list info. Otherwise it builds a URL that keeps
    ''' the modal state only as IsModal=1 and adds the sort column when sorting is allowed.
    ''' </summary>
    Private Sub FavoriteOnClick(ByRef elWorker As EasyListWorker, ByVal PageTitle As String)
        If elWorker Is Nothing OrElse elWorker.EasyListRequestInfo Is Nothing Then
            'nothing to do
            Me.hbFavorite.Visible = False
            Return
        End If

        'favorite url
        Dim url As String = Me.GetFullURL("AlreTorList.aspx", elWorker.GetParams, False)
        If elWorker.EasyListRequestInfo.AllowSorting Then
            AddUrlParam(url, "List_col", Me.List.SortColumn, "&", False)
            If Me.List.SortDescending Then
                ' List_Order is added only for a descending sort, so it always carries 1. Fav=1 is
                ' appended in every case.
                AddUrlParam(url, "List_Order", IIf(Me.List.SortDescending, 1, 0), "&", False)
            End If
        End If
        AddUrlParam(url, "Fav", 1, "&", False)
        'build on js
        Me.hbFavorite.OnClick = "SysShowFavorite('" & JsString(PageTitle) & "', '" & JsString(url) & "')"
    End Sub

    ''' <summary>
    ''' The separator starts as "?", and AddUrlParam switches it to "&amp;" after the first
    ''' parameter is appended. ID, HID and IsModal are copied from the raw query string and skipped
    ''' when absent. The js, inscript and jquery flags are included only when greater than 0.
    ''' </summary>
    Private Function GetFullURL(ByVal url As String, ByVal params As Object(), Optional IncludeIsModal As Boolean = True) As String
        Dim seperator As String = "?"

        AddUrlParam(url, "ID", Request.QueryString("ID"), seperator, False)
        AddUrlParam(url, "HID", Request.QueryString("HID"), seperator, False)
        AddUrlParam(url, "Title", CStr(Me.Title.Value), seperator, False)
        If Me.noheader.Value > 0 Then
            AddUrlParam(url, "noheader", CStr(Me.noheader.Value), seperator, False)
        End If
        If Me.js.Value > 0 Then
            AddUrlParam(url, "js", CStr(Me.js.Value), seperator, True)
        End If
        If Me.inscript.Value > 0 Then
            AddUrlParam(url, "inscript", CStr(Me.inscript.Value), seperator, True)
        End If
        If Me.jquery.Value > 0 Then
            AddUrlParam(url, "jquery", CStr(Me.jquery.Value), seperator, True)
        End If

        If IncludeIsModal Then
            AddUrlParam(url, "IsModal", Request.QueryString("IsModal"), seperator, False)
        Else
            If Me.IsModal Then
                AddUrlParam(url, "IsModal", "1", seperator, False)
            End If
        End If

        'add params
        If params IsNot Nothing AndAlso params.Length > 0 Then
            Dim sKey As String
            ' Worker parameters become P1, P2, and so on. Parameters {"10", Nothing} give P1=10
            ' and P2=, because empty values are allowed here.
            For i As Integer = 0 To UBound(params)
                sKey = String.Format("P{0}", i + 1)
                AddUrlParam(url, sKey, CStr(params(i)), seperator, True)
            Next
        End If

        Return url
    End Function

    Private Sub SetParamsButton(ByVal needparams As Boolean, ByVal params As Object())
        ' Shows the button only when the list needs SQL parameters, and links it to the parameter
        ' page with the current values.
        If needparams Then
            Me.btnParameters.Visible = True
            'params
            Me.btnParameters.navigateURL = Me.GetFullURL("AlreTorListParams.aspx", params)
        End If
    End Sub

    Private Function CreateParamsInput(ByRef elWorker As EasyListWorker) As Boolean
        Dim Screen As New ParameterScreenHelper(MyBase.env, MyBase.conn, elWorker, Me.cr, Me.errLicense)
        Dim paramList As List(Of EasyListParameter) = Nothing
        ' Builds the parameter inputs into the card row cr and returns the result of GenerateUI.
        If Not Screen.GenerateUI(paramList, IsPostBack) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Appends key=value with the value URL-encoded. A Nothing value is skipped unless
    ''' AllowEmptyValue is set, in which case "key=" is appended. An empty string is not Nothing, so
    ''' it is always appended. The separator is passed ByRef, so after the first append the caller's
    ''' variable becomes "&amp;".
    ''' </summary>
    Private Sub AddUrlParam(ByRef url As String, ByVal key As String, ByVal value As String, ByRef QueryStringSeperator As String, AllowEmptyValue As Boolean)
        If AllowEmptyValue OrElse value IsNot Nothing Then
            url &= QueryStringSeperator
            QueryStringSeperator = "&"
            If value Is Nothing Then
                url &= String.Format("{0}=", key)
            Else
                url &= String.Format("{0}={1}", key, Me.Server.UrlEncode(value))
            End If
        End If
    End Sub

End Class
