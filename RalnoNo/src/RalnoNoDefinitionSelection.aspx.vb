' The page edits one selection field of a RalnoNo definition through the bound data source bc.
' Page_Load checks access and works out the read-only state. It maps save and cancel actions so
' that a clean save closes the dialog, then applies bc, fills the list sources and emits client
' script. Read-only state is worked out before bc.Apply and again after it, so the result also
' reflects the record as applied. Topic codes link three places: the help script switch, the extra
' browser criteria in InitBrowserAction, and the link-to list, which only offers topics 2, 3 and
' 4.
Imports Exact.Web
Imports Exact.Web.UI.Controls
Imports System.Web.UI.WebControls
Public Class RalnoNoDefinitionSelection
    Inherits Exact.Web.UI.Page.Base

#Region "Properties"
    ''' <summary>
    ''' Cached helper, created on the first read of DataHelper and reused for the rest of the
    ''' request.
    ''' </summary>
    Dim mDataHelper As RalnoNo.General.DataHelper = Nothing

    Private ReadOnly Property DataHelper() As RalnoNo.General.DataHelper
        Get
            If mDataHelper Is Nothing Then
                mDataHelper = New RalnoNo.General.DataHelper(conn, env)
            End If
            Return mDataHelper
        End Get
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' ReadOnly is only ever switched on here, never off, so the second call in Page_Load can add a
    ''' restriction but cannot lift one. Missing edit rights, or a definition with status R or A,
    ''' makes the page read-only and hides the show-selection button.
    ''' </summary>
    Private Sub SetReadOnly()
        If Not RalnoNo.General.Security.HasDefinitionEditRights(env) Then
            [ReadOnly] = True
        End If
        ' Without a bound DefID only the rights check applies, and btnShowSelection keeps its
        ' visibility even when the page became read-only.
        If bc.Prop("DefID").Value Is Nothing Then Return
        Dim DefID = bc.Prop("DefID").Value
        ' A DefID in the request that differs from the bound record is checked as well; the
        ' bound record's own status is always checked below.
        If Request("DefID") IsNot Nothing AndAlso Request("DefID") <> bc.Prop("DefID").Value Then DefID = Request("DefID")
        ' For example, a request DefID of 12 whose RalnoNoDefs row has status 'R' locks the page
        ' even when the bound definition is still open.
        Dim Status = DataHelper.SingleValue("RalnoNoDefs", "ID", DefID, "Status")
        If Status = "R" OrElse Status = "A" Then [ReadOnly] = True
        Dim BoundStatus = DataHelper.SingleValue("RalnoNoDefs", "ID", bc.Prop("DefID").Value, "Status")
        If BoundStatus = "R" OrElse BoundStatus = "A" Then [ReadOnly] = True
        If [ReadOnly] Then btnShowSelection.Visible = False
    End Sub


    ''' <summary>
    ''' These settings are made at Init, before Load runs: supplementary license type, security
    ''' level 10 and the NoSave dirty check.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        Me.AppUserLicenseType = Exact.Common.UserLicenseType.Supplementary
        Me.AppSecurityLevel = 10
        IgnoreCallStack = True
        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.NoSave
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not RalnoNo.General.Security.HasPageAccess(env) Then AccessDenied()
        SetReadOnly()
        ' An editable page with no current action and no DefID in the query string has no
        ' definition to attach a selection to, so it is refused.
        If Not [ReadOnly] AndAlso bc.Action = BCDataSourceAction.None AndAlso Request.QueryString("DefID") Is Nothing Then AccessDenied()

        If Not [ReadOnly] Then
            ' Edit and Save become SaveOpen, and Cancel becomes SaveCancel. The block after
            ' bc.Apply tests for exactly these two actions to decide whether to close.
            If bc.Action = BCDataSourceAction.Edit OrElse bc.Action = BCDataSourceAction.Save Then
                bc.Action = BCDataSourceAction.SaveOpen
            End If
            If bc.Action = BCDataSourceAction.Cancel Then
                bc.Action = BCDataSourceAction.SaveCancel
            End If
        End If

        ' Starting with no action hides the display order field and its container.
        If bc.StartAction = BCDataSourceAction.None Then
            DisplayOrder.Visible = False
            cfDisplayOrder.Visible = False
        End If

        ' Apply runs the action. SetReadOnly is then repeated against the bound values that
        ' result.
        bc.Apply()
        SetReadOnly()

        InitControls()
        InitBrowserAction()

        If Not [ReadOnly] Then
            If bc.Action = BCDataSourceAction.SaveOpen OrElse bc.Action = BCDataSourceAction.SaveCancel Then
                ' DoClose is set only when the save produced no errors, so a failed save leaves
                ' the dialog open with its messages.
                If bc.Errors.Count = 0 Then
                    DoClose.Value = 1
                End If
            End If
        End If

        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.NoSave
    End Sub

    ''' <summary>
    ''' Builds one case of the client switch. Tables and Aliasses are paired by index and joined
    ''' with &lt;br /&gt;, so Aliasses needs at least as many entries as Tables. For example,
    ''' {"QuotationHeaders","cicmpy"} with {"q","c"} gives "QuotationHeaders&lt;br /&gt;cicmpy" and
    ''' "q&lt;br /&gt;c".
    ''' </summary>
    Private Function InitControls_TopicHelp_Tekst(ByVal TopicCode As String, ByVal BrowserName As String, ByVal Tables() As String, ByVal Aliasses() As String, ByVal Example As String, ByVal Caption As String, ByVal CaptionID As Integer) As String
        Dim sTable As String = ""
        Dim sAlias As String = ""
        For i As Integer = 0 To Tables.Length - 1
            ' The separator test uses sTable's length, so an empty first table name also
            ' suppresses the separator before the second entry.
            If sTable.Length > 0 Then
                sTable += "<br />"
                sAlias += "<br />"
            End If
            sTable += Tables(i)
            sAlias += Aliasses(i)
        Next

        Dim sb = New System.Text.StringBuilder
        With sb
            .AppendFormat("    case '{0}':{1}", TopicCode, vbCrLf)
            .AppendLine("   {")
            .AppendFormat("		    $('#topicbrowser').html('{0}');{1}", BrowserName, vbCrLf)
            .AppendFormat("		    $('#topictable').html('{0}');{1}", sTable, vbCrLf)
            .AppendFormat("		    $('#topicprefix').html('{0}');{1}", sAlias, vbCrLf)
            ' Only Example has its single quotes escaped, since SQL literals such as 'A' would
            ' otherwise end the JavaScript string.
            .AppendFormat("         $('#topicexample').html('{0}');{1}", Example.Replace("'", "\'"), vbCrLf)
            .AppendFormat("         SetLabel('{0}', {1});{2}", Caption, CaptionID, vbCrLf)
            ' Only topic 5 shows the link-to-selection field. Every other topic clears its value
            ' as well as hiding it, so no stale link is kept.
            If TopicCode = "5" Then
                .AppendFormat("         $('#cfLinkToSelectionID').show();{0}", vbCrLf)
            Else
                .AppendFormat("         $('#LinkToSelectionID').val('');{0}", vbCrLf)
                .AppendFormat("         $('#cfLinkToSelectionID').hide();{0}", vbCrLf)
            End If
            .AppendLine("		    break;")
            .AppendLine("   }")
        End With
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Emits ShowTopicHelp with one case per topic code, calls it once for the bound topic, and
    ''' calls it again on each change of the Topic list.
    ''' </summary>
    Private Sub InitControls_TopicHelp()
        Dim sb = New System.Text.StringBuilder
        With sb
            .AppendLine("function ShowTopicHelp(sTopic) {")
            .AppendLine("   switch( sTopic ) {")

            .Append(InitControls_TopicHelp_Tekst("0", "ProjectAll", {"PrProject"}, {"PrProject"}, "PRProject.Status = 'A'", "Project", 8657))
            .Append(InitControls_TopicHelp_Tekst("1", "ProjectAll", {"PrProject"}, {"PrProject"}, "PRProject.Status = 'A'", "Parent project", 13216))
            .Append(InitControls_TopicHelp_Tekst("2", "CustomerWWN", {"cicmpy"}, {"c"}, "c.cmp_type in ('P', 'C')", "Debtor", 3264))
            .Append(InitControls_TopicHelp_Tekst("3", "CustomerWWN", {"cicmpy"}, {"c"}, "c.cmp_type in ('P', 'C')", "Creditor", 8504))
            .Append(InitControls_TopicHelp_Tekst("4", "CustomerWWN", {"cicmpy"}, {"c"}, "c.cmp_type in ('P', 'C')", "Account", 8))
            .Append(InitControls_TopicHelp_Tekst("5", "Contact", {"cicntp"}, {"cicntp"}, "cicntp.cnt_dept = 'OWN'", "Contact person", 8484))
            .Append(InitControls_TopicHelp_Tekst("6", "&nbsp;", {"ItemAssortment"}, {"ItemAssortment"}, "ItemAssortment.SecurityLevel = 10", "Assortment", 222))
            .Append(InitControls_TopicHelp_Tekst("7", "Items", {"Items"}, {"Items"}, "Items.Assortment = 123", "Item", 8702))
            .Append(InitControls_TopicHelp_Tekst("8", "Employee", {"humres"}, {"humres"}, "humres.emp_stat = 'A'", "Employee", 9551))
            .Append(InitControls_TopicHelp_Tekst("9", "Opportunities", {"Opportunities"}, {"o"}, "o.PlannedEndDate > GETDATE()", "Opportunity", 34831))
            .Append(InitControls_TopicHelp_Tekst("H", "Quotations", {"QuotationHeaders", "cicmpy"}, {"q", "c"}, "q.SalesOrderNumber is null", "Quotation", 3819))
            .Append(InitControls_TopicHelp_Tekst("A", "Requests", {"Absences"}, {"Absences"}, "Absences.Type = 0", "Request", 16))

            ' An empty or unknown topic clears all help panels and the label.
            .AppendLine("    default:")
            .AppendLine("   {")
            .AppendLine("		    $('#topicbrowser').html('');")
            .AppendLine("		    $('#topictable').html('');")
            .AppendLine("		    $('#topicprefix').html('');")
            .AppendLine("		    $('#topicexample').html('');")
            .AppendLine("		    SetLabel('', 0);")
            .AppendLine("		    break;")
            .AppendLine("   }")
            .AppendLine("   }")
            .AppendLine("}")
            ' A Nothing topic is passed as an empty string and so reaches the default case.
            .AppendLine("ShowTopicHelp('" & If(bc.Prop("Topic").Value Is Nothing, "", bc.Prop("Topic").Value) & "');")
            .AppendLine("$('#Topic').change(function () {")
            .AppendLine("   ShowTopicHelp($('#Topic').val());")
            .AppendLine("});")
        End With
        AppendStartUpScript(sb.ToString)
    End Sub


    ''' <summary>
    ''' Runs only when the client set BrowserAction to 1. It is reset to 0 so that later postbacks
    ''' do not reopen the browser.
    ''' </summary>
    Private Sub InitBrowserAction()
        If BrowserAction.Value <> 1 Then Exit Sub
        BrowserAction.Value = 0
        If Topic.Value Is Nothing OrElse String.IsNullOrWhiteSpace(Topic.Value) Then Exit Sub

        Dim sCriteria As String = ""
        If SelectionCriteria.Value IsNot Nothing Then sCriteria = SelectionCriteria.Value
        Dim sNew As String = ""
        ' Topics 1, 2, 3 and 8 add a fixed condition joined with " and ". For example, criteria "x
        ' = 1" with topic 2 becomes "x = 1 and debnr is not null and debnr <> '000000'". Other
        ' topics pass the criteria unchanged, and they may be empty.
        If Topic.Value = "1" Then
            sNew = "PrProject.ProjectNr in (select ParentProject from PrProject)"
        ElseIf Topic.Value = "2" Then
            sNew = "debnr is not null and debnr <> '000000'"
        ElseIf Topic.Value = "3" Then
            sNew = "crdnr is not null and crdnr <> '000000'"
        ElseIf Topic.Value = "8" Then
            sNew = "humres.emp_stat = 'A'"
        End If
        If sNew.Length > 0 Then
            If sCriteria.Length > 0 Then sCriteria &= " and "
            sCriteria &= sNew
        End If
        ' The combined criteria are encrypted with the connection before being stored in the
        ' hidden field, and the client function ShowSelectionBrowser then opens the browser.
        EncryptedBrowserWhere.Value = Exact.Core.Crypt.Encrypt(sCriteria, conn)
        AppendStartUpScript("ShowSelectionBrowser();")
    End Sub


    ''' <summary>
    ''' Topic options come from DDTests rows for RalnoNoDefSelection.Topic, ordered by SeqNr. The
    ''' control receives the query text itself as ListValues.
    ''' </summary>
    Private Sub InitControls_TopicList()
        Dim qb As New Exact.Data.QueryBuilder(conn)
        qb.Select = "DatabaseChar, Description, TermId"
        qb.From = "DDTests"
        qb.AppendWhere("Tablename", "RalnoNoDefSelection")
        qb.AppendWhere("FieldName", "Topic")
        qb.OrderBy = "SeqNr"
        Topic.ListValues = qb.SQL
    End Sub

    ''' <summary>
    ''' Link targets are selections of the same definition whose topic is 3, 2 or 4, ordered by
    ''' caption.
    ''' </summary>
    Private Sub InitControls_LinkToSelectionID()
        Dim qb As New Exact.Data.QueryBuilder(conn)
        With qb
            .Select = "ID, Caption, CaptionTermID"
            .From = "RalnoNoDefSelection"
            .AppendWhere("DefID", bc.Prop("DefID").Value)
            .AppendWhere("Topic", Exact.Data.Operators.[In], New Object() {"3", "2", "4"})
            .OrderBy = "Caption"
        End With
        LinkToSelectionID.ListValues = qb.SQL
    End Sub


    ''' <summary>
    ''' List sources are set first, then the scripts. ShowHideSelectionValues receives the bound
    ''' topic, with Nothing passed as an empty string.
    ''' </summary>
    Private Sub InitControls()
        InitControls_TopicList()
        InitControls_LinkToSelectionID()
        InitControls_TopicHelp()
        AppendStartUpScript("ShowHideSelectionValues('" & If(bc.Prop("Topic").Value Is Nothing, "", bc.Prop("Topic").Value) & "');")

        ' Columns of type Byte[] are left out of the choice, and DefID is inserted through
        ' conn.Literal.
        ColumnID.ListValues = "select ColumnName, Alias from RalnoNoDefColumns where DefID = " & conn.Literal(bc.Prop("DefID").Value, 0) & " and DataType not in ('Byte[]') order by Alias"
        DisplayOrder.ListValues = "select DisplayOrder, Caption, CaptionTermID from RalnoNoDefSelection where DefID = " & conn.Literal(bc.Prop("DefID").Value, 0) & " order by DisplayOrder"

        ' Only Open shows the definition title in the header. Every other action builds the ":New"
        ' variant.
        Select Case bc.Action
            Case BCDataSourceAction.Open
                hdr.Caption = term.ConstructTerm(421037, "Selection field", 0, bc.Prop("DefIDTitle").Value)
            Case Else
                hdr.Caption = term.ConstructTerm(421037, "Selection field", 1355, ":New")
        End Select

        ' On a read-only page, saving and choosing a column are removed from view.
        If [ReadOnly] Then
            btnSave.Visible = False
            cfColumnID.Visible = False
        End If

    End Sub

#End Region

End Class
