' Shows and edits the series of one chart that belongs to a definition. Page_Init sets licence,
' security level and dirty-check options before Load runs. Page_Load checks page access, then
' makes the page read-only when the user lacks edit rights, fails the word-merge check, or the
' parent definition's status is "R" or "A". It then points the list page back at the chart edit
' page and fills the controls. One lazily created DataHelper serves every lookup.
Imports Exact.Common
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls

Partial Public Class RalnoNoDefinitionChartSeries
    Inherits Exact.Web.UI.Page.Base

    Private mDataHelper As RalnoNo.General.DataHelper = Nothing
    ''' <summary>
    ''' The helper is built on first use from conn and env and then reused for the rest of the
    ''' request.
    ''' </summary>
    Private ReadOnly Property DataHelper As RalnoNo.General.DataHelper
        Get
            If IsNothing(mDataHelper) Then mDataHelper = New RalnoNo.General.DataHelper(conn, env)
            Return mDataHelper
        End Get
    End Property

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' Multi browser support
        MultiBrowserSupport = True

        AppUserLicenseType = Exact.Common.UserLicenseType.WMEnterprise
        AppSecurityLevel = 10
        IgnoreCallStack = True
        RenderDirtyCheck = DirtyCheck.None
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not General.Security.HasPageAccess(env) Then
            AccessDenied()
        End If
        If Not General.Security.HasDefinitionEditRights(env) Then
            [ReadOnly] = True
        End If
        Try
            ' Any exception here is shown as an error and forces read-only mode instead of
            ' stopping the page.
            General.Security.HasWordMergeAccess(env, errmsg)
        Catch ex As Exception
            errmsg.Errors.Add(ex.Message)
            [ReadOnly] = True
        End Try

        SetReadOnly()

        ' ListPage is the parent chart's edit URL, and the Close button navigates to it.
        bc.ListPage = GetURLChart()
        bc.Apply()

        bc.ListPage = GetURLChart()
        InitControls()

        RenderDirtyCheck = DirtyCheck.None
    End Sub

    Private Sub SetReadOnly()
        ' If there is no chart ID or no parent definition, the current read-only state is left
        ' unchanged.
        If bc.Prop("ChartID").Value IsNot Nothing Then
            Dim defID = DataHelper.SingleValue("RalnoNoDefCharts", "ID", bc.Prop("ChartID").Value, "DefID")
            If (Not defID Is Nothing) Then
                Dim status = DataHelper.SingleValue("RalnoNoDefs", "ID", defID, "Status")
                If status = "R" OrElse status = "A" Then
                    [ReadOnly] = True
                End If
            End If
        End If
    End Sub

    Private Sub InitControls()

        ' The chart name is appended when known, for example "Series: Sales".
        hdr.Caption = term.ConstructTerm(421319, "Series", Nothing, If(bc.Prop("ChartIDName").Value Is Nothing, "", ": " & bc.Prop("ChartIDName").Value))
        FillColumns()
        btnClose.OnClick = String.Format("document.location='{0}';", bc.ListPage)

    End Sub

    Private Sub FillColumns()
        Dim listid = DataHelper.SingleValue("RalnoNoDefCharts", "ID", bc.Prop("ChartID").Value, "ListID")
        ' A chart with no list has no columns to offer, so the alias field is hidden.
        If IsNothing(listid) Then

            cfColumnAlias.Visible = False
            Return

        End If

        Dim qb = New Exact.Data.QueryBuilder(conn)
        ' Alias serves as both the stored key and the visible text.
        qb.Select = "Alias as KeyValue, Alias as DisplayValue"
        qb.From = "RalnoNoDefListColumns"
        qb.AppendWhere("ListID", listid)
        ' Only columns whose data type is numeric are offered for a series.
        qb.AppendWhere("DataType", Exact.Data.Operators.In, General.Enums.GetNumericChartDataTypes().ToArray())
        qb.OrderBy = "Alias"

        ' Temp value to store value of ColumnAlias, which is deleted when a new listValues is set
        Dim tempColumnAlias = ColumnAlias.Value
        ColumnAlias.ListValues = qb.SQL
        ColumnAlias.Value = tempColumnAlias

    End Sub

    Private Function GetURLChart() As String
        Dim url = New Exact.Core.UrlCreator(env) With {.Ref = "RalnoNoDefinitionChart.aspx"}
        ' Opens the parent chart in edit mode.
        url.Add("BCAction", BCActions.Edit)
        url.Add("ID", bc.Prop("ChartID").Value)

        GetURLChart = url.ToString()
    End Function

End Class
