' A web card page for editing one chart definition record that is bound through the bc data
' source: its list, chart type, label and color columns, layout options and series. On load it
' checks access and edit rights, makes the page read-only when the parent definition is released
' or archived, and rewrites add, copy and save-as actions to their no-reset forms. It then applies
' the data source and fills the combo boxes from queries. The series list view is driven by two
' callbacks: ListSeriesOnQuery loads the rows for the current chart ID and ListSeriesOnGetData
' renders them. When a no-reset add or save-as finishes without errors, DoClose is set to 1.
Option Strict Off
Option Explicit On

Imports Exact.Web.UI.Controls
Imports Exact.Core
Imports RalnoNo.General

Public Class RalnoNoDefinitionChart
  Inherits Exact.Web.UI.Page.Base

#Region "Page Setup"

  Protected WithEvents DoClose As Exact.Web.UI.Controls.InputField
  Protected WithEvents Card As Exact.Web.UI.Controls.CardControl
  Protected WithEvents hdr As Exact.Web.UI.Controls.Header
  Protected WithEvents hdrProps As Exact.Web.UI.Controls.HeaderProperties
  Protected WithEvents Buttons As Exact.Web.UI.Controls.ButtonBar
  Protected WithEvents btnSave As Exact.Web.UI.Controls.Button
  Protected WithEvents btnDelete As Exact.Web.UI.Controls.Button
  Protected WithEvents btnClose As Exact.Web.UI.Controls.Button
  Protected WithEvents bc As Exact.Web.UI.Controls.BCDataSource
  Protected WithEvents errmsg As Exact.Web.UI.Controls.BCErrorMessages

  Protected WithEvents crGeneral As Exact.Web.UI.Controls.CardRow
  Protected WithEvents ccGeneral As Exact.Web.UI.Controls.CardColumn
  Protected WithEvents csGeneral As Exact.Web.UI.Controls.CardSection
  Protected WithEvents cfDefinition As Exact.Web.UI.Controls.CardField
  Protected WithEvents DefIDTitle As Exact.Web.UI.Controls.InputField
  Protected WithEvents cfName As Exact.Web.UI.Controls.CardField
  Protected WithEvents ChartName As Exact.Web.UI.Controls.InputField
  Protected WithEvents cfDescription As Exact.Web.UI.Controls.CardField
  Protected WithEvents Description As Exact.Web.UI.Controls.MemoField
  Protected WithEvents cfList As Exact.Web.UI.Controls.CardField
  Protected WithEvents ListID As Exact.Web.UI.Controls.ComboBox
  Protected WithEvents cfChartType As Exact.Web.UI.Controls.CardField
  Protected WithEvents ChartType As Exact.Web.UI.Controls.ComboBox
  Protected WithEvents cfLabelColumn As Exact.Web.UI.Controls.CardField
  Protected WithEvents LabelColumn As Exact.Web.UI.Controls.ComboBox
  Protected WithEvents cfColorColumn As Exact.Web.UI.Controls.CardField
  Protected WithEvents ColorColumn As Exact.Web.UI.Controls.ComboBox
  Protected WithEvents cfMaxRows As Exact.Web.UI.Controls.CardField
  Protected WithEvents MaxRows As Exact.Web.UI.Controls.InputField

  Protected WithEvents ccLayout As Exact.Web.UI.Controls.CardColumn
  Protected WithEvents csLayout As Exact.Web.UI.Controls.CardSection
  Protected WithEvents cfTitle As Exact.Web.UI.Controls.CardField
  Protected WithEvents ChartTitle As Exact.Web.UI.Controls.InputField
  Protected WithEvents cfShowLegend As Exact.Web.UI.Controls.CardField
  Protected WithEvents ShowLegend As Exact.Web.UI.Controls.CheckBox
  Protected WithEvents cfLegendPosition As Exact.Web.UI.Controls.CardField
  Protected WithEvents LegendPosition As Exact.Web.UI.Controls.ComboBox
  Protected WithEvents cfShowDataLabels As Exact.Web.UI.Controls.CardField
  Protected WithEvents ShowDataLabels As Exact.Web.UI.Controls.CheckBox
  Protected WithEvents cfDataLabelFormat As Exact.Web.UI.Controls.CardField
  Protected WithEvents DataLabelFormat As Exact.Web.UI.Controls.InputField
  Protected WithEvents cfCategoryAxisTitle As Exact.Web.UI.Controls.CardField
  Protected WithEvents CategoryAxisTitle As Exact.Web.UI.Controls.InputField
  Protected WithEvents cfValueAxisTitle As Exact.Web.UI.Controls.CardField
  Protected WithEvents ValueAxisTitle As Exact.Web.UI.Controls.InputField
  Protected WithEvents cfWidth As Exact.Web.UI.Controls.CardField
  Protected WithEvents ChartWidth As Exact.Web.UI.Controls.InputField
  Protected WithEvents cfHeight As Exact.Web.UI.Controls.CardField
  Protected WithEvents ChartHeight As Exact.Web.UI.Controls.InputField

  Protected WithEvents crSeries As Exact.Web.UI.Controls.CardRow
  Protected WithEvents ccSeries As Exact.Web.UI.Controls.CardColumn
  Protected WithEvents csSeries As Exact.Web.UI.Controls.CardListView
  Protected WithEvents ListSeries As Exact.Web.UI.Controls.ListView
  Protected WithEvents btnSeriesAdd As Exact.Web.UI.Controls.Button
  ''' <summary>
  ''' Starts True and is set in Page_Load from the edit-rights check, or cleared when the word-merge
  ''' check throws. It is read only once, right after it is set, to decide [ReadOnly].
  ''' </summary>
  Private CanEdit As Boolean = True

