Imports System.IO
Imports Exact.Repository
Imports Xunit

''' <summary>RalnoNo's jobs, run by the host program, and the rules that the merge rests on.</summary>
Public Class RalnoNoTests

    Private ReadOnly env As Exact.Core.Environment

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a fresh database with
    ''' the seeded customers and its own environment.
    ''' </summary>
    Public Sub New()
        HostSession.FreshDatabase()
        env = New Exact.Core.Environment()
        SeedCustomers(env)
    End Sub

    ''' <summary>
    ''' Counts .eml files in the web root's mail folder whose text holds the first customer's To
    ''' header; zero while the folder doesn't exist. Callers compare with a count taken before the
    ''' job, so earlier mails don't matter.
    ''' </summary>
    Private Function MailsTo(address As String) As Integer
        Dim folder = Path.Combine(HostSession.WebRoot, "App_Data", "mail")
        If Not Directory.Exists(folder) Then Return 0
        Return Directory.GetFiles(folder, "*.eml").Count(Function(f) File.ReadAllText(f).Contains("To: ""alice@example.org"""))
    End Function

    <Fact>
    Public Sub GenerateDefinitionMergesTheFirstRowUnlicensedStoresItAndRunsItsActions()
        ' Ordered by ID, customer 1 comes first; unlicensed, only that row is merged, so the
        ' letter has its two items, no no-data line, nothing of customer 2, the employee field's
        ' value and the demo mark.
        Dim def = ReleasedDefinition(env, "Customer letter", TemplateDocument(env))
        ' A second template copy is added as a fixed attachment of merge type 'F'; the check after
        ' the mail expects it there as Letter.pdf.
        env.Connection.ExecUnsecure("insert into RalnoNoDefFixedAttachments (ID, DefID, DocumentID, AttachmentMergeType) values (@P1, @P2, @P3, 'F')", New Object() {Guid.NewGuid(), def.Prop("ID").Value, TemplateDocument(env)})
        Dim mailsBefore = MailsTo("alice@example.org")
        Dim output = RunJob("RalnoNo.Jobs.GenerateDefinition", "HID=" & def.Prop("HID").Value)
        Assert.Contains("Generated, 1 document(s)", output)
        Dim letters = CType(StoredLetters(env), Object())
        Assert.Single(letters)
        Dim text = DocxText(CType(letters(0), Byte()))
        Assert.Contains("Alice Jansen", text)
        Assert.Contains("Paper", text)
        Assert.Contains("Pens", text)
        Assert.DoesNotContain("No items ordered.", text)
        Assert.DoesNotContain("Bob", text)
        Assert.Contains("Administrator", text)
        Assert.Contains("DEMO MODE", text)
        ' The stored document's subject is DocumentSubject with [Name] filled; the Absences row is
        ' the request made by the RequestCreate action, its Description filled the same way.
        Assert.Equal("Letter to Alice Jansen", env.Connection.QueryUnsecure("select Subject from BacoDiscussions where Type = 2"))
        Assert.Equal("Letter sent to Alice Jansen", env.Connection.QueryUnsecure("select Description from Absences"))
        Assert.Equal(mailsBefore + 1, MailsTo("alice@example.org"))
        ' The definition's fixed attachment goes with the mail.
        Dim mail = Directory.GetFiles(Path.Combine(HostSession.WebRoot, "App_Data", "mail"), "*.eml").OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Last()
        Assert.Contains("filename=Letter.pdf", File.ReadAllText(mail))
        Assert.NotNull(env.Connection.QueryUnsecure("select LastRun from RalnoNoDefs where ID = @P1", def.Prop("ID").Value))
    End Sub

    <Fact>
    Public Sub GenerateDefinitionGroupGeneratesEachDefinitionOfTheGroup()
        ' Both members use the same template; each generates its own first-row letter, giving two
        ' stored letters.
        Dim template = TemplateDocument(env)
        Dim group As New BusinessComponent(env, "RalnoNoGroups")
        group.AddNew()
        group.Prop("Title").Value = "Letters"
        Assert.True(group.Update())
        For Each title In {"Letter A", "Letter B"}
            Dim member As New BusinessComponent(env, "RalnoNoGroupDefs")
            member.AddNew()
            member.Prop("GroupID").Value = group.Prop("ID").Value
            member.Prop("DefID").Value = ReleasedDefinition(env, title, template).Prop("ID").Value
            Assert.True(member.Update())
        Next
        ' DisplayOrder is never set here: saving the members numbers them 1 and 2 in the order
        ' added.
        Assert.Equal({1, 2}, CType(env.Connection.QueryUnsecure("select DisplayOrder from RalnoNoGroupDefs order by DisplayOrder", Nothing, Exact.Data.EDLQueryOptions.FirstColumn), Object()).Select(Function(x) CInt(x)).ToArray())
        Dim output = RunJob("RalnoNo.Jobs.GenerateDefinitionGroup", "HID=" & group.Prop("HID").Value)
        Assert.Contains("Letter A: Generated", output)
        Assert.Contains("Letter B: Generated", output)
        Assert.Equal(2, CType(StoredLetters(env), Object()).Length)
    End Sub

    <Fact>
    Public Sub GenerateDefinitionsTakesTheDefinitionsSetToRunInTheBackground()
        ' The second definition is switched out of background running through the component
        ' ReleasedDefinition returned, so the job without options takes only the first and stores
        ' a single letter.
        Dim template = TemplateDocument(env)
        ReleasedDefinition(env, "Background letter", template)
        Dim other = ReleasedDefinition(env, "Foreground letter", template)
        other.Prop("RunInBackgroundJob").Value = False
        Assert.True(other.Update())
        Dim output = RunJob("RalnoNo.Jobs.GenerateDefinitions")
        Assert.Contains("Background letter: Generated", output)
        Assert.DoesNotContain("Foreground letter", output)
        Assert.Single(CType(StoredLetters(env), Object()))
        ' GenerateDefinition with no options reports the missing HID.
        Assert.Contains("Missing parameter: HID", RunJob("RalnoNo.Jobs.GenerateDefinition"))
    End Sub

    <Fact>
    Public Sub ARowWithoutListRowsGetsTheNoDataRegionInstead()
        ' Unlicensed, only the first row is merged: here the customer without orders.
        Dim def = ReleasedDefinition(env, "Customer letter", TemplateDocument(env), "order by c.ID desc")
        ' Descending ID order puts customer 3 first, who has no orders, so the letter gets the
        ' no-data line and no list rows of any customer.
        Dim output = RunJob("RalnoNo.Jobs.GenerateDefinition", "HID=" & def.Prop("HID").Value)
        Assert.Contains("Generated, 1 document(s)", output)
        Dim text = DocxText(CType(CType(StoredLetters(env), Object())(0), Byte()))
        Assert.Contains("Carla Smit", text)
        Assert.Contains("No items ordered.", text)
        Assert.DoesNotContain("Paper", text)
        Assert.DoesNotContain("Stapler", text)
    End Sub

    <Fact>
    Public Sub AnEmptyValueFormattedAndAManagerWithoutAJobTitleStillMerge()
        ' City becomes an empty string, the City column gets formatting option 'E', and employee 1
        ' gets repto_id 2 as manager; the job must still merge the first row.
        env.Connection.ExecUnsecure("update TryCustomers set City = '' where ID = 1")
        env.Connection.ExecUnsecure("update humres set repto_id = 2 where res_id = 1")
        Dim def = ReleasedDefinition(env, "Customer letter", TemplateDocument(env))
        env.Connection.ExecUnsecure("update RalnoNoDefColumns set FormattingOptions = 'E' where DefID = @P1 and Alias = 'City'", def.Prop("ID").Value)
        Dim output = RunJob("RalnoNo.Jobs.GenerateDefinition", "HID=" & def.Prop("HID").Value)
        Assert.Contains("Generated, 1 document(s)", output)
        Assert.Contains("Alice Jansen", DocxText(CType(CType(StoredLetters(env), Object())(0), Byte())))
    End Sub

    <Fact>
    Public Sub TheTemplateBuilderTheMacroAndTheInventoryListTheDefinitionsTags()
        Dim def = ReleasedDefinition(env, "Customer letter", TemplateDocument(env))
        Dim id = CStr(def.Prop("ID").Value)
        ' Columns come back sorted by field name; the single list carries its start tag and, as
        ' UseNoData is set, its no-data start tag.
        Dim inventory = RalnoNo.General.TemplateTagFunctions.ReadInventory(env.Connection, env, id)
        Assert.Equal({"City", "CustomerID", "Email", "Name"}, inventory.Columns.Select(Function(c) c.FieldName).ToArray())
        Assert.Equal("TableStart:Items", inventory.Lists.Single().StartTag.FieldName)
        Assert.Equal("TableStart:Items_NoData", inventory.Lists.Single().NoDataStartTag.FieldName)
        Assert.Contains(inventory.EmployeeFields, Function(f) f.FieldName = "env_hr_fullname")
        ' The built template gains a start-of-document marker, list fields prefixed with the list
        ' name as in «Items:Qty», and defined columns the template lacks, such as «Email».
        Dim built = New RalnoNo.Merge.TemplateBuilder(env).Build(LetterTemplate(), inventory, "Customer letter")
        Dim text = DocxText(built)
        Assert.Contains("«Start of document»", text)
        Assert.Contains("«Items:Qty»", text)
        Assert.Contains("«Email»", text)
        ' The generated script names each column in quotes and the list's start tag.
        Dim script = RalnoNo.General.VBScriptFunctions.GenerateScript(env.Connection, env, id)
        Assert.Contains("""Email""", script)
        Assert.Contains("TableStart:Items", script)
        ' A manager term with a space still gives a procedure name that compiles.
        env.Connection.ExecUnsecure("insert into HostStandardTerms (ID, LanguageCode, Description) values (29906, 'EN', 'Line manager')")
        env.Connection.ExecUnsecure("update RalnoNoDefEmployeeFields set InUse = 1 where DefID = @P1 and Level = 'M' and ColumnName = 'env_hr_man_fullname'", id)
        Assert.Contains("Public Sub Person_Line_manager_", RalnoNo.General.VBScriptFunctions.GenerateScript(env.Connection, New Exact.Core.Environment(), id))
    End Sub

    <Fact>
    Public Sub SavingADefinitionReadsItsQueryIntoColumnsAndANewOneGetsItsFormatAndVariables()
        Dim def As New BusinessComponent(env, "RalnoNoDefs")
        def.AddNew()
        def.Prop("Title").Value = "Columns"
        ' One alias on an expression, one on a plain column, and c.City with no alias, which is
        ' stored under City with c.City as its ColumnName.
        def.Prop("SQLQuerySelect").Value = "select c.ID as CustomerID, upper(c.Name) as Name, c.City"
        def.Prop("SQLQueryFrom").Value = "from TryCustomers c"
        Assert.True(def.Update(), String.Join("|", def.Errors))
        Dim id = def.Prop("ID").Value
        Dim columns = CType(env.Connection.QueryUnsecure("select Alias, ColumnName, DataType, FormattingOptions from RalnoNoDefColumns where DefID = @P1 order by Alias", id, Exact.Data.EDLQueryOptions.Rows), Object(,))
        Assert.Equal({"City", "c.City", "String", Nothing}, {columns(0, 0), columns(0, 1), columns(0, 2), columns(0, 3)})
        ' The Integer column gets FormattingOptions "7" while City gets none; for Name only three
        ' fields are checked.
        Assert.Equal({"CustomerID", "c.ID", "Integer", "7"}, {columns(1, 0), columns(1, 1), columns(1, 2), columns(1, 3)})
        Assert.Equal({"Name", "upper(c.Name)", "String"}, {columns(2, 0), columns(2, 1), columns(2, 2)})
        ' A new definition also gets a default format "0" and 45 employee fields at each of levels
        ' E and M.
        Assert.Equal("0", env.Connection.QueryUnsecure("select Format from RalnoNoDefFormats where DefID = @P1 and IsDefault = 1", id))
        Assert.Equal(45L, env.Connection.QueryUnsecure("select count(*) from RalnoNoDefEmployeeFields where DefID = @P1 and Level = 'E'", id))
        Assert.Equal(45L, env.Connection.QueryUnsecure("select count(*) from RalnoNoDefEmployeeFields where DefID = @P1 and Level = 'M'", id))
        ' A column that leaves the query leaves the definition.
        def.Prop("SQLQuerySelect").Value = "select c.ID as CustomerID, c.City"
        Assert.True(def.Update(), String.Join("|", def.Errors))
        Assert.Equal(2L, env.Connection.QueryUnsecure("select count(*) from RalnoNoDefColumns where DefID = @P1", id))
        ' A comment inside a call keeps the columns after it; an alias that takes another
        ' column's expression is rewritten.
        def.Prop("SQLQuerySelect").Value = "select c.ID as CustomerID, upper(c.City /* capitals */) as City, c.Name as Name"
        Assert.True(def.Update(), String.Join("|", def.Errors))
        def.Prop("SQLQuerySelect").Value = "select c.ID as CustomerID, c.Name as City, c.Name as Name"
        Assert.True(def.Update(), String.Join("|", def.Errors))
        Assert.Equal("c.Name", env.Connection.QueryUnsecure("select ColumnName from RalnoNoDefColumns where DefID = @P1 and Alias = 'City'", id))
    End Sub

    <Fact>
    Public Sub DeletingADefinitionDeletesItsChildren()
        Dim def = ReleasedDefinition(env, "Customer letter", TemplateDocument(env))
        Dim id = def.Prop("ID").Value
        Assert.True(New BusinessComponent(env, "RalnoNoDefs").Delete(id))
        For Each table In {"RalnoNoDefs", "RalnoNoDefColumns", "RalnoNoDefLists", "RalnoNoDefFormats", "RalnoNoDefActions", "RalnoNoDefEmployeeFields"}
            ' Each child table is counted by DefID and the definition itself by ID; list columns
            ' and selections are counted over whole tables, as this is the only definition.
            Assert.Equal(0L, CLng(env.Connection.QueryUnsecure("select count(*) from " & table & " where " & If(table = "RalnoNoDefs", "ID", "DefID") & " = @P1", id)))
        Next
        Assert.Equal(0L, env.Connection.QueryUnsecure("select count(*) from RalnoNoDefListColumns"))
        Assert.Equal(0L, env.Connection.QueryUnsecure("select count(*) from RalnoNoDefListSelection"))
    End Sub

    <Fact>
    Public Sub CopyingADefinitionCopiesItsChildren()
        Dim def = ReleasedDefinition(env, "Customer letter", TemplateDocument(env))
        Dim id = def.Prop("ID").Value
        Dim column As New BusinessComponent(env, "RalnoNoDefColumns")
        ' The Name column is edited before copying, so the copy is seen to carry edited column
        ' settings.
        column.Edit(env.Connection.QueryUnsecure("select ID from RalnoNoDefColumns where DefID = @P1 and Alias = 'Name'", id))
        column.Prop("FormattingOptions").Value = "0"
        Assert.True(column.Update(), String.Join("|", column.Errors))
        ' As the definition page copies: a new ID in braces, saved in copy mode.
        Dim copyID = Guid.NewGuid().ToString("B")
        def.Prop("CopyToID").Value = copyID
        def.Copying = True
        Assert.True(def.Update(), String.Join("|", def.Errors))
        Assert.Equal("Customer letter (Copy)", env.Connection.QueryUnsecure("select Title from RalnoNoDefs where ID = @P1", copyID))
        For Each table In {"RalnoNoDefColumns", "RalnoNoDefLists", "RalnoNoDefFormats", "RalnoNoDefActions", "RalnoNoDefEmployeeFields"}
            Assert.Equal(env.Connection.QueryUnsecure("select count(*) from " & table & " where DefID = @P1", id), env.Connection.QueryUnsecure("select count(*) from " & table & " where DefID = @P1", copyID))
        Next
        Assert.Equal("0", env.Connection.QueryUnsecure("select FormattingOptions from RalnoNoDefColumns where DefID = @P1 and Alias = 'Name'", copyID))
        ' The copy's list is linked on the copy's own columns.
        Assert.Equal(1L, env.Connection.QueryUnsecure("select count(*) from RalnoNoDefListSelection s join RalnoNoDefLists l on l.ID = s.ListID join RalnoNoDefColumns c on c.ID = s.DefColumnID and c.DefID = l.DefID join RalnoNoDefListColumns lc on lc.ID = s.ListColumnID and lc.ListID = l.ID where l.DefID = @P1", copyID))
    End Sub

    <Fact>
    Public Sub AQueryThatIsNotASingleValidSelectIsRefusedWithTheValidatorsMessage()
        Dim def As New BusinessComponent(env, "RalnoNoDefs")
        def.AddNew()
        def.Prop("Title").Value = "Bad"
        ' With validation errors not ignored, each bad select is refused with its message: a
        ' UNION, a second statement after a semicolon, an alias starting with a digit; no attempt
        ' saves a row.
        def.Prop("IgnoreSQLValidationErrors").Value = False
        def.Prop("SQLQuerySelect").Value = "select c.Name as Name from TryCustomers c union select 'x'"
        Assert.False(def.Update())
        Assert.Contains("The SQL Query contains not-supported operators (eg. UNION).", def.Errors)
        def.Prop("SQLQuerySelect").Value = "select c.Name as Name; delete from TryCustomers"
        Assert.False(def.Update())
        Assert.Contains("The SQL Query contains multiple statements, which is not supported.", def.Errors)
        def.Prop("SQLQuerySelect").Value = "select c.Name as 1Name"
        def.Prop("SQLQueryFrom").Value = "from TryCustomers c"
        Assert.False(def.Update())
        Assert.Contains("- Column 1Name: Alias must start with a letter.", String.Join("", def.Errors))
        Assert.Equal(0L, env.Connection.QueryUnsecure("select count(*) from RalnoNoDefs"))
    End Sub
End Class
