' Lets a user pick a base Word template and turns it into a generated template for the current
' definition. The base template is a document whose type is flagged as holding base templates.
' Page_Load checks access and builds one list per qualifying document type. A chosen
' BaseTemplateID is either streamed back as a download or, on postback, stored as a new document
' linked to the definition. Both routes go through GenerateTemplate, which reads the definition
' title, loads the base template's Word attachment and passes it, with the definition's tag
' inventory, to the template builder. Failures are added to errmsg instead of being thrown to the
' page.
Imports RalnoNo.General

Public Class RalnoNoDefinitionCreateTemplate
    Inherits Exact.Web.UI.Page.Base

    Private mDataHelper As DataHelper = Nothing
#Region "Page and document properties"
    ''' <summary>
    ''' Created on first access from the page's conn and env, then reused for the rest of the
    ''' request.
    ''' </summary>
    Private ReadOnly Property DataHelper As DataHelper
        Get
            If mDataHelper Is Nothing Then mDataHelper = New DataHelper(conn, env)
            Return mDataHelper
        End Get
    End Property
#End Region

#Region "Page initialization"
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        MyBase.AppUserLicenseType = Exact.Common.UserLicenseType.UserLicense
        AppSecurityLevel = 10
        MyBase.RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.None
        MyBase.IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A missing DefinitionID counts as no access, because every later step reads from that
        ' definition.
        If Not Security.HasPageAccess(env) OrElse DefinitionID.Value Is Nothing Then AccessDenied()
        Security.HasWordMergeAccess(env, errmsg)
        MyBase.RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.None
        ' The download route ends in DoExport, whose Response.End stops the request, so the list
        ' building below does not run for a successful download.
        If IsDownload AndAlso BaseTemplateID.Value IsNot Nothing Then GenerateTemplate(True)
        ' The list views are added at run time, so they are rebuilt on every request, postbacks
        ' included, so that their Query and GetData handlers fire.
        InitBaseTemplateLists()
        If Me.IsPostBack AndAlso BaseTemplateID.Value IsNot Nothing Then
            GenerateTemplate(False)
            ' Clearing the selection keeps a later postback from creating a second document from
            ' the same base template.
            BaseTemplateID.Value = Nothing
        End If
    End Sub

    Private ReadOnly Property IsDownload As Boolean
        Get
            Return (Request.QueryString("Download") = "1")
        End Get
    End Property
#End Region