#End Region

  Private mDataHelper As General.DataHelper = Nothing
  ''' <summary>
  ''' The helper is created lazily on first use with the page's conn and env, then reused for the
  ''' rest of the request.
  ''' </summary>
  Private ReadOnly Property DataHelper() As General.DataHelper
    Get
      If mDataHelper Is Nothing Then
        mDataHelper = New General.DataHelper(conn, env)
      End If
      Return mDataHelper
    End Get
  End Property

  ''' <summary>
  ''' Sets page-level options before Load runs. The dirty check is switched off here and again at
  ''' the end of Page_Load.
  ''' </summary>
  Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
    MultiBrowserSupport = True
    AppUserLicenseType = Exact.Common.UserLicenseType.Basic   'NOT System.Enum value from Exact.Core.... 
    AppSecurityLevel = 10    'New field 'Security level' in Annotation of New Application Wizard
    IgnoreCallStack = True
    RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.None
  End Sub

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' A user without page access is sent to AccessDenied before any data work is done.
    If Not Security.HasPageAccess(env) Then Me.AccessDenied()

    CanEdit = Security.HasDefinitionEditRights(env)
    If Not CanEdit Then [ReadOnly] = True

    ' The word-merge check receives errmsg itself. If it throws instead, the message is shown and
    ' the page becomes read-only, but loading continues.
    Try
      Security.HasWordMergeAccess(env, errmsg)
    Catch Ex As Exception
      errmsg.Errors.Add(Ex.Message)
      CanEdit = False
      [ReadOnly] = True
    End Try

    ' This must run before the action rewrite, because the rewrite and the close logic are skipped
    ' when [ReadOnly] is set. A released or archived definition therefore keeps its original
    ' action.
    SetReadOnly()

    '# in case of Copy (6) or Add (2) set BCdataSource to AddNoReset (7)
    '# in case of Save as (3) set BCdataSource to SaveAsNoReset (8)
    If Not [ReadOnly] Then
      ' For example, an Add or Copy request becomes AddNoReset. That rewritten action is exactly
      ' what the close check below looks for.
      If bc.Action = BCDataSourceAction.Copy OrElse bc.Action = BCDataSourceAction.Add Then
        bc.Action = BCDataSourceAction.AddNoReset
      End If
      If bc.Action = BCDataSourceAction.SaveAs Then
        bc.Action = BCDataSourceAction.SaveAsNoReset
      End If
    End If

    ' Apply runs after the action rewrite so the rewritten action is the one applied. The controls
    ' are filled afterwards, so they see the applied property values.
    bc.Apply()

    InitControls()                                                              '# set controls: visibility etc.

    If Not [ReadOnly] Then
      '# Closes the popup when user clicked on save or cancel and no errors are raised
      If bc.Action = BCDataSourceAction.AddNoReset OrElse bc.Action = BCDataSourceAction.SaveAsNoReset Then
        ' With any data-source error, DoClose stays unset so the popup remains open and shows the
        ' errors.
        If bc.Errors.Count = 0 Then
          DoClose.Value = 1
        End If
      End If
    End If

    RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.None
  End Sub

  Private Sub SetReadOnly()
    '# Prevent editing when the definition's status is released or archived
    If bc.Prop("DefID").Value IsNot Nothing Then
      ' Looks up the Status column of the RalnoNoDefs row whose ID equals this chart's DefID. "R"
      ' or "A" forces read-only; any other status, or a missing DefID, leaves [ReadOnly] as it
      ' was.
      Dim Status As Object = DataHelper.SingleValue("RalnoNoDefs", "ID", bc.Prop("DefID").Value, "Status")
      If Status = "R" OrElse Status = "A" Then [ReadOnly] = True
    End If
  End Sub

  '##########################################################################################################################################################################################
  '#########################################################################################                      ###########################################################################
  '#########################################################################################   INITIALIZE         ###########################################################################
  '#########################################################################################                      ###########################################################################
  '##########################################################################################################################################################################################

  Private Sub InitControls()

    ' The caption is a term with "Chart" as its default text, plus ": " and the name when one is
    ' set. For example, the name Sales gives the suffix ": Sales", while a Nothing name gives an
    ' empty suffix.
    hdr.Caption = term.ConstructTerm(421318, "Chart", 0, If(bc.Prop("Name").Value Is Nothing, "", ": " & bc.Prop("Name").Value))

    ' FillLists runs before FillColumns because FillColumns depends on ListID.Value to decide what
    ' to show.
    FillLists()
    FillDomainComboBox(ChartType, "ChartType")
    FillDomainComboBox(LegendPosition, "LegendPosition")
    FillColumns()

    ' Series can only hang off a saved chart, so the section is hidden until the record has an ID.
    csSeries.Visible = (bc.Prop("ID").Value IsNot Nothing)
    ' The series add button is hidden when the page is read-only or the data source started with
    ' no action. Otherwise it points to the series add page for this chart.
    If [ReadOnly] OrElse bc.StartAction = BCDataSourceAction.None Then
      ListSeries.ShowButton = False
    Else
      btnSeriesAdd.navigateURL = GetURLChartSeriesAddNew(bc.Prop("ID").Value)
    End If

  End Sub

  ''' -----------------------------------------------------------------------------
  '''   Name          : FillLists
  ''' -----------------------------------------------------------------------------
  Private Sub FillLists()
    Dim DefID As Guid
    ' The field is hidden unless DefID is present and parses as a Guid. The parsed value, written
    ' in "D" form, is the only text placed into the WHERE string below.
    If bc.Prop("DefID").Value Is Nothing OrElse Not Guid.TryParse(bc.Prop("DefID").Value.ToString, DefID) Then
      cfList.Visible = False
      Exit Sub
    End If

    Dim QBList As New Exact.Data.QueryBuilder(conn)
    QBList.Select = "ID as KeyValue, Name as DisplayValue"
    QBList.From = "RalnoNoDefLists"
    QBList.Where = String.Format("DefID = '{0}'", DefID.ToString("D"))
    QBList.OrderBy = "Name"
    ' The current selection is kept aside and put back after the list source is replaced, so the
    ' chosen list survives the refill on every load.
    Dim SaveValue = ListID.Value
    ListID.ListValues = QBList.SQL
    ListID.Value = SaveValue

  End Sub

  ''' <summary>
  ''' Fills a combo box with DDTests rows for table RalnoNoDefCharts and the given field name,
  ''' ordered by SeqNr, while keeping the box's current value.
  ''' </summary>
  Private Sub FillDomainComboBox(ByRef Target As Exact.Web.UI.Controls.ComboBox, ByVal FieldName As String)
    Dim QBList As New Exact.Data.QueryBuilder(conn)

    QBList.Select = "DatabaseChar, Description, TermID"
    QBList.From = "DDTests"
    QBList.AppendWhere("TableName", "RalnoNoDefCharts")
    QBList.AppendWhere("FieldName", FieldName)
    QBList.OrderBy = "SeqNr"

    Dim SaveValue = Target.Value
    Target.ListValues = QBList.SQL
    Target.Value = SaveValue
  End Sub

  Private Sub FillColumns()
    ' Without a chosen list there are no columns to offer, so both column fields are hidden.
    If ListID.Value Is Nothing Then
      cfLabelColumn.Visible = False
      cfColorColumn.Visible = False
      Exit Sub
    End If

    Dim QBList As New Exact.Data.QueryBuilder(conn)
    QBList.Select = "Alias as KeyValue, Alias as DisplayValue"
    QBList.From = "RalnoNoDefListColumns"
    QBList.AppendWhere("ListID", ListID.Value)
    ' Label column candidates are all columns of the chosen list whose DataType is not like
    ' "Byte[]".
    QBList.AppendWhere("DataType", Exact.Data.Operators.NotLike, "Byte[]")
    QBList.OrderBy = "Alias"

    Dim SaveValue = LabelColumn.Value
    LabelColumn.ListValues = QBList.SQL
    LabelColumn.Value = SaveValue

    Dim QBList2 As New Exact.Data.QueryBuilder(conn)
    QBList2.Select = "Alias as KeyValue, Alias as DisplayValue"
    QBList2.From = "RalnoNoDefListColumns"
    QBList2.AppendWhere("ListID", ListID.Value)
    ' Color column candidates are narrower: only columns whose DataType equals "String".
    QBList2.AppendWhere("DataType", "String")
    QBList2.OrderBy = "Alias"

    Dim SaveValue2 = ColorColumn.Value
    ColorColumn.ListValues = QBList2.SQL
    ColorColumn.Value = SaveValue2
  End Sub

  ''' -----------------------------------------------------------------------------
  '''   Name          : ListSeriesOnQuery
  '''   Description   : gets the data for the series list
  ''' -----------------------------------------------------------------------------
  Protected Sub ListSeriesOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
    ' An unsaved chart has no series, so nothing is queried and the list gets no data.
    If bc.Prop("ID").Value Is Nothing Then Exit Sub
    Dim QB As New Exact.Data.QueryBuilder(conn)


    QB.Select = "ID, DisplayOrder, ColumnAlias, Caption, Color"
    QB.From = "RalnoNoDefChartSeries"
    ' Parameter 1 is bound to the chart's ID, which is passed as the argument to conn.Query below.
    QB.AppendWhereParameter("ChartID", 1)
    QB.OrderBy = "DisplayOrder, ColumnAlias"
    ListSeries.Data = conn.Query(QB, bc.Prop("ID").Value, Exact.Data.EDLQueryOptions.None, Nothing, -1)
  End Sub

  ''' -----------------------------------------------------------------------------
  '''   Name          : ListSeriesOnGetData
  '''   Description   : fills the data in the list
  ''' -----------------------------------------------------------------------------
  Protected Sub ListSeriesOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
    With ListSeries
      ' The Data column indexes follow the select above: 0 is ID, 1 is DisplayOrder, 2 is
      ' ColumnAlias, 3 is Caption and 4 is Color. ID is used only to build the edit link and is
      ' never shown.
      For I As Integer = 0 To .Rows - 1

        .RowStart(I)
        .RowCellNumber(.Data(I, 1), 0, "")
        ' In read-only mode the alias and caption are plain cells. Otherwise each one links to the
        ' edit page of that series row.
        If [ReadOnly] Then
          .RowCell(.Data(I, 2), "", True)
          .RowCell(.Data(I, 3), "", True)
        Else
          .RowCellRef(.Data(I, 2), GetURLChartSeriesEdit(.Data(I, 0)), "", "")
          .RowCellRef(.Data(I, 3), GetURLChartSeriesEdit(.Data(I, 0)), "", "")
        End If
        .RowCell(.Data(I, 4), "", True)

        .RowEnd()

      Next
    End With

  End Sub

  ''' <summary>
  ''' Builds a link to RalnoNoDefinition.aspx with BCAction 1 and the parent definition's ID taken
  ''' from DefID.
  ''' </summary>
  Private Function GetURLDefinition() As String
    Dim url As New Exact.Core.UrlCreator(env) With {.Ref = "RalnoNoDefinition.aspx"}
    url.Add("BCAction", 1)
    url.Add("ID", bc.Prop("DefID").Value)

    Return url.ToString()
  End Function

  ''' <summary>
  ''' Builds the link for adding a series: BCAction 0 plus the owning ChartID, so the new series is
  ''' tied to this chart.
  ''' </summary>
  Private Function GetURLChartSeriesAddNew(ByVal ChartID As Object) As String
    Dim URL As New Exact.Core.UrlCreator(env) With {.Ref = "RalnoNoDefinitionChartSeries.aspx"}
    URL.Add("BCAction", 0)
    URL.Add("ChartID", ChartID)
    Return URL.ToString()
  End Function

  ''' <summary>
  ''' Builds the link for editing a series: BCAction 1 plus the series row's own ID rather than the
  ''' chart's ID.
  ''' </summary>
  Private Function GetURLChartSeriesEdit(ByVal ID As Object) As String
    Dim URL As New Exact.Core.UrlCreator(env) With {.Ref = "RalnoNoDefinitionChartSeries.aspx"}
    URL.Add("BCAction", 1)
    URL.Add("ID", ID)
    Return URL.ToString()
  End Function

End Class
