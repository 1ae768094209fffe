' Test helper: a seeded customer table, a letter template and definitions made through the
' business components, as a user would; and the host program run for a scheduled job.
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Exact.Repository
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Module RalnoNoSetup

    ''' <summary>
    ''' Builds a MERGEFIELD whose instruction quotes the name and whose shown text is the name in
    ''' guillemets, e.g. Field("City") shows «City»; the merge and the inventory find tags by these
    ''' field names.
    ''' </summary>
    Private Function Field(name As String) As W.SimpleField
        Return New W.SimpleField(New W.Run(New W.Text("«" & name & "»"))) With {.Instruction = " MERGEFIELD """ & name & """ \* MERGEFORMAT "}
    End Function

    ''' <summary>A letter: the customer's name and city, a table row per item, a no-items line, the signer.</summary>
    Function LetterTemplate() As Byte()
        ' The stream outlives the package: disposing the WordprocessingDocument at the end of the
        ' Using block writes the package into it, so the bytes are taken only after the block
        ' closes.
        Dim ms As New MemoryStream()
        Using d = WordprocessingDocument.Create(ms, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            ' The Items region is one table row, opened by TableStart:Items in its first cell and
            ' closed by TableEnd:Items in its last; the paragraph after it is the Items_NoData
            ' region, which the tests expect in place of the rows when a record has none.
            d.AddMainDocumentPart().Document = New W.Document(New W.Body(
                New W.Paragraph(New W.Run(New W.Text("Dear")), Field("Name")),
                New W.Paragraph(New W.Run(New W.Text("City")), Field("City")),
                New W.Table(New W.TableProperties(), New W.TableGrid(New W.GridColumn With {.Width = "4000"}, New W.GridColumn With {.Width = "4000"}),
                            New W.TableRow(New W.TableCell(New W.Paragraph(Field("TableStart:Items"), Field("Item"))), New W.TableCell(New W.Paragraph(Field("Qty"), Field("TableEnd:Items"))))),
                New W.Paragraph(Field("TableStart:Items_NoData"), New W.Run(New W.Text("No items ordered.")), Field("TableEnd:Items_NoData")),
                New W.Paragraph(New W.Run(New W.Text("Signed")), Field("env_hr_fullname")),
                New W.SectionProperties()))
        End Using
        Return ms.ToArray()
    End Function

    ''' <summary>The text of a .docx: its body, then its headers.</summary>
    Function DocxText(bytes As Byte()) As String
        Using d = WordprocessingDocument.Open(New MemoryStream(bytes), False)
            ' Opened read-only; body and header texts are joined with " | ", so a test can search
            ' one string for text that a merge put in either.
            Return d.MainDocumentPart.Document.Body.InnerText & " | " & String.Join(" ", d.MainDocumentPart.HeaderParts.Select(Function(h) h.Header.InnerText))
        End Using
    End Function

    ''' <summary>
    ''' Three customers with IDs 1 to 3; the orders give customer 1 two items, customer 2 one and
    ''' customer 3 none, so the first row by ID has list rows and the last has none.
    ''' </summary>
    Sub SeedCustomers(env As Exact.Core.Environment)
        Dim conn = env.Connection
        conn.ExecUnsecure("create table TryCustomers (ID int not null primary key, Name nvarchar(60) not null, City nvarchar(60) null, Email nvarchar(100) null)")
        conn.ExecUnsecure("create table TryOrders (ID int not null primary key, CustomerID int not null, Item nvarchar(60) not null, Qty int not null)")
        conn.ExecUnsecure("insert into TryCustomers values (1, 'Alice Jansen', 'Utrecht', 'alice@example.org'), (2, 'Bob de Vries', 'Delft', 'bob@example.org'), (3, 'Carla Smit', 'Breda', 'carla@example.org')")
        conn.ExecUnsecure("insert into TryOrders values (1, 1, 'Paper', 10), (2, 1, 'Pens', 5), (3, 2, 'Stapler', 1)")
    End Sub

    ''' <summary>
    ''' Stores the template as a Type 1 document with one docx attachment of EntityType 2 pointing
    ''' at it; StoredLetters reads only Type 2 documents, so templates never count as letters.
    ''' Returns the ID for TemplateDocumentID.
    ''' </summary>
    Function TemplateDocument(env As Exact.Core.Environment) As String
        Dim id = Guid.NewGuid().ToString()
        env.Connection.ExecUnsecure("insert into BacoDiscussions (ID, HID, Subject, Type, Filename) values (@P1, 1, 'Letter template', 1, 'Letter.docx')", id)
        env.Connection.ExecUnsecure("insert into Attachments (ID, Entity, EntityType, Attachment, AttachmentFileName, AttachmentFileExtension) values (@P1, @P2, 2, @P3, 'Letter.docx', 'docx')", New Object() {Guid.NewGuid(), id, LetterTemplate()})
        Return id
    End Function

    ''' <summary>
    ''' Throws with the entity and its validation errors, so a rejected save stops the test at the
    ''' step that failed rather than at a later assertion.
    ''' </summary>
    Private Sub Save(bc As BusinessComponent)
        If Not bc.Update() Then Throw New Exception(bc.Entity & ": " & String.Join(" | ", bc.Errors))
    End Sub

    ''' <summary>A definition over the customers with the Items list (its rows linked on the customer),
    ''' saving its documents and mailing each customer; released to run in a background job.</summary>
    Function ReleasedDefinition(env As Exact.Core.Environment, title As String, templateID As String, Optional orderBy As String = "order by c.ID") As BusinessComponent
        ' Order matters: the definition is saved first so it has an ID, and that save reads its
        ' select into RalnoNoDefColumns and creates its format row; saving the list likewise fills
        ' its list columns. The link and format lookups below depend on both, and the release
        ' comes last.
        Dim conn = env.Connection
        Dim def As New BusinessComponent(env, "RalnoNoDefs")
        def.AddNew()
        def.Prop("Title").Value = title
        def.Prop("SQLQuerySelect").Value = "select c.ID as CustomerID, c.Name as Name, c.City as City, c.Email as Email"
        def.Prop("SQLQueryFrom").Value = "from TryCustomers c"
        def.Prop("SQLQueryOrderBy").Value = orderBy
        def.Prop("TemplateDocumentID").Value = templateID
        Save(def)
        Dim id = def.Prop("ID").Value
        Dim list As New BusinessComponent(env, "RalnoNoDefLists")
        list.AddNew()
        list.Prop("DefID").Value = id
        list.Prop("Name").Value = "Items"
        list.Prop("UseNoData").Value = True
        list.Prop("SQLQuerySelect").Value = "select o.Item as Item, o.Qty as Qty, o.CustomerID as OrderCustomer"
        list.Prop("SQLQueryFrom").Value = "from TryOrders o"
        Save(list)
        Dim link As New BusinessComponent(env, "RalnoNoDefListSelection")
        link.AddNew()
        link.Prop("ListID").Value = list.Prop("ID").Value
        ' Links the list on CustomerID = OrderCustomer, so each customer's letter gets only its
        ' own orders: two rows for customer 1, none for customer 3.
        link.Prop("DefColumnID").Value = conn.QueryUnsecure("select ID from RalnoNoDefColumns where DefID = @P1 and Alias = 'CustomerID'", id)
        link.Prop("ListColumnID").Value = conn.QueryUnsecure("select ID from RalnoNoDefListColumns where ListID = @P1 and Alias = 'OrderCustomer'", list.Prop("ID").Value)
        Save(link)
        Dim format As New BusinessComponent(env, "RalnoNoDefFormats")
        ' Edit rather than AddNew: the definition's save already created its format row, found
        ' here by DefID.
        format.Edit(conn.QueryUnsecure("select ID from RalnoNoDefFormats where DefID = @P1", id))
        format.Prop("SaveDocument").Value = True
        format.Prop("DocumentType").Value = 2
        format.Prop("DocumentName").Value = "Letter [Name]"
        format.Prop("DocumentSubject").Value = "Letter to [Name]"
        Save(format)
        Dim action As New BusinessComponent(env, "RalnoNoDefActions")
        action.AddNew()
        action.Prop("DefID").Value = id
        action.Prop("Title").Value = "Mail the letter"
        action.Prop("Assembly").Value = "RalnoNo.Actions"
        action.Prop("ClassName").Value = "SendEmail"
        ' ToEmail is a field code naming the Email column, so the address comes from the merged
        ' row; [Name] in Subject is the same placeholder form the tests see filled in
        ' DocumentSubject and in the request's Description.
        action.Prop("Params").Value = RalnoNo.General.ActionHelpers.Params2XML(New List(Of RalnoNo.Actions.ActionParam) From {
            New RalnoNo.Actions.ActionParam With {.Name = "FromEmail", .Value = "4", .ParamType = RalnoNo.Actions.ActionParam.ParamTypes.Environment},
            New RalnoNo.Actions.ActionParam With {.Name = "ToEmail", .Value = "Email", .ParamType = RalnoNo.Actions.ActionParam.ParamTypes.FieldCode},
            New RalnoNo.Actions.ActionParam With {.Name = "Subject", .Value = "Your letter, [Name]", .ParamType = RalnoNo.Actions.ActionParam.ParamTypes.ConstantValue}})
        Save(action)
        ' AddNew on the same component starts a second action row; only this one sets ActionOrder,
        ' to 2.
        action.AddNew()
        action.Prop("DefID").Value = id
        action.Prop("Title").Value = "Create a request"
        action.Prop("ActionOrder").Value = 2
        action.Prop("Assembly").Value = "RalnoNo.Actions"
        action.Prop("ClassName").Value = "RequestCreate"
        action.Prop("Params").Value = RalnoNo.General.ActionHelpers.Params2XML(New List(Of RalnoNo.Actions.ActionParam) From {
            New RalnoNo.Actions.ActionParam With {.Name = "Type", .Value = "1", .ParamType = RalnoNo.Actions.ActionParam.ParamTypes.ConstantValue},
            New RalnoNo.Actions.ActionParam With {.Name = "Description", .Value = "Letter sent to [Name]", .ParamType = RalnoNo.Actions.ActionParam.ParamTypes.ConstantValue}})
        Save(action)
        ' Reopens the saved definition to release it; the returned component stays on this record,
        ' so callers read ID and HID from it and can change and update it again.
        def.Edit(id)
        def.Prop("Status").Value = "R"
        def.Prop("RunInBackgroundJob").Value = True
        Save(def)
        Return def
    End Function

    ''' <summary>Runs the host program's scheduled job on the test's database; its output.</summary>
    Function RunJob(jobClass As String, ParamArray options As String()) As String
        ' The command is the host under mono with "job", the job class and the options joined by
        ' spaces, e.g. job RalnoNo.Jobs.GenerateDefinition HID=5.
        Dim info As New ProcessStartInfo("mono", Path.Combine(HostSession.WebRoot, "bin", "Host.exe") & " job " & jobClass & " " & String.Join(" ", options)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Passes the web root and the test's database setting to the child, so the job works on
        ' the database the test seeded.
        info.EnvironmentVariables("HOST_WEBROOT") = HostSession.WebRoot
        info.EnvironmentVariables("HOST_DB") = System.Environment.GetEnvironmentVariable("HOST_DB")
        Using p = Process.Start(info)
            ' Returns both streams as one string, standard output first; tests search it for the
            ' job's messages.
            Dim output = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' One byte array per stored letter, ordered by document HID, returned as an Object array of
    ''' the first column; callers cast each to Byte() and read it with DocxText.
    ''' </summary>
    Function StoredLetters(env As Exact.Core.Environment) As Object
        Return env.Connection.QueryUnsecure("select a.Attachment from Attachments a join BacoDiscussions d on d.ID = a.Entity where a.EntityType = 2 and d.Type = 2 order by d.HID", Nothing, Exact.Data.EDLQueryOptions.FirstColumn)
    End Function

End Module