#Region "Create new template"
    Private Sub InitBaseTemplateLists()
        ' Rows come back as a two-dimensional array indexed by TypeFields, or Nothing when no
        ' document type is flagged.
        Dim types As Object = GetDocumentTypes()
        If types Is Nothing Then
            errmsg.Errors.Add(term.String(421300, "There are no base templates. Mark at least one document type as containing base templates in the Easy WordMerge settings."))
            Exit Sub
        End If
        ' UBound on the first dimension is the last row index, so three types give idx 0 to 2 and
        ' controls csType0, lvType0, colHID0 and so on, each with a unique ID.
        For idx As Integer = 0 To UBound(types)
            Dim cst As New Exact.Web.UI.Controls.CardSection()
            Dim lvd As New Exact.Web.UI.Controls.ListView()
            With cst
                .ID = "csType" & idx
            End With
            With lvd
                .ID = "lvType" & idx
                .Caption = CStr(types(idx, TypeFields.Description))
                .CaptionID = 0
                .ScrollBar = Exact.Web.UI.Controls.ListScrollbar.None
                .ShowPageSize = False
                ' The type ID is kept on the list view so that ListViewOnQuery can filter
                ' documents by it later.
                .Value = types(idx, TypeFields.ID)
                Dim col As New Exact.Web.UI.Controls.ListViewColumn()
                col.ID = "colHID" & idx
                col.Caption = "ID"
                col.CaptionID = 0
                col.Width = "10%"
                .Columns.Add(col)
                col = New Exact.Web.UI.Controls.ListViewColumn()
                col.ID = "colSubject" & idx
                col.Caption = "Subject"
                col.CaptionID = 213
                col.Width = "90%"
                .Columns.Add(col)
                AddHandler lvd.Query, AddressOf Me.ListViewOnQuery
                AddHandler lvd.GetData, AddressOf Me.ListViewOnGetData
            End With
            cst.Controls.Add(lvd)
            cc.Controls.Add(cst)
        Next
    End Sub

    Private Function GetDocumentTypes() As Object
        Dim qb As New Exact.Data.QueryBuilder(conn)
        With qb
            .Select = "ft.TypeID, ft.Description"
            .From = "BacoDiscussionFixedTypes ft"
            .AppendFrom(Exact.Data.JoinType.Inner, "RalnoNoDocumentType dt", "dt.LinkID = ft.TypeID and dt.ContainsBaseTemplates = 1")
            .OrderBy = "ft.Description"
        End With
        Return conn.Query(qb)
    End Function

    Private Function GetDocumentTypeData(TypeID As Object) As Object
        Dim qb As New Exact.Data.QueryBuilder(conn)
        With qb
            .Select = "bd.ID, bd.HID, bd.Subject"
            .From = "BacoDiscussions bd"
            .AppendFrom(Exact.Data.JoinType.Inner, "BacoDiscussionFixedTypes ft", "ft.TypeID = bd.Type")
            .AppendFrom(Exact.Data.JoinType.Inner, "RalnoNoDocumentType dt", "dt.LinkID = ft.TypeID and dt.ContainsBaseTemplates = 1")
            .AppendWhereParameter("bd.Type", Exact.Data.Operators.Equal)
            ' Only documents with at least one docx or docm attachment are offered as base
            ' templates.
            .AppendWhereUnsecure("exists(select * from Attachments sub where sub.Entity = bd.ID and sub.EntityType = 2 and sub.AttachmentFileExtension in ('docx', 'docm'))")
            .OrderBy = "ft.Description, bd.Subject"
        End With
        Return conn.Query(qb, TypeID)
    End Function

    Protected Sub ListViewOnQuery(ByVal sender As Object, ByVal e As EventArgs)
        Dim lvd As Exact.Web.UI.Controls.ListView = CType(sender, Exact.Web.UI.Controls.ListView)
        ' lvd.Value holds the type ID set in InitBaseTemplateLists, so each list shows only its
        ' own type's documents.
        If lvd IsNot Nothing Then lvd.Data = CType(GetDocumentTypeData(lvd.Value), Object(,))
    End Sub

    Protected Sub ListViewOnGetData(ByVal sender As Object, ByVal e As EventArgs)
        Dim lvd As Exact.Web.UI.Controls.ListView = CType(sender, Exact.Web.UI.Controls.ListView)
        ' A list with no data or no rows writes nothing.
        If lvd IsNot Nothing AndAlso CType(lvd.Data(), Object(,)) IsNot Nothing AndAlso lvd.Rows <> 0 Then
            With lvd
                For i As Integer = 0 To UBound(CType(.Data(), Object(,)))
                    ' Each row is clickable and passes the document ID to the client-side
                    ' SelectBaseTemplate function.
                    .RowStart(i, String.Format("style=""cursor:pointer"" onclick=""SelectBaseTemplate('{0}');""", CType(.Data(), Object(,))(i, DocumentFields.ID)))
                    .RowCell(Exact.Core.Tools.FormatHumanID(CStr(CType(.Data(), Object(,))(i, DocumentFields.HID))))
                    .RowCell(CStr(CType(.Data(), Object(,))(i, DocumentFields.Subject)))
                    .RowEnd()
                Next i
            End With
        End If
    End Sub
#End Region

