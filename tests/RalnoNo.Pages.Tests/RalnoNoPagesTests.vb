Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit

''' <summary>
''' RalnoNo's pages (024) and extensions (026), run by the host program on a fresh database, as a new
''' user would: the administrator, without a licence (demo mode: a run merges the first record).
''' </summary>
Public Class RalnoNoPagesTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so PagesBrowser's constructor gives each test a
    ''' fresh database, while the hosted web application is created once and shared.
    ''' </summary>
    Private ReadOnly web As New PagesBrowser()

    ''' <summary>Settings: templates are documents of type 1 (Template), base templates of type 2 (Letter).</summary>
    Private Sub SetDocumentTypes(ParamArray more As String())
        web.Get("RalnoNoSettings.aspx")
        ' The settings are posted twice, first with Action 1 and then with Action 2. The second
        ' post carries the maintenance role, the template and base template types and any extra
        ' pairs, and each post works on the page the previous one returned.
        web.Post("Action", "1")
        web.Post({"Action", "2", "RoleMaintenance", "93", "DocumentTypes", "1", "BaseTemplateDocumentTypes", "2"}.Concat(more).ToArray())
    End Sub

    ''' <summary>A host document of a type with one .docx attachment; its ID.</summary>
    Private Function UploadDocument(type As String, subject As String, content As Byte()) As String
        web.Get("DocDocumentEdit.aspx?BCAction=0&Type=" & type)
        ' The upload goes as multipart with BCAction Save, and the redirect that follows lands on
        ' a URL carrying the new DocumentID.
        web.PostFile("File", subject & ".docx", content, "BCAction", "Save", "Type", type, "Subject", subject)
        ' A failed match yields an empty group value, so a refused upload returns an empty string
        ' rather than throwing.
        Return Regex.Match(web.Url, "DocumentID=([0-9a-f-]{36})").Groups(1).Value
    End Function

    ''' <summary>A definition saved from the card; the card stays open.</summary>
    Private Function NewDefinition(title As String, selectText As String, fromText As String, Optional templateID As String = "") As String
        web.Get("RalnoNoDefinition.aspx?BCAction=0")
        ' Authorize saves the card. An empty templateID leaves the definition without a template,
        ' which the workflow test shows blocks the move to status T.
        web.Post("BCAction", "Authorize", "DefinitionTitle", title, "Connection", "Synergy", "SQLQuerySelect", selectText, "SQLQueryFrom", fromText, "TemplateDocumentID", templateID)
        Assert.Equal(New String() {}, web.Messages())
        ' The ID comes from the query string after the save, or from the BCKey field when the URL
        ' has none.
        Return web.ID
    End Function

    ''' <summary>A released definition with a letter template ("Dear" and the field).</summary>
    Private Function ReleasedDefinition(title As String, selectText As String, fromText As String, fieldName As String) As String
        ' The template is stored as type 1, the template type that SetDocumentTypes sets, so
        ' callers run SetDocumentTypes first. The definition can reach R only by way of T, which
        ' needs that template.
        Dim template = UploadDocument("1", title & " template", PagesBrowser.Letter("Dear ", fieldName))
        Dim id = NewDefinition(title, selectText, fromText, template)
        SetStatus("T")
        SetStatus("R")
        Return id
    End Function

    Private Sub SetStatus(status As String)
        ' The status change is posted with Authorize. The check reads the first selected option
        ' with a one-letter value, the status list, to confirm the card now shows the new status.
        web.Post("NewStatus", status, "BCAction", "Authorize")
        Assert.Equal(status, Regex.Match(web.Html, "<option value=""(\w)"" selected").Groups(1).Value)
    End Sub

    ''' <summary>Posts the generate wizard on to its confirmation and then generates; the downloaded bytes or the page.</summary>
    Private Function Generate(ParamArray fields As String()) As Byte()
        ' UIAction 1 carries the selection and output fields on to the confirmation step. UIAction
        ' 3 then generates, and Post sends those fields again from the confirmation page's form.
        web.Post({"UIAction", "1"}.Concat(fields).ToArray())
        web.Post("UIAction", "3")
        ' Body holds the last response, which is the document when the run downloads one and
        ' otherwise the page, so callers check either the bytes or the messages.
        Return web.Body
    End Function

    Private Shared Function IsDocx(bytes As Byte()) As Boolean
        ' A .docx is a zip package, whose bytes start with PK; the length check keeps very short
        ' bodies out.
        Return bytes.Length > 2 AndAlso bytes(0) = AscW("P"c) AndAlso bytes(1) = AscW("K"c)
    End Function

    <Fact>
    Public Sub DefinitionCardCreatesTheSelectValidatesCopiesAndTheMaintenanceListFilters()
        SetDocumentTypes()
        web.Get("RalnoNoDefinition.aspx?BCAction=0")
        ' DoCreateSelect fills SQLQuerySelect from the columns of the FROM clause, each column
        ' name in brackets.
        web.Post("DefinitionTitle", "People", "Connection", "Synergy", "SQLQueryFrom", "FROM humres", "SQLQueryWhere", "WHERE blocked = 0", "DoCreateSelect", "1")
        Dim selectText = web.Field("SQLQuerySelect")
        Assert.Contains("[res_id]", selectText)
        Assert.Contains("[fullname]", selectText)
        ' Authorize saves the card, which then has an ID and a column list built from the select.
        web.Post("BCAction", "Authorize")
        Assert.Empty(web.Messages())
        Assert.NotEqual("", web.ID)
        Assert.Contains("fullname", web.Table("ListColumns"))

        web.Post("DoValidate", "1")
        Assert.Contains("The SQL Query contains no errors.", web.Messages())
        ' Validation refuses a FROM clause that adds a second statement after a semicolon.
        web.Post("DoValidate", "1", "SQLQueryFrom", "FROM humres; delete from humres")
        Assert.Contains("The SQL Query contains multiple statements, which is not supported.", web.Messages())
        ' DoCreateSelect on an unknown table gives exactly one message.
        web.Post("DoCreateSelect", "1", "SQLQueryFrom", "FROM nosuchtable")
        Assert.Equal({"Table or view not found."}, web.Messages())

        ' Reloading puts the saved values back into the form, so the copy post does not carry the
        ' rejected FROM text.
        web.Get(web.Url)
        web.Post("DoCopy", "1", "BCAction", "Authorize")
        ' The copy opens with (Copy) appended to its title.
        Assert.Contains("People (Copy)", Regex.Match(web.Html, "<h1>.*?</h1>").Value)

        web.Get("RalnoNoMenuMaint.aspx")
        Assert.Contains(">People<", web.Html)
        Assert.Contains(">People (Copy)<", web.Html)
        ' Filtering on status T leaves out the original, which is still in development.
        web.Post("Status", "T")
        Assert.DoesNotContain(">People<", web.Html)
    End Sub

    <Fact>
    Public Sub StatusWorkflowRunsDevelopmentTestReleasedArchivedAndOnlyTheAdministratorEdits()
        SetDocumentTypes()
        Dim template = UploadDocument("1", "Letter", PagesBrowser.Letter("Dear ", "fullname"))
        NewDefinition("Workflow", "SELECT res_id, fullname", "FROM humres")
        ' Without a template the definition cannot leave development.
        web.Post("NewStatus", "T", "BCAction", "Authorize")
        Assert.Contains("Mandatory: Template", web.Messages())
        web.Get(web.Url)
        ' After the reload the template is saved. The card stays in development, with Test but not
        ' yet Generate.
        web.Post("BCAction", "Authorize", "TemplateDocumentID", template)
        Assert.Contains("btnTest", web.Buttons())
        Assert.DoesNotContain("btnGenerate", web.Buttons())
        SetStatus("T")
        ' Generate appears once the status is T.
        Assert.Contains("btnGenerate", web.Buttons())
        SetStatus("R")
        ' In status R neither Release nor Validate is offered.
        Assert.DoesNotContain("btnRelease", web.Buttons())
        Assert.DoesNotContain("btnValidate", web.Buttons())
        ' A released definition is not changed in place.
        web.Post("BCAction", "Authorize", "DefinitionTitle", "Changed while released")
        ' Reloading shows the saved title, so the change posted while released was not stored.
        web.Get(web.Url)
        Assert.Equal("Workflow", web.Field("DefinitionTitle"))
        SetStatus("A")
        ' Archived offers exactly these buttons in this order, Development among them, which is
        ' how the next step returns to D.
        Assert.Equal(New String() {"btnSave", "btnDevelopment", "btnDelete", "btnCopy", "btnClose"}, web.Buttons().ToArray())
        SetStatus("D")
        Assert.Contains("btnValidate", web.Buttons())
        Dim card = web.Url

        ' Another user (not a maintainer) is refused the card and the run menu.
        web.Get("SysDelegation.aspx")
        ' The session now acts as resource 2 while keeping the same cookie, and both pages then
        ' answer with status 403.
        web.Post("AssumeResource", "1", "_ID", "2")
        Assert.Contains("Acting as: Ann Example (2)", web.Html)
        web.Get(card)
        Assert.Equal(403, web.Status)
        web.Get("RalnoNoMenu.aspx")
        Assert.Equal(403, web.Status)
    End Sub

    <Fact>
    Public Sub EachChildPopupOfTheDefinitionSavesAndItsListShowsIt()
        SetDocumentTypes()
        Dim defID = NewDefinition("Popups", "SELECT res_id, fullname, mail", "FROM humres")
        Dim card = web.Url
        ' Each popup save posts its fields, must produce no messages and must set DoClose to 1,
        ' the mark of a popup that closes after its save.
        Dim save = Sub(link As String, fields As String())
                       web.Get(link)
                       web.Post(fields)
                       Assert.Empty(web.Messages())
                       Assert.Equal("1", web.Field("DoClose"))
                   End Sub
        web.Get(card)
        ' The card's first column link. FormattingOptions 0 is what the column list later shows as
        ' String - Upper case.
        save(web.Links("RalnoNoDefinitionColumn.aspx")(0), {"BCAction", "Edit", "FormattingOptions", "0"})
        ' Each child popup names the definition by DefID. This one adds a selection with topic F
        ' on res_id, which the card later lists as Employee number.
        save("RalnoNoDefinitionSelection.aspx?BCAction=2&DefID=" & defID, {"BCAction", "Save", "Caption", "Employee number", "Topic", "F", "ColumnName", "res_id", "Enabled", "1"})
        ' Format 1 shows on the card as PDF.
        save("RalnoNoDefinitionOutputFormat.aspx?BCAction=2&DefID=" & defID, {"BCAction", "Save", "Format", "1"})
        ' Role 93 and, in the next step, function 258 show on the card by their descriptions.
        save("RalnoNoDefinitionRole.aspx?BCAction=2&DefID=" & defID, {"BCAction", "Save", "RoleID", "93"})
        save("RalnoNoDefinitionFunction.aspx?BCAction=2&DefID=" & defID, {"BCAction", "Save", "FunctionID", "258"})
        Dim terms = UploadDocument("2", "Terms and conditions", PagesBrowser.Letter("Terms", "fullname"))
        ' The fixed attachment is a type 2 document and is saved with ApplyDirtyData instead of
        ' Save.
        save("RalnoNoDefinitionFixedAttachment.aspx?BCAction=2&DefID=" & defID, {"BCAction", "ApplyDirtyData", "DocumentID", terms, "AttachmentType", "A", "AttachmentMergeType", "M"})

        ' The action classes are those found in bin; the mail action takes its parameters.
        web.Get("RalnoNoDefinitionAction.aspx?BCAction=2&DefID=" & defID)
        ' A Refresh with only the assembly fills the class list. A second Refresh with the class
        ' fills in its parameters, each with a cbPAP check box.
        web.Post("BCAction", "Refresh", "Assembly", "RalnoNo.Actions")
        Assert.Contains("<option value=""SendEmail"">", web.Html)
        web.Post("BCAction", "Refresh", "Assembly", "RalnoNo.Actions", "ClassName", "SendEmail")
        Dim params = Regex.Matches(web.Html, "id=""cbPAP(\w+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Contains("ToEmail", params)
        ' Every parameter found is posted with the same cbPAP value and address, so the loop works
        ' however many parameters the class has.
        Dim f As New List(Of String) From {"BCAction", "Save", "Assembly", "RalnoNo.Actions", "ClassName", "SendEmail", "Moment", "S", "ActionTitle", "Mail it"}
        For Each p In params
            f.AddRange({"cbPAP" & p, "2", "fvPAP" & p, "x@example.com"})
        Next
        web.Post(f.ToArray())
        Assert.Empty(web.Messages())

        web.Get("RalnoNoDefinitionEnvVars.aspx?DefID=" & defID)
        ' The variables' check boxes may carry a prefixed name. Post resolves the short name
        ' cCheck to it, and naming it twice checks the first two variables.
        Dim vars = Regex.Matches(web.Html, "name=""(?:\w+\$)?cCheck"" value=""([^""]+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Take(2).ToList()
        web.Post("cCheck", vars(0), "cCheck", vars(1))

        ' A list with its columns and a selection on the definition's column, and a chart with a series.
        web.Get("RalnoNoDefinitionList.aspx?BCAction=2&DefID=" & defID)
        ' The list has its own query and connection, separate from the definition's.
        web.Post("BCAction", "Save", "Name", "Roles", "Connection", "Synergy", "SQLQuerySelect", "SELECT ID, Description", "SQLQueryFrom", "FROM HrRoleDefs")
        Assert.Empty(web.Messages())
        Assert.Contains("Description", web.Table("ListColumns"))
        Dim listID = web.ID
        web.Get(web.Links("RalnoNoDefinitionListSelection.aspx")(0))
        ' The option values are GUIDs, each found by the text that follows it: res_id for the
        ' definition's column and ID for the list's column.
        Dim defColumn = Regex.Match(web.Html, "<option value=""([0-9a-f-]{36})"">res_id").Groups(1).Value
        Dim listColumn = Regex.Match(web.Html, "<option value=""([0-9a-f-]{36})"">ID").Groups(1).Value
        web.Post("BCAction", "Save", "DefColumnID", defColumn, "ListColumnID", listColumn)
        Assert.Empty(web.Messages())
        web.Get("RalnoNoDefinitionList.aspx?BCAction=1&ID=" & listID)
        Assert.Contains("res_id", web.Table("ListSelection"))
        web.Get("RalnoNoDefinitionChart.aspx?BCAction=2&DefID=" & defID)
        ' The chart card is posted twice: first with the list alone, then with Add and the chart
        ' fields, whose label column Description belongs to that list.
        web.Post("ListID", listID)
        web.Post("BCAction", "Add", "ChartName", "RolesChart", "ListID", listID, "ChartType", "C", "LabelColumn", "Description", "ChartWidth", "400", "ChartHeight", "300")
        Assert.Empty(web.Messages())
        ' After Add, web.ID is the new chart's key, and the chart card is reopened to reach its
        ' series link.
        Dim chart = "RalnoNoDefinitionChart.aspx?BCAction=1&ID=" & web.ID
        web.Get(chart)
        web.Get(web.Links("RalnoNoDefinitionChartSeries.aspx")(0))
        web.Post("BCAction", "Save", "ColumnAlias", "ID", "SeriesCaption", "Roles", "DisplayOrder", "1", "Color", "#FF0000")
        Assert.Empty(web.Messages())
        web.Get(chart)
        Assert.Contains("Roles", web.Table("ListSeries"))

        web.Get(card)
        Assert.Contains("String - Upper case", web.Table("ListColumns"))
        ' An existing column, selection or output format opens in its popup (the card's links), which stays open.
        For Each popup In {"RalnoNoDefinitionColumn.aspx", "RalnoNoDefinitionSelection.aspx", "RalnoNoDefinitionOutputFormat.aspx"}.Select(Function(p) p & "?BCAction=" & CInt(Exact.Web.UI.Controls.BCDataSourceAction.Change))
            web.Get(card)
            web.Get(web.Links(popup)(0))
            ' The popup of an existing record stays open, with DoClose empty, and holds the
            ' record's key in BCKey.
            Assert.Equal("", web.Field("DoClose"))
            Assert.NotEqual("", web.Field("BCKey"))
        Next
        web.Get(card)
        Assert.Contains("Employee number", web.Table("ListSelection"))
        Assert.Contains("PDF", web.Table("ListOutputFormats"))
        Assert.Contains("Document merge", web.Table("ListSecurityRoles"))
        Assert.Contains("Document management", web.Table("ListSecurityFunctions"))
        Assert.Contains("Terms and conditions", web.Table("ListFixedAttachments"))
        Assert.Contains("Mail it", web.Table("ListActions"))
        ' Exactly two env_hr_ entries, matching the two variables checked earlier.
        Assert.Equal(2, Regex.Matches(web.Table("ListEmpData"), "env_hr_").Count)
        Assert.Contains("Roles", web.Table("ListLists"))
        Assert.Contains("RolesChart", web.Table("ListCharts"))
    End Sub

    <Fact>
    Public Sub GenerateWizardTakesTheSelectionConfirmsAndDownloadsOrSavesTheDocument()
        SetDocumentTypes()
        Dim defID = ReleasedDefinition("Chosen letter", "SELECT res_id, fullname", "FROM humres", "fullname")
        Dim card = web.Url
        ' A selection on the number and one on the name; a PDF format that saves a document of type 2.
        web.Get("RalnoNoDefinition.aspx?BCAction=1&ID=" & defID)
        ' Back in development, the selections and the output format can be changed.
        SetStatus("D")
        ' There are two selections, topic F on res_id and topic E on fullname, and the generate
        ' page later shows one input for each.
        For Each s In {({"Employee number", "F", "res_id"}), ({"Name", "E", "fullname"})}
            web.Get("RalnoNoDefinitionSelection.aspx?BCAction=2&DefID=" & defID)
            web.Post("BCAction", "Save", "Caption", s(0), "Topic", s(1), "ColumnName", s(2), "Enabled", "1")
        Next
        web.Get("RalnoNoDefinitionOutputFormat.aspx?BCAction=2&DefID=" & defID)
        ' Format and then SaveDocument with its type are posted before the save, each post
        ' building on the page the previous one returned.
        web.Post("Format", "1")
        web.Post("SaveDocument", "1", "DocumentType", "2")
        web.Post("BCAction", "Save", "SaveDocument", "1", "DocumentType", "2", "DocumentSubject", "Letter", "DocumentName", "letter")
        Assert.Empty(web.Messages())
        web.Get(card)
        ' Status T makes the next run a test-mode run.
        SetStatus("T")
        web.Get("RalnoNoGenerate.aspx?DefinitionID=" & defID)
        ' Selection inputs are named if followed by 32 hex digits. The two found match the two
        ' selections: the first takes the number and the second the name.
        Dim inputs = web.FormFields().Select(Function(kv) kv.Key).Where(Function(k) Regex.IsMatch(k, "^if[0-9A-F]{32}$")).ToList()
        Assert.Equal(2, inputs.Count)
        ' In test mode the run downloads its merged document in the chosen format and saves none.
        Generate(inputs(0), "1", "rblOutput", "1")
        ' rblOutput 1 uses the output format, so the download is a PDF named after the definition
        ' with the test-mode suffix.
        Assert.Contains("Chosen letter (Test mode).pdf", web.Header("Content-Disposition"))
        Assert.StartsWith("%PDF", web.Html)
        web.Get(card)
        SetStatus("R")

        web.Get("RalnoNoGenerate.aspx?DefinitionID=" & defID)
        ' rblOutput 0 downloads the merged .docx, and selection value 2 picks employee 2.
        Dim doc = Generate(inputs(0), "2", "rblOutput", "0")
        Assert.True(IsDocx(doc), web.Html)
        Assert.Contains("Chosen letter.docx", web.Header("Content-Disposition"))
        Assert.Equal("Dear Ann Example", PagesBrowser.DocxText(doc))
        web.Get("RalnoNoGenerate.aspx?DefinitionID=" & defID)
        ' The second input takes a full name instead of a number.
        Assert.Equal("Dear Bob Blocked", PagesBrowser.DocxText(Generate(inputs(1), "Bob Blocked", "rblOutput", "0")))
        web.Get("RalnoNoGenerate.aspx?DefinitionID=" & defID)
        ' A number that no employee has gives a message instead of a document.
        Generate(inputs(0), "999", "rblOutput", "0")
        Assert.Contains("No data found to generate a document.", web.Messages())

        ' The PDF format saves the document and lists it.
        web.Get("RalnoNoGenerate.aspx?DefinitionID=" & defID)
        ' In status R the PDF format's SaveDocument stores a type 2 document, and the page lists a
        ' link to it.
        Generate(inputs(0), "1", "rblOutput", "1")
        Assert.Contains("The following document has been created:", web.Messages())
        Dim created = web.Links("DocView.aspx")
        Assert.Single(created)
        web.Get(created(0))
        Assert.Contains("letter.pdf", web.Html)
    End Sub

    <Fact>
    Public Sub AReleasedDefinitionDownloadsItsDocumentAsPdf()
        SetDocumentTypes()
        Dim defID = ReleasedDefinition("Pdf letter", "SELECT res_id, fullname", "FROM humres", "fullname")
        Dim card = web.Url
        SetStatus("D")
        web.Get("RalnoNoDefinitionOutputFormat.aspx?BCAction=2&DefID=" & defID)
        ' Edit posts the existing output format again, with Format 1.
        web.Post("BCAction", "Edit", "Format", "1")
        web.Get(card)
        ' Each column popup is opened in turn, and only the column whose Alias is fullname gets
        ' FormattingOptions 0, upper case.
        For Each link In web.Links("RalnoNoDefinitionColumn.aspx")
            web.Get(link)
            If web.Field("Alias") = "fullname" Then web.Post("BCAction", "Edit", "FormattingOptions", "0")
        Next
        web.Get(card)
        Assert.Contains("fullname fullname String String - Upper case", web.Table("ListColumns"))
        SetStatus("T")
        SetStatus("R")
        ' A released run converts the merged document into the format (again after the combined run).
        web.Get("RalnoNoGenerate.aspx?DefinitionID=" & defID)
        ' With no selection the run takes the first record. Its upper-cased name appears in the
        ' PDF as the operand of the Tj text operator.
        Generate("rblOutput", "1")
        Assert.Contains("Pdf letter.pdf", web.Header("Content-Disposition"))
        Assert.Contains("(Dear ADMINISTRATOR) Tj", web.Html)
    End Sub

    <Fact>
    Public Sub GroupsAssignAndReorderDefinitionsAndTheRunMenuListsTheReleasedByGroup()
        SetDocumentTypes()
        ' Three released definitions and one left in development, which the run menu never shows.
        Dim ids = {"Letter A", "Letter B", "Loose letter"}.Select(Function(t) ReleasedDefinition(t, "SELECT res_id, fullname", "FROM humres", "fullname")).ToList()
        NewDefinition("Draft", "SELECT res_id", "FROM humres")
        web.Get("RalnoNoGroup.aspx?BCAction=0")
        web.Post("BCAction", "ActionSave", "GroupTitle", "Letters", "Description", "All letters")
        Dim groupID = web.ID
        web.Get("RalnoNoGroupDef.aspx?GroupID=" & groupID)
        ' The checked definitions join the group, numbered 1 and 2 in the order given.
        web.Post("cCheck", ids(0), "cCheck", ids(1))
        Assert.StartsWith("1 Letter A 2 Letter B", web.Table("List"))
        ' The first record offered ChangeSortOrder with 1 is posted as DisplayOrderRecordID with
        ' DisplayOrderMoveUp, and the list then shows the two swapped. The check boxes are sent
        ' again with this post.
        Dim moveDown = Regex.Match(web.Html, "ChangeSortOrder\('([^']+)', 1\)").Groups(1).Value
        web.Post("cCheck", ids(0), "cCheck", ids(1), "DisplayOrderRecordID", moveDown, "DisplayOrderMoveUp", "1")
        Assert.StartsWith("1 Letter B 2 Letter A", web.Table("List"))
        web.Get("RalnoNoGroup.aspx?BCAction=1&ID=" & groupID)
        ' The group card lists its definitions in the same order.
        Assert.Equal("1 Letter B 2 Letter A", web.Table("listDefs"))
        web.Get("RalnoNoGroups.aspx")
        Assert.Equal("1 Letters 1", web.Table("List"))

        web.Get("RalnoNoMenu.aspx")
        ' Separators and item texts are collected in page order: the group with its definitions in
        ' group order, then the Definitions section with the one definition in no group. The
        ' definition still in development is absent.
        Dim menu = Regex.Matches(web.Html, "class=""MenuSeparator"">([^<]*)<|<a id=""mi\w+"" href=""[^""]*"">([^<]*)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value & m.Groups(2).Value).ToArray()
        Assert.Equal({"Letters", "Letter B", "Letter A", "Definitions", "Loose letter"}, menu)
        ' Back from a run, the menu confirms the definition that ran and still lists the definitions.
        web.Get("RalnoNoMenu.aspx?DefinitionID=" & ids(1))
        ' Coming back with a definition's ID gives a message that ends with that definition's
        ' title.
        Assert.Contains(web.Messages(), Function(m) m.StartsWith("Document(s) generated") AndAlso m.EndsWith(" - Letter B)"))
        Assert.Contains(">Loose letter</a>", web.Html)
        web.Get("RalnoNoMenuMaint.aspx")
        web.Post("Group", groupID)
        ' Filtering by group keeps its two definitions, and numeric link texts are dropped before
        ' the check.
        Assert.Equal({"Letter A", "Letter B"}, Regex.Matches(web.Html, "<a href=""RalnoNoDefinition[^""]*"">([^<]*)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Where(Function(t) Not IsNumeric(t)).ToArray())
    End Sub

    <Fact>
    Public Sub ExportedDefinitionImportsUnderTheChosenConnectionAndABrokenFileIsRefused()
        SetDocumentTypes()
        Dim defID = NewDefinition("Export me", "SELECT res_id, fullname", "FROM humres")
        ' The card's export link downloads XML, and Body keeps those bytes for the upload below.
        web.Get(web.Links("RalnoNoDefinitionExport.aspx")(0))
        Dim xml = web.Body
        Assert.Contains("Export me", web.Header("Content-Disposition"))
        Assert.Contains("<Title>Export me</Title>", web.Html)

        web.Get("RalnoNoDefinition.aspx?BCAction=1&ID=" & defID)
        ' After the delete the definition is gone from the maintenance list, so the import has to
        ' recreate it.
        web.Post("BCAction", "Delete")
        web.Get("RalnoNoMenuMaint.aspx")
        Assert.DoesNotContain(">Export me<", web.Html)

        web.Get("RalnoNoDefinitionImport.aspx")
        web.PostFile("FileAttachment", "export.xml", xml)
        ' After the upload the page offers a UseConn select for each connection choice, and the
        ' definition is checked by its exported ID.
        Dim connection = Regex.Match(web.Html, "<select name=""(UseConn\w+)""").Groups(1).Value
        Assert.NotEqual("", connection)
        web.Post("cCheck", defID, connection, "Synergy")
        Assert.Contains("The definitions has been imported succesfully.", web.Messages())
        web.Get("RalnoNoMenuMaint.aspx")
        Assert.Contains(">Export me<", web.Html)

        web.Get("RalnoNoDefinitionImport.aspx")
        web.PostFile("FileAttachment", "broken.xml", Text.Encoding.UTF8.GetBytes("<ArrayOfDefinition><Definition><Title>x</Title>"))
        Assert.Contains("There is an error in XML document (1, 48).", web.Messages())
    End Sub

    <Fact>
    Public Sub AReleasedDefinitionCopiesIntoDevelopmentAndItsExportImportsWithBothRolesUnderAnotherConnection()
        SetDocumentTypes()
        Dim defID = ReleasedDefinition("Shared letter", "SELECT res_id, fullname", "FROM humres", "fullname")
        Dim card = web.Url
        SetStatus("D")
        ' Two roles and two functions, each added through its own new popup.
        For Each pair In {({"Role", "RoleID", "93"}), ({"Role", "RoleID", "90"}), ({"Function", "FunctionID", "258"}), ({"Function", "FunctionID", "1001"})}
            web.Get("RalnoNoDefinition" & pair(0) & ".aspx?BCAction=2&DefID=" & defID)
            web.Post("BCAction", "Save", pair(1), pair(2))
        Next
        web.Get("RalnoNoDefinitionList.aspx?BCAction=2&DefID=" & defID)
        web.Post("BCAction", "Save", "Name", "Roles", "Connection", "Synergy", "SQLQuerySelect", "SELECT ID, Description", "SQLQueryFrom", "FROM HrRoleDefs")
        web.Get(card)
        SetStatus("T")
        SetStatus("R")
        Dim lists = {"ListColumns", "ListLists", "ListOutputFormats", "ListActions", "ListSecurityRoles", "ListSecurityFunctions"}
        ' A snapshot of six of the card's lists. Role 90 comes before 93 and function 258 before
        ' 1001, although 93 was added first.
        Dim original = lists.Select(Function(l) web.Table(l)).ToList()
        Assert.Equal("90 Manager 93 Document merge", original(4))
        Assert.Equal("258 Document management: all document types 1001 Documents: create", original(5))

        ' Copying a released definition opens the copy in status D, with the same child lists.
        web.Post("DoCopy", "1", "BCAction", "Authorize")
        Assert.Contains("Shared letter (Copy)", Regex.Match(web.Html, "<h1>.*?</h1>").Value)
        Assert.Equal("D", Regex.Match(web.Html, "<option value=""(\w)"" selected").Groups(1).Value)
        Assert.Equal(original, lists.Select(Function(l) web.Table(l)).ToList())

        Dim copyID = web.ID
        web.Get(web.Links("RalnoNoDefinitionExport.aspx")(0))
        Dim xml = web.Body
        ' The copy is deleted so that the import recreates it under the ID checked below.
        web.Get("RalnoNoDefinition.aspx?BCAction=1&ID=" & copyID)
        web.Post("BCAction", "Delete")
        ' Port 0 lets the server take a free port, which the connection string then uses.
        Dim sql = SqlServer.TdsServer.Start(0)
        Try
            web.Get("GarlaTorSettings.aspx")
            web.Post("Action", "1")
            ' A second connection, named Reporting, points at the local server. As in
            ' SetDocumentTypes, the settings are posted with Action 1 and then Action 2.
            web.Post("Action", "2", "ifConnName1", "Reporting", "ifConnString1", "Server=127.0.0.1," & sql.Port & ";Database=host;User Id=sa;Password=x;")
            web.Get("RalnoNoDefinitionImport.aspx")
            web.PostFile("FileAttachment", "export.xml", xml)
            Dim fields As New List(Of String) From {"cCheck", copyID}
            For Each m As Match In Regex.Matches(web.Html, "<select name=""(UseConn\w+)""")
                fields.AddRange({m.Groups(1).Value, "Reporting"})
            Next
            ' Six entries are the check box pair plus two UseConn selects, each mapped to
            ' Reporting.
            Assert.Equal(6, fields.Count)
            web.Post(fields.ToArray())
            Assert.Contains("The definitions has been imported succesfully.", web.Messages())
        Finally
            ' The server is stopped whether or not the import succeeds.
            sql.Stop()
        End Try
        web.Get("RalnoNoDefinition.aspx?BCAction=1&ID=" & copyID)
        ' Once the connection name is mapped back, every list equals the original, so the import
        ' changed only the connection.
        Assert.Equal(original, lists.Select(Function(l) web.Table(l).Replace("Reporting", "Synergy")).ToList())
    End Sub

    <Fact>
    Public Sub OpenInWordListsTheCreatedDocumentWithItsWordDownloadAndAnUnsavedDocumentKeepsNoFile()
        SetDocumentTypes()
        Dim defID = ReleasedDefinition("Word letter", "SELECT res_id, fullname", "FROM humres", "fullname")
        Dim card = web.Url
        SetStatus("D")
        web.Get("RalnoNoDefinitionOutputFormat.aspx?BCAction=2&DefID=" & defID)
        web.Post("Format", "0")
        web.Post("SaveDocument", "1", "DocumentType", "2")
        ' Format 0 with SaveDocument stores the merged Word document as type 2.
        web.Post("BCAction", "Save", "Format", "0", "SaveDocument", "1", "DocumentType", "2", "DocumentSubject", "Letter", "DocumentName", "letter")
        web.Get(card)
        SetStatus("T")
        SetStatus("R")
        web.Get("RalnoNoGenerate.aspx?DefinitionID=" & defID)
        web.Post("UIAction", "1", "rblOutput", "1")
        ' The confirmation post has to carry cbEditWord, and Generate adds fields only to its
        ' first post, so both steps are posted here directly.
        web.Post("UIAction", "3", "cbEditWord", "on")
        Assert.Contains("The following document has been created:", web.Messages())
        Assert.Single(web.Links("DocView.aspx"))
        ' The created document gives one view link and one DocBinBlob link, which is the Word
        ' download.
        Dim word = web.Links("DocBinBlob.aspx")
        Assert.Single(word)
        web.Get(word(0))
        Assert.Contains("letter.docx", web.Header("Content-Disposition"))
        Assert.Equal("Dear Administrator", PagesBrowser.DocxText(web.Body))

        ' Counts every attachment row, before and after the upload.
        Dim files = Function() CInt(New Exact.Core.Environment().Connection.QueryUnsecure("select count(*) from Attachments", Nothing, Exact.Data.EDLQueryOptions.SingleValue))
        Dim before = files()
        web.Get("DocDocumentEdit.aspx?BCAction=0&Type=2")
        ' The file is posted without BCAction Save. The count stays the same, so an upload on its
        ' own stores no file.
        web.PostFile("File", "unsaved.docx", PagesBrowser.Letter("Unsaved", "fullname"), "Subject", "Unsaved")
        Assert.Equal(before, files())
    End Sub

    <Fact>
    Public Sub ImportRefusesAFileWhoseSavedDocumentsHaveAnUnknownType()
        SetDocumentTypes()
        Dim defID = NewDefinition("Saved letters", "SELECT res_id, fullname", "FROM humres")
        web.Get("RalnoNoDefinitionOutputFormat.aspx?BCAction=2&DefID=" & defID)
        web.Post("Format", "1")
        web.Post("SaveDocument", "1", "DocumentType", "2")
        web.Post("BCAction", "Save", "SaveDocument", "1", "DocumentType", "2", "DocumentSubject", "Letter", "DocumentName", "letter")
        Assert.Empty(web.Messages())
        ' The export page is opened directly by ExportID, and its XML names the output format's
        ' document type.
        web.Get("RalnoNoDefinitionExport.aspx?ExportID=" & defID)
        Assert.Contains("<DocumentType>2</DocumentType>", web.Html)
        ' The type is changed to 99, which the import then reports as not existing.
        Dim xml = Text.Encoding.UTF8.GetBytes(web.Html.Replace("<DocumentType>2</DocumentType>", "<DocumentType>99</DocumentType>"))

        web.Get("RalnoNoDefinitionImport.aspx")
        web.PostFile("FileAttachment", "export.xml", xml)
        web.Post("cCheck", defID, Regex.Match(web.Html, "<select name=""(UseConn\w+)""").Groups(1).Value, "Synergy")
        Assert.Contains("<b>Validation</b><br />Saved letters:<br />- Output format pdf: Document type 99 does not exist", web.Messages())
        web.Get("RalnoNoMenuMaint.aspx")
        ' Exactly one definition with that title remains, so the refused import added none.
        Assert.Single(Regex.Matches(web.Html, ">Saved letters<"))
    End Sub

    <Fact>
    Public Sub ToolsGiveTheVBScriptTheTemplateTheTagsAndTheQuery()
        SetDocumentTypes()
        ' A base template of type 2, the base template type, for the create-template page to
        ' offer.
        UploadDocument("2", "House style", PagesBrowser.Letter("House style", "fullname"))
        Dim defID = NewDefinition("Tools", "SELECT res_id, fullname", "FROM humres")
        web.Get("RalnoNoDefinitionVBScript.aspx?ID=" & defID)
        Assert.Contains("Tools.bas", web.Header("Content-Disposition"))
        Assert.StartsWith("Option Explicit", web.Html)
        web.Get("RalnoNoDefinitionInsertTag.aspx?DefinitionID=" & defID & "&Field=DocumentSubject")
        Assert.Contains("fullname", HttpUtility.HtmlDecode(web.Html))
        Assert.Contains("class=""CardListView"" onclick=""RalnoNoInsertTag(event)""", web.Html)
        ' The query arrives URL-encoded, with + for spaces, and the page shows it decoded in a
        ' text area.
        web.Get("RalnoNoDefinitionQueryToClipboard.aspx?sql=SELECT+res_id+FROM+humres")
        Assert.Contains(">SELECT res_id FROM humres</textarea>", web.Html)

        web.Get("RalnoNoDefinitionCreateTemplate.aspx?DefinitionID=" & defID)
        ' The base template's ID is taken from the SelectBaseTemplate call in the decoded page.
        Dim baseID = Regex.Match(HttpUtility.HtmlDecode(web.Html), "SelectBaseTemplate\('([^']+)'\)").Groups(1).Value
        Assert.NotEqual("", baseID)
        ' Download=1 returns the new template as a .docx holding the base template's text and the
        ' definition's field.
        web.Get("RalnoNoDefinitionCreateTemplate.aspx?Download=1&DefinitionID=" & defID & "&BaseTemplateID=" & baseID)
        Assert.Contains("Tools.docx", web.Header("Content-Disposition"))
        Dim text = PagesBrowser.DocxText(web.Body)
        Assert.Contains("House style", text)
        Assert.Contains("fullname", text)
        web.Get("RalnoNoDefinitionCreateTemplate.aspx?DefinitionID=" & defID)
        ' This post stores the template as a type 1 document, marks the popup to close and makes
        ' the document the definition's template.
        web.Post("CreateInSynergy", "1", "DocumentType", "1", "BaseTemplateID", baseID)
        Assert.Equal("1", web.Field("DoClose"))
        web.Get("RalnoNoDefinition.aspx?BCAction=1&ID=" & defID)
        Dim templateID = web.Field("TemplateDocumentID")
        Assert.NotEqual("", templateID)
        web.Get("RalnoNoTemplateDocumentList.aspx")
        Assert.Contains("DocView.aspx?DocumentID=" & templateID, web.Html)
        web.Get("RalnoNoTemplateDocumentList.aspx?Base=1")
        Assert.Contains(">House style<", web.Html)
    End Sub

    <Fact>
    Public Sub IntegrationButtonOnTheHostCardGeneratesForItsRecord()
        SetDocumentTypes()
        Dim defID = ReleasedDefinition("Employee letter", "SELECT res_id, fullname", "FROM humres", "fullname")
        web.Get("RalnoNoSynergyIntegration.aspx?BCAction=2&DefID=" & defID)
        Dim resourceCard = Regex.Match(web.Html, "<option value=""([0-9a-f-]{36})"">Resource card<").Groups(1).Value
        ' PageID is posted alone first, then again with the other fields and the save.
        ' DefColumnName res_id ties the button to the record's key.
        web.Post("PageID", resourceCard)
        web.Post("BCAction", "Save", "PageID", resourceCard, "Caption", "Employee letter", "Active", "1", "DefColumnName", "res_id")
        Assert.Empty(web.Messages())
        web.Get("RalnoNoDefinition.aspx?BCAction=1&ID=" & defID)
        Assert.Contains("HRMResourceCard.aspx", web.Table("ListSynergyIntegration"))
        web.Get("RalnoNoSynergyIntegrations.aspx")
        Assert.Contains("Employee letter", web.Html)

        web.Get("HRMResourceCard.aspx?ID=2")
        ' The host card's first extension button navigates by location.href, and its link carries
        ' the card's record key as ival.
        Dim run = Regex.Match(HttpUtility.HtmlDecode(web.Html), "id=""btnRalnoNo0""[^>]*onclick=""location.href='([^']*)'").Groups(1).Value
        Assert.Contains("ival=2", run)
        web.Get(run)
        ' Generate with no extra fields merges the record that the link names.
        Assert.Equal("Dear Ann Example", PagesBrowser.DocxText(Generate()))
    End Sub

    <Fact>
    Public Sub SearchMergeButtonsGenerateForTheResultsAndCreateADefinitionFromTheSearch()
        SetDocumentTypes()
        Dim accounts = ReleasedDefinition("Account memo", "SELECT c.cmp_wwn, c.cmp_name", "FROM cicmpy c", "cmp_name")
        Dim letters = ReleasedDefinition("Account letter", "SELECT c.cmp_wwn, c.cmp_code", "FROM cicmpy c", "cmp_code")
        ' A group of definitions on the account search, each linked on its key column.
        web.Get("RalnoNoSynergyIntegration.aspx?BCAction=2")
        Dim accountSearch = Regex.Match(web.Html, "<option value=""([0-9a-f-]{36})"">Account search<").Groups(1).Value
        web.Post("PageID", accountSearch)
        ' ButtonType G makes the integration a group of definitions, which are added one at a time
        ' below.
        web.Post("BCAction", "Save", "Caption", "Memos", "Active", "1", "ButtonType", "G")
        Assert.Empty(web.Messages())
        Dim integration = "RalnoNoSynergyIntegration.aspx?BCAction=1&ID=" & web.ID
        For Each link In {({accounts, "c.cmp_wwn", "A"}), ({letters, "c.cmp_wwn", "A"})}
            web.Get(integration)
            ' Each definition is added in the integration's definition popup: DefID, then
            ' DefColumnName, whose type the page fills in, then bca_Insert.
            web.Get(web.Links("RalnoNoSynergyIntegrationDef.aspx")(0))
            web.Post("DefID", link(0))
            web.Post("DefColumnName", link(1))
            Assert.Equal(link(2), web.Field("DefColumnType"))
            web.Post("BCAction", "bca_Insert", "DefColumnName", link(1))
        Next
        web.Get(integration)
        ' Both definitions are listed by title, with their status and linked column.
        Assert.Equal("Account letter Released c.cmp_wwn Account memo Released c.cmp_wwn", web.Table("ListIntegrations"))

        web.Get("CRMSearch.aspx")
        web.Post("Name", "%Contoso%")
        ' The search's first extension button sets fields with SysSet and then submits with
        ' SysSubmit. The test posts those fields itself, together with the search filter.
        Dim click = Regex.Match(HttpUtility.HtmlDecode(web.Html), "id=""btnRalnoNo0""[^>]*onclick=""([^""]*)""").Groups(1).Value
        Assert.Contains("SysSubmit", click)
        Dim sets = Regex.Matches(click, "SysSet\('(\w+)', '([^']*)'\)").Cast(Of Match).SelectMany(Function(m) {m.Groups(1).Value, m.Groups(2).Value})
        web.Post(sets.Concat({"Name", "%Contoso%"}).ToArray())
        ' The post lands on the integration's generate page, which has one run link per
        ' definition.
        Assert.StartsWith("RalnoNoSynergyIntegrationGenerate.aspx", web.Url)
        Dim runs = web.Links("RalnoNoGenerate.aspx")
        Assert.Equal(2, runs.Count)
        web.Get(runs(0))
        ' The first run merges the code column and the second merges the name, for the account the
        ' filter finds.
        Assert.Equal("Dear 1002", PagesBrowser.DocxText(Generate()))
        web.Get(runs(1))
        Assert.Equal("Dear Contoso Ltd", PagesBrowser.DocxText(Generate()))

        web.Get("CRMSearch.aspx")
        web.Post("Name", "")
        ' Buttons finds only button or a elements with btn IDs, so the ID is also searched for on
        ' any element.
        Assert.Contains("btnRalnoNoGenDef", web.Buttons().Concat(Regex.Matches(web.Html, "id=""(btnRalnoNoGenDef)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value)))
        ' RalnoNoGenDef opens a new, unsaved definition card keyed by cacheid, whose query is
        ' built from the search.
        web.Post("RalnoNoGenDef", "1")
        Assert.StartsWith("RalnoNoDefinition.aspx?BCAction=0&cacheid=", web.Url)
        Assert.Contains("c.cmp_name AS [Name]", web.Field("SQLQuerySelect"))
        Assert.Equal("FROM cicmpy c left join cicntp cn on cn.cnt_id = c.cnt_id", web.Field("SQLQueryFrom"))
        Assert.Equal("ORDER BY c.cmp_name", web.Field("SQLQueryOrderBy"))
        web.Post("BCAction", "Authorize", "DefinitionTitle", "From the account search")
        Assert.Empty(web.Messages())
        ' The join in the FROM clause brings the contact's columns into the column list.
        Assert.Contains("cn.fullname", web.Table("ListColumns"))

        ' A new integration of one definition without its definition is saved and says what it lacks.
        web.Get("RalnoNoSynergyIntegration.aspx?BCAction=2")
        web.Post("PageID", accountSearch)
        web.Post("BCAction", "Save", "Caption", "One letter", "Active", "1", "ButtonType", "D")
        Assert.Equal({"Mandatory: WordMerge Definition"}, web.Messages())
    End Sub

    <Fact>
    Public Sub SettingsAndDocumentTypesAreReadBackByThePagesThatUseThem()
        web.Get("CRMSearch.aspx")
        web.Post("Name", "")
        ' Before any settings, the standard merge button shows and no document type is offered for
        ' new templates.
        Assert.Contains("btnWordMerge", web.Buttons())
        web.Get("RalnoNoTemplateDocumentNew.aspx")
        Assert.Empty(web.Links("DocDocumentEdit.aspx"))

        ' The extra pairs set both check boxes in the same save.
        SetDocumentTypes("cbDisableStandardWordMerge", "1", "cbSkipPreview", "1")
        web.Get("RalnoNoSettings.aspx")
        ' A checked box reads back as on. Field gives Nothing for an unchecked box, because it
        ' sends nothing.
        Assert.Equal("on", web.Field("cbDisableStandardWordMerge"))
        Assert.Equal("on", web.Field("cbSkipPreview"))
        web.Get("CRMSearch.aspx")
        web.Post("Name", "")
        Assert.DoesNotContain("btnWordMerge", web.Buttons())

        ' The document type card shows the extension's two options as the settings set them; the
        ' new-template page offers the types marked as holding templates.
        web.Get("DocTypeMaint.aspx?BCAction=1&ID=1")
        ' Type 1 holds templates only, as SetDocumentTypes set it.
        Assert.Equal("on", web.Field("RalnoNoContainsTemplates"))
        Assert.Null(web.Field("RalnoNoContainsBaseTemplates"))
        web.Get("DocTypeMaint.aspx?BCAction=1&ID=2")
        Assert.Contains("Contains WordMerge base templates", web.Html)
        Assert.Null(web.Field("RalnoNoContainsTemplates"))
        Assert.Equal("on", web.Field("RalnoNoContainsBaseTemplates"))
        ' Marking type 2 for templates as well adds it to the new-template page.
        web.Post("BCAction", "Save", "RalnoNoContainsTemplates", "1")
        web.Get("DocTypeMaint.aspx?BCAction=1&ID=2")
        Assert.Equal("on", web.Field("RalnoNoContainsTemplates"))
        web.Get("RalnoNoTemplateDocumentNew.aspx")
        Assert.Equal({"DocDocumentEdit.aspx?BCAction=0&Type=2", "DocDocumentEdit.aspx?BCAction=0&Type=1"}, web.Links("DocDocumentEdit.aspx").ToArray())
        ' A type blocked for manual entry is not offered.
        Dim env As New Exact.Core.Environment()
        ' Setting BlockHiddenManEntry to B on type 2 removes it from the new-template page.
        env.Connection.ExecUnsecure("update BacoDiscussionFixedTypes set BlockHiddenManEntry = @P1 where TypeID = @P2", {"B", 2})
        web.Get("RalnoNoTemplateDocumentNew.aspx")
        Assert.Equal({"DocDocumentEdit.aspx?BCAction=0&Type=1"}, web.Links("DocDocumentEdit.aspx").ToArray())
    End Sub
End Class