#Region "Generate template"
    ''' <summary>
    ''' Each value is a column position in a query's Select list, so reordering either one breaks
    ''' the array indexing: TypeFields follows GetDocumentTypes, DocumentFields follows
    ''' GetDocumentTypeData, and AttachmentFields follows ReadBaseTemplate.
    ''' </summary>
    Private Enum TypeFields
        ID
        Description
    End Enum

    Private Enum DocumentFields
        ID
        HID
        Subject
    End Enum

    Private Enum AttachmentFields
        FileName
        Extension
        Attachment
    End Enum

    Private Sub GenerateTemplate(Download As Boolean)
        Dim DefinitionTitle As String = CType(DataHelper.SingleValue("RalnoNoDefs", "ID", DefinitionID.Value, "Title"), String)
        ' A definition with no title row is reported as missing data, and no template is built.
        If DefinitionTitle Is Nothing Then
            MyBase.DataNotFound()
            Exit Sub
        End If

        Dim TemplateBytes As Byte() = ReadBaseTemplate(BaseTemplateID.Value)
        If TemplateBytes Is Nothing Then
            errmsg.Errors.Add(term.String(421302, "The base template has no Word attachment (docx or docm)."))
            Exit Sub
        End If

        Dim Generated As Byte()
        ' Errors from reading the inventory or building the template are reported with their full
        ' inner-exception chain, and the method stops there.
        Try
            Dim inv As TemplateTagInventory
            inv = TemplateTagFunctions.ReadInventory(conn, env, CStr(DefinitionID.Value))
            Generated = (New Merge.TemplateBuilder(env)).Build(TemplateBytes, inv, DefinitionTitle)
        Catch ex As Exception
            errmsg.Errors.Add(term.ConstructTerm(421292, "Generate Word template", 0, ": " & DescribeError(ex)))
            Exit Sub
        End Try

        ' The file name is the definition title plus .docx, with illegal file-name characters
        ' passed through ReplaceIllegalFileNameChars.
        Dim FileName As String = Functions.ReplaceIllegalFileNameChars(DefinitionTitle & ".docx")
        If Download Then
            DoExport(Generated, FileName)
        Else
            Try
                CreateSynergyDocument(Generated, FileName, DefinitionTitle)
            Catch ex As Exception
                errmsg.Errors.Add(term.ConstructTerm(421294, "Create as document in Synergy and link to this definition", 0, ": " & DescribeError(ex)))
                Exit Sub
            End Try
            ' DoClose is set only after the document was created and linked without error.
            DoClose.Value = 1
        End If
    End Sub

    Private Function ReadBaseTemplate(DocumentID As Object) As Byte()
        Dim qb As New Exact.Data.QueryBuilder(conn)
        With qb
            .Top = 1
            .Select = "a.AttachmentFileName, a.AttachmentFileExtension, a.Attachment"
            .From = "BacoDiscussions bd"
            .AppendFrom(Exact.Data.JoinType.Inner, "BacoDiscussionFixedTypes ft", "ft.TypeID = bd.Type")
            .AppendFrom(Exact.Data.JoinType.Inner, "RalnoNoDocumentType dt", "dt.LinkID = ft.TypeID and dt.ContainsBaseTemplates = 1")
            ' The attachment's version must match the document's version, or both must be null, so
            ' only the current version's file is read.
            .AppendFrom(Exact.Data.JoinType.Inner, "Attachments a", _
                        "a.Entity = bd.ID and a.EntityType = 2 and ((a.VersionID is null and bd.Version is null) or a.VersionID = bd.Version)")
            .AppendWhereParameter("bd.ID", Exact.Data.Operators.Equal)
            .AppendWhere("a.AttachmentFileExtension", Exact.Data.Operators.[In], DirectCast(Enums.GetSupportedTemplateFileExtensions(), Object))
            ' With Top 1 and this ordering, a document that has several matching attachments
            ' yields the one whose file name sorts first.
            .AppendOrderBy("a.AttachmentFileName")
        End With
        Dim rec As Object = conn.Query(qb, DocumentID, Exact.Data.EDLQueryOptions.Cursor)
        ' No matching attachment gives Nothing, which GenerateTemplate reports as a missing Word
        ' attachment.
        Return If(rec Is Nothing, Nothing, CType(rec(AttachmentFields.Attachment), Byte()))
    End Function

    Private Sub CreateSynergyDocument(Generated As Byte(), FileName As String, DefinitionTitle As String)
        Dim InsertDocumentAttachment As New Exact.Documents.Common.DocFunctionsInc(env)
        Dim tr As Exact.Data.EDLTransaction = conn.CreateTransaction(System.Data.IsolationLevel.ReadUncommitted)
        Try
            Dim DocumentBC As New Exact.Repository.BusinessComponent(env, "BDDocument")
            ' The new document takes its type from DocumentType.Value and its subject from the
            ' definition title. Its ID is read only after Update.
            DocumentBC.AddNew("Type", DocumentType.Value)
            DocumentBC.Prop("Subject").Value = DefinitionTitle
            DocumentBC.Prop("Subject").Dirty = True
            DocumentBC.Update()
            Dim DocumentID As Object = DocumentBC.Prop("ID").Value
            ' The entity type 2 used here is the same one the attachment queries filter on.
            InsertDocumentAttachment.InsertDocumentAttachment(CStr(DocumentID), 2, FileName, Generated, "", "")

            Dim DefinitionBC As New Exact.Repository.BusinessComponent(env, "RalnoNoDefs")
            ' The definition is locked while its TemplateDocumentID is pointed at the new
            ' document.
            DefinitionBC.Edit(DefinitionID.Value, Exact.Repository.ERLockMode.Lock)
            DefinitionBC.Prop("TemplateDocumentID").Value = DocumentID
            DefinitionBC.Update()

            tr.Commit()
        Catch ex As Exception
            ' Any failure rolls back and rethrows, so GenerateTemplate can report it and leave
            ' DoClose unset.
            tr.Rollback()
            Throw
        End Try
    End Sub

    Private Function DescribeError(Failure As Exception) As String
        Dim Message As String = Failure.Message
        Dim InnerException As Exception = Failure.InnerException
        ' Each inner message is appended in turn, so an exception "A" wrapping "B" wrapping "C"
        ' gives "A -> B -> C".
        Do While InnerException IsNot Nothing
            Message = Message & " -> " & InnerException.Message
            InnerException = InnerException.InnerException
        Loop
        Return Message
    End Function

    Private Sub DoExport(Generated As Byte(), FileName As String)
        Response.Clear()
        Response.ClearHeaders()
        ' A negative expiry keeps the generated file out of caches.
        Response.Expires = -1
        Response.ContentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
        Response.AddHeader("Content-Disposition", "attachment;filename=""" & FileName & """")
        Response.BinaryWrite(Generated)
        ' Ends the request so that no page markup is written after the binary file.
        Response.End()
    End Sub
#End Region

End Class
