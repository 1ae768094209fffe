' Imports merge definitions from an uploaded XML file in three postback steps: select a file,
' confirm which definitions to import and which connections they use, then import. The uploaded
' XML is deserialized into Definition objects and kept as text in ViewState between the confirm
' and import requests, so the import postback re-reads the same text instead of a new upload. On
' import, each checked definition gets its own transaction and is written through a fixed sequence
' of write methods. Later steps look up rows by IDs, names or aliases that earlier steps stored.
' The PageKeys cache and the ByteColumnInfo notes are shared by all definitions in one import
' request, and errors from each definition are collected in errmsg, so one failure does not stop
' the others.
Imports RalnoNo.Merge
Imports Exact.Web.UI.Controls
Imports GarlaTor.General
Imports GarlaTor.General.Models
Imports RalnoNo.General
Imports Exact.Data
Imports Exact.Core
Imports Exact.Common
Imports Exact.Repository
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.IO
Imports Exact.Documents.Common

Public Class RalnoNoDefinitionImport
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Edit page that GetEditURL targets for the links shown after a successful import.
    ''' </summary>
    Private Const PAGE_EDIT As String = "RalnoNoDefinition.aspx"

    'Lijst van Integrationpagina's in verband met TasksView, er is deze discussie nodig om tijdens de import NIET per
    'Definitie het ophalen van de PageID's dan uit te voeren, nu een keer per Page ID wordt opgehaald, meestal zijn er
    'meerdere definities in te importeren en zitten er vaak meerdere Action Buttons op de Task pagina
    Private PageKeys As Dictionary(Of String, String) = New Dictionary(Of String, String)


    ''' <summary>
    ''' Notes gathered by UpdateDefinitionColumns about Guid columns with binary type M or F;
    ''' ImportDefinitions appends them below the success links, after a blank entry.
    ''' </summary>
    Private ByteColumnInfo As New List(Of String)

    ''' <summary>
    ''' Steps of the page; Page_Load picks one per request and InitUI shows the controls for it.
    ''' </summary>
    Private Enum PageActions
        SelectFile = 0
        Confirm = 1
        Import = 2
    End Enum

    ''' <summary>
    ''' Starts at SelectFile; Page_Load sets it again on every request.
    ''' </summary>
    Private CurrentAction As PageActions = PageActions.SelectFile
    ''' <summary>
    ''' Parsed definitions for this request only; filled by HandleFileUpload or HandleImport and
    ''' read by lvConfirm_OnGetData to build the confirm list.
    ''' </summary>
    Private Definitions As List(Of Definition) = Nothing
    ''' <summary>
    ''' Raw XML text of the upload, restored from ViewState in Page_Load so the import postback
    ''' needs no new file.
    ''' </summary>
    Private XMLFile As String
    Private uploadedFile As HttpPostedFile = Nothing
    Private mDataHelper As DataHelper = Nothing

    ''' <summary>
    ''' Created on first use and reused for the rest of the request, so every lookup and delete goes
    ''' through one helper built on conn and env.
    ''' </summary>
    Private ReadOnly Property DataHelper As DataHelper
        Get
            If (mDataHelper Is Nothing) Then
                mDataHelper = New DataHelper(conn, env)
            End If
            Return mDataHelper
        End Get
    End Property

    ''' <summary>
    ''' Page requirements set before Load runs: multi-browser mode, a user licence and the
    ''' workflow-administrator security level.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.User
        AppSecurityLevel = Exact.Common.SecurityLevelType.WorkflowAdministrator
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Users without definition edit rights go to the access-denied handling before any file is
        ' read.
        If (Not Security.HasDefinitionEditRights(env)) Then Me.AccessDenied()

        Try
            ' Empty on the first request; after a successful confirm step it holds the uploaded
            ' XML.
            XMLFile = Me.ViewState("XMLFile")
            If Not FileAttachment.PostedFile Is Nothing Then uploadedFile = FileAttachment.PostedFile

            ' The order of the tests decides the step. With no file and no stored XML the user
            ' still has to select one. Stored XML wins over a new upload, so a postback after the
            ' confirm step always imports. Only a non-empty upload without stored XML goes to
            ' confirm.
            If (uploadedFile Is Nothing OrElse uploadedFile.ContentLength = 0) AndAlso String.IsNullOrWhiteSpace(XMLFile) Then
                CurrentAction = PageActions.SelectFile
            ElseIf (Not String.IsNullOrWhiteSpace(XMLFile)) Then
                CurrentAction = PageActions.Import
            ElseIf (uploadedFile.ContentLength > 0) Then
                CurrentAction = PageActions.Confirm
            End If

            ' InitUI runs with the step chosen above; the handlers below may still change
            ' CurrentAction.
            Me.InitUI()

            Me.HandleFileUpload()

            ' A failed import returns to the confirm step, so the user can change the choices and
            ' retry while the XML is still in ViewState.
            If Not Me.HandleImport Then
                CurrentAction = PageActions.Confirm
                Me.InitUI()
            End If
        Catch ex As Exception
            ' An unexpected error hides the import button and crImport, so this response offers no
            ' further import.
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Error
            errmsg.Errors.Add(ex.Message)
            btnImport.Visible = False
            crImport.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows either the file selector or the confirm list, each with its matching button; in the
    ''' import step both are hidden so only the messages remain.
    ''' </summary>
    Private Sub InitUI()
        If CurrentAction = PageActions.SelectFile Then
            csImport.Visible = True
            clvConfirm.Visible = False

            btnDisplay.Visible = True
            btnImport.Visible = False
        ElseIf CurrentAction = PageActions.Confirm Then
            csImport.Visible = False
            clvConfirm.Visible = True

            btnDisplay.Visible = False
            btnImport.Visible = True
        Else
            csImport.Visible = False
            clvConfirm.Visible = False

            btnDisplay.Visible = False
            btnImport.Visible = False
        End If

        If Not Security.HasWordMergeAccess(env, errmsg) Then Return
    End Sub

    Private Sub HandleFileUpload()
        ' Only the confirm step parses an upload; the import step re-reads XMLFile instead.
        If CurrentAction <> PageActions.Confirm Then Return
        'Read XML For Preview
        If uploadedFile Is Nothing OrElse uploadedFile.ContentLength = 0 Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Error
            errmsg.Errors.Add(term.String(421177, "No definitions to import."))
            CurrentAction = PageActions.SelectFile
            Return
        End If

        ' The whole posted file is read into one byte array sized by ContentLength.
        Dim s As Stream = uploadedFile.InputStream
        Dim data(uploadedFile.ContentLength - 1) As Byte
        s.Read(data, 0, uploadedFile.ContentLength)
        s.Close()

        ' Decoding as UTF-8 keeps a leading byte order mark as the character U+FEFF. It is trimmed
        ' so the XML declaration comes first for the serializer.
        Dim XMLString As String = Encoding.UTF8.GetString(data).TrimStart(ChrW(&HFEFF))
        If XMLString Is Nothing OrElse XMLString.ToString.Length = 0 Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Error
            errmsg.Errors.Add(term.String(421177, "No definitions to import."))
            CurrentAction = PageActions.SelectFile
            Return
        End If

        ' Parsing here rejects an unreadable file before it is stored; a deserialization error
        ' propagates to the catch in Page_Load.
        Definitions = GetDefinitionsFromXML(XMLString)

        If Definitions Is Nothing OrElse Definitions.Count = 0 Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Error
            errmsg.Errors.Add(term.String(421177, "No definitions to import."))
            CurrentAction = PageActions.SelectFile
            Return
        End If

        ' Stored only after at least one definition was parsed, so the next postback switches to
        ' the import step.
        Me.ViewState.Add("XMLFile", XMLString)
        XMLFile = XMLString
    End Sub

    Private Function HandleImport() As Boolean
        ' Returns True when there is nothing to import, so Page_Load does not force the confirm
        ' step.
        If CurrentAction <> PageActions.Import Then Return True

        Definitions = GetDefinitionsFromXML(XMLFile)
        ' cCheck.Value holds the checked definition IDs; with none checked, the user stays on the
        ' confirm step.
        If Definitions Is Nothing OrElse Definitions.Count = 0 OrElse cCheck.Value Is Nothing Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Error
            errmsg.Errors.Add(term.String(421177, "No definitions to import."))
            CurrentAction = PageActions.Confirm
            Return False
        End If

        Try
            ' Validation throws before any write, so a bad document type blocks the whole import.
            ' It also checks definitions that were not checked.
            ValidateDefinitions(Definitions)
            If Not ImportDefinitions(Definitions) Then Return False
            Return True
        Catch ex As Exception
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Error
            errmsg.Errors.Add(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks that every output format with a document refers to a document type present in
    ''' BacoDiscussionFixedTypes. Problems are gathered per definition as HTML lines. For example, a
    ''' definition with two bad formats gives its encoded title, a line break and two '- Output
    ''' format ...' lines. All groups go into one exception headed by the bold validation term.
    ''' </summary>
    Private Sub ValidateDefinitions(ByRef Definitions As List(Of RalnoNo.Merge.Definition))
        Dim result As String = ""
        For Each Definition As Definition In Definitions.Where(Function(x) (x.OutputFormats.Count > 0 AndAlso x.OutputFormats.Exists(Function(y) Not (y.Document Is Nothing))))
            Dim DefinitionResult As String = ""
            For Each OutputFormat As OutputFormat In Definition.OutputFormats.Where(Function(x) Not (x.Document Is Nothing))
                If Not (OutputFormat.Document Is Nothing) Then
                    If Not DataHelper.RecordExists("BacoDiscussionFixedTypes", "TypeID", OutputFormat.Document.DocumentType) Then
                        If (DefinitionResult.Length > 0) Then DefinitionResult += "<br />"
                        DefinitionResult += String.Format("- {0} {1}: {2} {3} {4}", term.String(421012, "Output format"), HttpUtility.HtmlEncode(Convert.ToString(OutputFormat.FormatByName)), term.String(15829, "Document type"), HttpUtility.HtmlEncode(Convert.ToString(OutputFormat.Document.DocumentType)), term.String(36560, "does not exist"))
                    End If
                End If
            Next
            If (DefinitionResult.Length > 0) Then
                ' The title header is added only when this definition had at least one problem, so
                ' definitions without problems add nothing.
                DefinitionResult = HttpUtility.HtmlEncode(Definition.Title) & ":<br />" & DefinitionResult
                If (result.Length > 0) Then result += "<br />"
                result += DefinitionResult
            End If
        Next
        If (result.Length > 0) Then
            result = "<b>" + term.String(442, "Validation") + "</b><br />" + result
            Throw New Exception(result)
        End If
    End Sub

    ''' <summary>
    ''' Deserializes the whole text as a List(Of Definition) with XmlSerializer, so the file's root
    ''' element must be the one the serializer expects for that list type; malformed XML throws.
    ''' </summary>
    Private Function GetDefinitionsFromXML(xml As String) As List(Of Definition)
        Dim Definitions As New List(Of Definition)
        Dim xs As New XmlSerializer(Definitions.GetType())
        Dim reader As New StringReader(xml)
        Definitions = xs.Deserialize(reader)
        reader.Close()

        Return Definitions
    End Function

    ''' <summary>
    ''' Returns True as soon as one checked value equals DefID, and False when none does.
    ''' </summary>
    Private Function DoImportID(DefID As Object) As Boolean
        For Each item In cCheck.Value
            If (item = DefID) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Imports each checked definition in its own transaction and reports per definition. It
    ''' returns False when any new error was added, so Page_Load goes back to confirm. Otherwise it
    ''' adds a success message and one edit link per imported definition.
    ''' </summary>
    Private Function ImportDefinitions(ByRef Definitions As List(Of Definition)) As Boolean
        If (Definitions Is Nothing OrElse Definitions.Count = 0) Then Return True

        Dim importedDefinitions As List(Of Object) = New List(Of Object)()
        ' Messages already shown (such as the licence's) are no import errors.
        Dim initialErrorsCount As Integer = errmsg.Errors.Count
        For Each Def As Definition In Definitions
            ' Unchecked definitions are skipped and get no transaction.
            If Not (DoImportID(Def.ID)) Then Continue For
            Dim Trans As Exact.Data.EDLTransaction = conn.CreateTransaction(System.Data.IsolationLevel.ReadUncommitted)
            ' Snapshot of the page ID cache. It is restored on rollback so later definitions do
            ' not reuse integration page IDs inserted by this failed one.
            Dim pageKeysBefore As New Dictionary(Of String, String)(PageKeys)
            Try
                ' Reads the dropdown that WriteConnectionDropDown rendered for this definition;
                ' the field name must match what GetConnectionInputName produced there.
                Dim result As String = Request.Form(GetConnectionInputName(Def.ID))

                ' An empty value comes from the 'Please select' option and aborts this definition
                ' with a missing-connection error.
                If (Not String.IsNullOrWhiteSpace(result)) Then
                    Def.Connection = result
                Else
                    Throw New Exception($"{Def.Title} - {term.ConstructTerm(20005, "Missing", 27055, ":Connection")}")
                End If

                If Not (Def.Lists Is Nothing) Then
                    For Each List As RalnoNo.Merge.List In Def.Lists
                        ' Each list has its own dropdown, keyed by the list ID.
                        result = Request.Form(GetConnectionInputName(List.ID))
                        If (Not String.IsNullOrWhiteSpace(result)) Then
                            List.Connection = result
                        Else
                            Throw New Exception($"{Def.Title}, {term.String(421080, "List")} {List.Name} - {term.ConstructTerm(20005, "Missing", 27055, ":Connection")}")
                        End If
                    Next
                End If

                ImportOneDefinition(Def)
                importedDefinitions.Add(Def.ID)
                Trans.Commit()
            Catch ex As Exception
                ' The error is recorded and the loop continues, so other definitions can still
                ' commit.
                Trans.Rollback()
                PageKeys = pageKeysBefore
                errmsg.Errors.Add(HttpUtility.HtmlEncode(term.String(0, Def.Title)) & ":<br />" & HttpUtility.HtmlEncode(ex.Message), True)
            End Try
        Next

        ' A single failed definition makes the result False, even when others were committed.
        If errmsg.Errors.Count > initialErrorsCount Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Error
            Return False
        End If

        errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Information
        errmsg.Errors.Add(term.String(421178, "The definitions has been imported succesfully."))
        ' Links are listed in file order, only for IDs that were committed.
        For Each Def As Definition In Definitions
            If importedDefinitions.Contains(Def.ID) Then
                ' The title and human ID are HTML-encoded and the URL is attribute-encoded before
                ' being placed in the anchor.
                errmsg.Errors.Add($"<a href=""{HttpUtility.HtmlAttributeEncode(GetEditURL(Def.ID))}"">{HttpUtility.HtmlEncode(Convert.ToString(Tools.FormatHumanID(Def.HID)))} - {HttpUtility.HtmlEncode(Def.Title)}</a>", True)
            End If
        Next

        If (Not ByteColumnInfo Is Nothing AndAlso ByteColumnInfo.Count > 0) Then
            errmsg.Errors.Add("")
            For Each b As String In ByteColumnInfo
                errmsg.Errors.Add(b)
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes one definition and its parts, and the order matters. WriteDocument sets the template
    ''' document ID that WriteDefinition stores. WriteDefinition fixes Def.ID and Def.HID for all
    ''' later steps. The column, list and chart steps look up rows written by earlier steps, and
    ''' WriteCharts finds its list by name only after WriteLists has recreated the lists.
    ''' </summary>
    Private Sub ImportOneDefinition(ByRef Def As Definition)
        ' Checked once, before any write, so every step sees whether the definition existed before
        ' this import.
        Dim defExists As Boolean = DefinitionRecordExists(Def.ID)
        WriteDocument(Def, defExists)
        WriteDefinition(Def, defExists)
        UpdateDefinitionColumns(Def, defExists)
        WriteSelectionFields(Def, defExists)
        WriteLists(Def, defExists)
        UpdateListColumns(Def, defExists)
        WriteCharts(Def)
        WriteOutputFormats(Def, defExists)
        WriteSecurityRoles(Def, defExists)
        WriteSecurityFunctions(Def, defExists)
        WriteActions(Def, defExists)
        WriteEnvVars(Def, defExists)
        WriteSynergyIntegration(Def, defExists)
    End Sub

    ''' <summary>
    ''' Creates the template document or adds a new version of it. For an existing definition the
    ''' stored TemplateDocumentID is used and the file's own ID is ignored; a new definition always
    ''' gets a new document.
    ''' </summary>
    Private Sub WriteDocument(ByRef Def As Definition, definitionExists As Boolean)
        If (Def.TemplateDocument Is Nothing) Then Exit Sub

        Try
            Dim objDocFunctions As DocFunctionsInc = New DocFunctionsInc(env)

            If (definitionExists) Then
                Def.TemplateDocument.ID = DataHelper.SingleValue("RalnoNoDefs", "ID", Def.ID, "TemplateDocumentID")
            Else
                Def.TemplateDocument.ID = Nothing
            End If

            Dim bcDocument As New BusinessComponent(env, "BDDocument")

            ' An empty stored ID, for example when the existing definition had no template, also
            ' leads to a new document.
            If (String.IsNullOrWhiteSpace(Def.TemplateDocument.ID)) Then
                'AddNew
                bcDocument.AddNew("Type", DocumentType.Value)
            Else
                'Edit
                bcDocument.Edit(Def.TemplateDocument.ID, ERLockMode.Restrict, EREditOptions.EnsureNewVersion)
            End If

            bcDocument.Prop("Subject").Value = Def.TemplateDocument.Title
            bcDocument.Update()
            ' These IDs are written back into the definition object, and WriteDefinition later
            ' saves the ID as TemplateDocumentID.
            Def.TemplateDocument.ID = bcDocument.Prop("ID").Value
            Def.TemplateDocument.HID = bcDocument.Prop("HID").Value

            ' Without an attachment list, the single FileName and Document pair is attached.
            ' Otherwise each list entry is attached and the single pair is not used.
            If (Def.TemplateDocument.AttachmentList.Count = 0) Then
                objDocFunctions.InsertDocumentAttachment(Def.TemplateDocument.ID, 2, Def.TemplateDocument.FileName, Def.TemplateDocument.Document)
            Else
                For i = 0 To Def.TemplateDocument.AttachmentList.Count - 1
                    objDocFunctions.InsertDocumentAttachment(Def.TemplateDocument.ID, 2, Def.TemplateDocument.AttachmentList(i).FileName, Def.TemplateDocument.AttachmentList(i).Document)
                Next
            End If


            bcDocument = Nothing
        Catch ex As Exception
            ' Wrapped so the error names this step; the original message follows the colon.
            Throw New Exception(term.ConstructTerm(421214, "Error writing template document", , ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Returns a title that no other definition uses by appending a counter. For example, if
    ''' 'Sales' exists it tries 'Sales (1)', then 'Sales (2)', and so on until the query finds
    ''' nothing. For an existing definition its own row is excluded. The result is also written into
    ''' Def.Title.
    ''' </summary>
    Private Function GetDefinitionTitle(ByRef Def As Definition, definitionExists As Boolean) As String
        Dim BaseTitle As String = Def.Title
        Dim query As String
        Dim dRows As Object
        If (definitionExists) Then
            query = "select top 1 ID from RalnoNoDefs where ID <> @P1 and Title = @P2"
            dRows = conn.QueryUnsecure(query, New Object() {Def.ID, Def.Title}, EDLQueryOptions.ParamProhibited)
        Else
            query = "select top 1 ID from RalnoNoDefs where Title = @P1"
            dRows = conn.QueryUnsecure(query, Def.Title, EDLQueryOptions.ParamProhibited)
        End If

        ' A query result of Nothing means the title is free.
        If dRows Is Nothing Then
            Return Def.Title
        End If

        Dim Number As Integer = 0
        BaseTitle = Def.Title
        Dim strNumber As String
        While Not dRows Is Nothing
            Number += 1
            strNumber = " (" & Number.ToString() & ")"
            ' Keeps the title within 60 characters by cutting the base, not the suffix. A
            ' 58-character base with ' (1)' would be 62 characters, so the base is cut to 56 and
            ' the result is exactly 60.
            If (BaseTitle & strNumber).Length > 60 Then
                Def.Title = Left(BaseTitle, 60 - strNumber.Length) & strNumber
            Else
                Def.Title = BaseTitle & strNumber
            End If

            ' Runs the same SQL and parameters as above, now for the numbered title.
            If (definitionExists) Then
                dRows = conn.QueryUnsecure(query, New Object() {Def.ID, Def.Title}, EDLQueryOptions.ParamProhibited)
            Else
                dRows = conn.QueryUnsecure(query, Def.Title, EDLQueryOptions.ParamProhibited)
            End If
        End While

        Return Def.Title

    End Function

    ''' <summary>
    ''' Adds or edits the RalnoNoDefs row. New definitions get status D and a unique title; existing
    ''' ones get status T and keep the file's title.
    ''' </summary>
    Private Sub WriteDefinition(ByRef Def As Definition, definitionExists As Boolean)
        Try
            Dim bom As New BusinessComponent(env, "RalnoNoDefs")

            If (Not definitionExists) Then
                Def.StatusAsString = "D"
                Def.Title = GetDefinitionTitle(Def, definitionExists)
            Else
                Def.StatusAsString = "T"
            End If

            With bom
                If (definitionExists) Then
                    'Edit
                    .Edit(Def.ID, ERLockMode.Restrict, EREditOptions.EnsureNewVersion)
                Else
                    'AddNew
                    .AddNew()
                    ' A new row keeps the ID from the file, so a later import of the same file
                    ' finds and edits it.
                    .Prop("ID").Value = Def.ID
                End If
                .Prop("Description").Value = Def.Description
                .Prop("NewPagePerRecord").Value = Def.NewPagePerRecord
                .Prop("SQLQueryFrom").Value = Def.SQLQuery_From
                .Prop("SQLQueryOrderBy").Value = Def.SQLQuery_OrderBy
                .Prop("SQLQuerySelect").Value = Def.SQLQuery_Select
                .Prop("SQLQueryWhere").Value = Def.SQLQuery_Where
                .Prop("Status").Value = Def.StatusAsString
                ' TemplateDocumentID is set only when WriteDocument produced an ID; otherwise the
                ' stored value is left unchanged.
                If (Not Def.TemplateDocument Is Nothing) Then
                    If (Def.TemplateDocument.ID IsNot Nothing) Then
                        .Prop("TemplateDocumentID").Value = Def.TemplateDocument.ID
                    End If
                End If

                .Prop("Title").Value = Def.Title
                .Prop("RunInBackgroundJob").Value = Def.RunInBackgroundJob
                .Prop("SkipPreview").Value = Def.SkipPreview
                ' Always True on import, whatever the file says.
                .Prop("SkipAttachments").Value = True
                .Prop("SkipResult").Value = Def.SkipResult
                .Prop("Connection").Value = Def.Connection
                .Update()
            End With

            ' Read back after Update so later steps use the stored ID and HID.
            Def.ID = bom.Prop("ID").Value
            Def.HID = bom.Prop("HID").Value

            ' If the component returned no HID, it is read from the table.
            If (Def.HID = Nothing) Then
                Def.HID = DataHelper.SingleValue("RalnoNoDefs", "ID", Def.ID, "HID")
            End If
        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(421215, "Error writing definition", , ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Updates formatting and binary settings of definition columns that already exist, matched by
    ''' definition ID and alias. Only columns with a formatting option, a binary type or
    ''' double-spacing prevention are touched, and no rows are added.
    ''' </summary>
    Private Sub UpdateDefinitionColumns(ByRef Def As Definition, definitionExists As Boolean)
        Dim bom As New BusinessComponent(env, "RalnoNoDefColumns")
        For Each col As Column In Def.Columns
            If col.FormattingOption <> Nothing OrElse col.BinaryType IsNot Nothing OrElse col.PreventDoubleSpacing Then
                Dim ID As Object = DataHelper.SingleValue("RalnoNoDefColumns", "DefID", Def.ID, "Alias", col.ColumnName, "ID")
                If Not ID Is Nothing Then
                    Dim bo = bom
                    bo.Edit(ID, ERLockMode.Restrict, EREditOptions.EnsureNewVersion)
                    ' IntegerType is first set to V; only Integer columns then take the file's
                    ' value below.
                    If bo.Prop("IntegerType").Value Is Nothing OrElse bo.Prop("IntegerType").Value <> "V" Then bo.Prop("IntegerType").Value = "V"
                    ' Byte[] columns without a binary type default to P. Guid columns with M or F
                    ' add three notes to ByteColumnInfo: the definition title, the column kind and
                    ' a reminder to check the document.
                    If (bo.Prop("DataType").Value = "Byte[]") Then
                        If col.BinaryType Is Nothing Then
                            col.BinaryType = "P"
                        End If
                    ElseIf (bo.Prop("DataType").Value = "Guid") Then
                        If col.BinaryType = "M" OrElse col.BinaryType = "F" Then
                            ByteColumnInfo.Add(String.Format(term.String(19010, "Definition") & " - {0}", DataHelper.SingleValue("RalnoNoDefs", "ID", Def.ID, "Title")))
                            If col.BinaryType = "F" Then
                                ByteColumnInfo.Add(String.Format(term.String(421266, "Query contains column of type {0}"), term.String(421265, "Document (File attachment)")))
                            Else
                                ByteColumnInfo.Add(String.Format(term.String(421266, "Query contains column of type {0}"), term.String(421264, "Document (Mergeable attachment)")))
                            End If
                            ByteColumnInfo.Add(term.String(421267, "Check if the document exists"))
                        End If
                    ElseIf bo.Prop("DataType").Value = "Integer" Then
                        bo.Prop("IntegerType").Value = col.IntegerType
                    End If
                    ' These four values come from the file for every matched column, whatever its
                    ' data type.
                    bo.Prop("FormattingOptions").Value = col.FormattingOptionAsString
                    bo.Prop("BinaryType").Value = col.BinaryType
                    bo.Prop("BinaryAction").Value = col.BinaryAction
                    bo.Prop("PreventDoubleSpacing").Value = col.PreventDoubleSpacing
                    bo.Update()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces the selection fields, but only when the file has some; an empty list leaves
    ''' existing rows untouched.
    ''' </summary>
    Private Sub WriteSelectionFields(ByRef Def As Definition, definitionExists As Boolean)
        If (Def.SelectionFields Is Nothing OrElse Def.SelectionFields.Count = 0) Then Exit Sub

        If definitionExists Then
            'Delete
            DataHelper.DeleteRecord("RalnoNoDefSelection", "DefID", Def.ID)
        End If

        Try
            Dim bom As New BusinessComponent(env, "RalnoNoDefSelection")

            For Each selectionField As SelectionField In Def.SelectionFields
                With bom
                    .AddNew()
                    .Prop("Caption").Value = selectionField.Caption
                    .Prop("CaptionTermID").Value = selectionField.CaptionID
                    .Prop("ColumnName").Value = selectionField.ColumnName
                    .Prop("DefID").Value = Def.ID
                    If selectionField.LinkToSelection IsNot Nothing Then
                        ' The link is resolved by topic and column name among rows already
                        ' inserted for this definition, so a field can only link to one written
                        ' earlier in this loop.
                        .Prop("LinkToSelectionID").Value = RalnoNoDefSelection(Def.ID, selectionField.LinkToSelection.TopicAsDatabaseChar, selectionField.LinkToSelection.ColumnName)
                    End If

                    .Prop("SelectionCriteria").Value = selectionField.SelectionCriteria
                    .Prop("SelectionValues").Value = selectionField.SelectionValuesAsString
                    .Prop("Topic").Value = selectionField.TopicAsDatabaseChar
                    .Prop("Enabled").Value = selectionField.Enabled
                    .Update()

                    selectionField.ID = .Prop("ID").Value
                End With
            Next
        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(421216, "Error writing selection fields", , ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Removes existing charts and lists before recreating the lists. Series are deleted before
    ''' charts, and list selections and columns before lists, so no child row points to a deleted
    ''' parent. The deletion happens even when the file has no lists.
    ''' </summary>
    Private Sub WriteLists(ByRef Def As Definition, definitionExists As Boolean)
        If definitionExists Then
            Dim chartIds = conn.QueryUnsecure("select ID from RalnoNoDefCharts where DefID = @P1", Def.ID, EDLQueryOptions.NoPaging)
            If chartIds IsNot Nothing Then
                ' UBound gives the last index of the returned ID array, so the loop visits every
                ' returned ID.
                For i As Integer = 0 To UBound(chartIds)
                    DataHelper.DeleteRecord("RalnoNoDefChartSeries", "ChartID", chartIds(i))
                    DataHelper.DeleteRecord("RalnoNoDefCharts", "ID", chartIds(i))
                Next
            End If
            Dim listIds = conn.QueryUnsecure("select ID from RalnoNoDefLists where DefID = @P1", Def.ID, EDLQueryOptions.NoPaging)
            If listIds IsNot Nothing Then
                For i As Integer = 0 To UBound(listIds)
                    DataHelper.DeleteRecord("RalnoNoDefListSelection", "ListID", listIds(i))
                    DataHelper.DeleteRecord("RalnoNoDefListColumns", "ListID", listIds(i))
                    DataHelper.DeleteRecord("RalnoNoDefLists", "ID", listIds(i))
                Next
            End If
        End If
        If (Def.Lists Is Nothing OrElse Def.Lists.Count = 0) Then Exit Sub

        Try
            Dim bomList As BusinessComponent = New BusinessComponent(env, "RalnoNoDefLists")
            Dim bomSel As BusinessComponent = New BusinessComponent(env, "RalnoNoDefListSelection")

            For Each list As Merge.List In Def.Lists
                ' Lists without columns are not written, so chart and list-column steps that look
                ' them up by name skip them.
                If (list.Columns Is Nothing OrElse list.Columns.Count = 0) Then Continue For

                With bomList
                    .AddNew()
                    ' Existing definitions keep the file's list IDs; for a new definition the
                    ' component assigns one, which is read back below.
                    If (definitionExists) Then .Prop("ID").Value = list.ID
                    .Prop("DefID").Value = Def.ID
                    .Prop("Description").Value = list.Description
                    .Prop("UseNoData").Value = list.UseNoData
                    .Prop("Name").Value = list.Name
                    .Prop("SQLQueryFrom").Value = list.SQLQuery_From
                    .Prop("SQLQueryOrderBy").Value = list.SQLQuery_OrderBy
                    .Prop("SQLQuerySelect").Value = list.SQLQuery_Select
                    .Prop("SQLQueryWhere").Value = list.SQLQuery_Where
                    .Prop("Connection").Value = list.Connection
                    .Update()

                    list.ID = .Prop("ID").Value

                    With bomSel
                        For Each listSelect As ListSelectionField In list.ListSelectionFields
                            .AddNew()
                            ' Both sides are resolved to stored column IDs by alias and original
                            ' column name.
                            .Prop("DefColumnID").Value = GetDefinitionColumnID(Def.ID, listSelect.DefinitionColumn)
                            .Prop("ListColumnID").Value = RalnoNoDefListColumns(list.ID, listSelect.ListColumn)
                            .Prop("ListID").Value = list.ID
                            .Update()
                            listSelect.ID = .Prop("ID").Value
                        Next
                    End With
                End With
            Next
        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(421217, "Error writing lists", , ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Works like UpdateDefinitionColumns for list columns: the list is found by definition ID and
    ''' name, and its columns by alias. Unmatched lists or columns are skipped and no rows are
    ''' added.
    ''' </summary>
    Private Sub UpdateListColumns(ByRef Def As Definition, definitionExists As Boolean)
        If (Def.Lists Is Nothing OrElse Def.Lists.Count = 0) Then Exit Sub

        Dim bom As New BusinessComponent(env, "RalnoNoDefListColumns")

        For Each list As Merge.List In Def.Lists
            Dim listID As Object = DataHelper.SingleValue("RalnoNoDefLists", "DefID", Def.ID, "Name", list.Name, "ID")
            If listID Is Nothing Then Continue For
            For Each col As Merge.Column In list.Columns
                If col.FormattingOption <> Nothing OrElse col.BinaryType IsNot Nothing OrElse col.PreventDoubleSpacing Then
                    Dim ID As Object = DataHelper.SingleValue("RalnoNoDefListColumns", "ListID", listID, "Alias", col.ColumnName, "ID")
                    If Not ID Is Nothing Then
                        bom.Edit(ID, ERLockMode.Restrict, EREditOptions.EnsureNewVersion)
                        With bom
                            ' Only the Byte[] default applies here; IntegerType is not touched for
                            ' list columns.
                            If (bom.Prop("DataType").Value = "Byte[]" AndAlso col.BinaryType Is Nothing) Then
                                col.BinaryType = "P"
                            End If
                            .Prop("FormattingOptions").Value = col.FormattingOptionAsString
                            .Prop("BinaryType").Value = col.BinaryType
                            .Prop("BinaryAction").Value = col.BinaryAction
                            .Prop("PreventDoubleSpacing").Value = col.PreventDoubleSpacing
                            .Update()
                        End With
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Inserts charts and their series; the old charts were deleted in WriteLists. Each chart finds
    ''' its list by name among the lists just written, and a chart whose list is missing is skipped
    ''' together with its series.
    ''' </summary>
    Private Sub WriteCharts(ByRef Def As Definition)
        If Def.Charts Is Nothing OrElse Def.Charts.Count = 0 Then Return

        Try
            Dim boc As New BusinessComponent(env, "RalnoNoDefCharts")
            Dim bos As New BusinessComponent(env, "RalnoNoDefChartSeries")

            For Each chart As Merge.Chart In Def.Charts
                Dim listID As Object = DataHelper.SingleValue("RalnoNoDefLists", "DefID", Def.ID, "Name", chart.ListName, "ID")
                If listID Is Nothing Then Continue For
                With boc
                    .AddNew()
                    .Prop("DefID").Value = Def.ID
                    .Prop("ListID").Value = listID
                    .Prop("Name").Value = chart.Name
                    .Prop("Description").Value = chart.Description
                    .Prop("ChartType").Value = chart.ChartType
                    .Prop("LabelColumn").Value = chart.LabelColumn
                    .Prop("ColorColumn").Value = chart.ColorColumn
                    .Prop("MaxRows").Value = chart.MaxRows
                    .Prop("Title").Value = chart.Title
                    .Prop("ShowLegend").Value = chart.ShowLegend
                    .Prop("LegendPosition").Value = chart.LegendPosition
                    .Prop("ShowDataLabels").Value = chart.ShowDataLabels
                    .Prop("DataLabelFormat").Value = chart.DataLabelFormat
                    .Prop("CategoryAxisTitle").Value = chart.CategoryAxisTitle
                    .Prop("ValueAxisTitle").Value = chart.ValueAxisTitle
                    .Prop("Width").Value = chart.Width
                    .Prop("Height").Value = chart.Height
                    .Update()

                    ' The new chart ID becomes the parent of each series row.
                    chart.ID = .Prop("ID").Value

                    With bos
                        For Each cs As ChartSeries In chart.Series
                            .AddNew()
                            .Prop("ChartID").Value = chart.ID
                            .Prop("ColumnAlias").Value = cs.ColumnAlias
                            .Prop("Caption").Value = cs.Caption
                            .Prop("DisplayOrder").Value = cs.DisplayOrder
                            .Prop("Color").Value = cs.Color
                            .Update()

                            cs.ID = .Prop("ID").Value
                        Next
                    End With
                End With
            Next
        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(421305, "Charts", , ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Replaces output formats only when the file has some. A format with a Document is saved with
    ''' SaveDocument set, and its column references are turned into stored definition column IDs;
    ''' without a Document, SaveDocument is False.
    ''' </summary>
    Private Sub WriteOutputFormats(ByRef Def As Definition, definitionExists As Boolean)
        If (Def.OutputFormats Is Nothing OrElse Def.OutputFormats.Count = 0) Then Exit Sub

        'Delete
        DataHelper.DeleteRecord("RalnoNoDefFormats", "DefID", Def.ID)

        Dim bom As New BusinessComponent(env, "RalnoNoDefFormats")
        For Each outputFormat As OutputFormat In Def.OutputFormats
            With bom
                .AddNew()
                .Prop("DefID").Value = Def.ID
                .Prop("Format").Value = outputFormat.FormatDatabaseChar
                .Prop("IsDefault").Value = outputFormat.IsDefault

                If Not outputFormat.Document Is Nothing Then
                    .Prop("SaveDocument").Value = True
                    ' GetDefinitionColumnID returns Nothing when the file gives no column for that
                    ' field.
                    .Prop("Associate").Value = GetDefinitionColumnID(Def.ID, outputFormat.Document.Column_Associate)
                    .Prop("Assortment").Value = GetDefinitionColumnID(Def.ID, outputFormat.Document.Column_Assortment)
                    .Prop("Contact").Value = GetDefinitionColumnID(Def.ID, outputFormat.Document.Column_ContactID)
                    .Prop("DocumentName").Value = outputFormat.Document.FileName
                    .Prop("DocumentSubject").Value = outputFormat.Document.Subject
                    .Prop("DocumentType").Value = outputFormat.Document.DocumentType
                    .Prop("ItemCode").Value = GetDefinitionColumnID(Def.ID, outputFormat.Document.Column_ItemCode)
                    .Prop("ProjectNr").Value = GetDefinitionColumnID(Def.ID, outputFormat.Document.Column_ProjectNr)
                    .Prop("Resource").Value = GetDefinitionColumnID(Def.ID, outputFormat.Document.Column_Resource)
                    .Prop("Opportunity").Value = GetDefinitionColumnID(Def.ID, outputFormat.Document.Column_Opportunity)
                    .Prop("SecurityLevel").Value = GetDefinitionColumnID(Def.ID, outputFormat.Document.Column_SecurityLevel)
                    ' The version is written only when the document type's VersionType is U.
                    If (DataHelper.SingleValue("BacoDiscussionFixedTypes", "TypeID", outputFormat.Document.DocumentType, "VersionType") = "U") Then
                        .Prop("Version").Value = outputFormat.Document.Version
                    End If
                    .Prop("Owner").Value = outputFormat.Document.Owner
                    .Prop("OwnerType").Value = outputFormat.Document.OwnerType
                    .Prop("OwnerTypeValue").Value = outputFormat.Document.OwnerTypeValue
                    ' Tags are stored in one field, separated by carriage returns.
                    If outputFormat.Document.Tags IsNot Nothing AndAlso outputFormat.Document.Tags.Count > 0 Then
                        .Prop("DocumentTags").Value = String.Join(vbCr, outputFormat.Document.Tags.ToArray())
                    End If
                Else
                    .Prop("SaveDocument").Value = False
                End If

                .Update()

                outputFormat.ID = .Prop("ID").Value
            End With
        Next
    End Sub

    ''' <summary>
    ''' Unlike selection fields and output formats, roles are always deleted first, so a file
    ''' without roles clears them.
    ''' </summary>
    Private Sub WriteSecurityRoles(ByRef Def As Definition, definitionExists As Boolean)
        DataHelper.DeleteRecord("RalnoNoDefSecRoles", "DefID", Def.ID)

        If Def.SecurityRoles Is Nothing OrElse Def.SecurityRoles.Count = 0 Then Return

        Try
            Dim bom As New BusinessComponent(env, "RalnoNoDefSecRoles")
            For Each i As Integer In Def.SecurityRoles
                bom.AddNew()
                With bom
                    .Prop("DefID").Value = Def.ID
                    .Prop("RoleID").Value = i
                    .Update()
                End With
            Next
        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(421218, "Error writing security roles", , ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Always clears first, so an empty list in the file removes all functions.
    ''' </summary>
    Private Sub WriteSecurityFunctions(ByRef Def As Definition, definitionExists As Boolean)
        DataHelper.DeleteRecord("RalnoNoDefSecFuncs", "DefID", Def.ID)

        If Def.SecurityFunctions Is Nothing OrElse Def.SecurityFunctions.Count = 0 Then Return

        Try
            Dim bom As New BusinessComponent(env, "RalnoNoDefSecFuncs")
            For Each i As Integer In Def.SecurityFunctions
                bom.AddNew()
                With bom
                    .Prop("DefID").Value = Def.ID
                    .Prop("FunctionID").Value = i
                    .Update()
                End With
            Next
        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(421219, "Error writing security functions", , ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Always clears first; the actions are then inserted in file order.
    ''' </summary>
    Private Sub WriteActions(ByRef Def As Definition, definitionExists As Boolean)
        DataHelper.DeleteRecord("RalnoNoDefActions", "DefID", Def.ID)

        If (Def.Actions Is Nothing OrElse Def.Actions.Count = 0) Then Exit Sub

        Try
            Dim bom As New BusinessComponent(env, "RalnoNoDefActions")
            For Each action As RalnoNo.Merge.Action In Def.Actions
                With bom
                    .AddNew()
                    .Prop("Assembly").Value = action.Assembly
                    .Prop("ClassName").Value = action.ClassName
                    .Prop("DefID").Value = Def.ID
                    .Prop("Description").Value = action.Description
                    .Prop("Moment").Value = action.MomentAsDatabaseChar
                    .Prop("Params").Value = action.ParamsAsString
                    .Prop("Title").Value = action.Title
                    .Update()
                    action.ID = .Prop("ID").Value
                End With
            Next
        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(421220, "Error writing actions", , ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Adds or updates environment variables without deleting any. An existing match on definition,
    ''' level and column name only gets its InUse flag updated; otherwise a full row is added.
    ''' </summary>
    Private Sub WriteEnvVars(ByRef Def As Definition, definitionExists As Boolean)
        If Def.EnvVars Is Nothing OrElse Def.EnvVars.Count = 0 Then Return

        Try
            Dim businessComponent As New BusinessComponent(env, "RalnoNoDefEnvVars")
            For Each envVar As RalnoNo.Merge.EnvVar In Def.EnvVars
                Dim id As Object = DataHelper.SingleValue("RalnoNoDefEmployeeFields", "DefID", Def.ID, "Level", envVar.LevelAsDatabaseChar, "ColumnName", envVar.ColumnName, "ID")
                With businessComponent
                    If id Is Nothing Then
                        .AddNew()
                        .Prop("DefID").Value = Def.ID
                        .Prop("ColumnName").Value = envVar.ColumnName
                        .Prop("DisplayName").Value = envVar.DisplayName
                        .Prop("DisplayNameTermID").Value = envVar.DisplayNameTermID
                        .Prop("Level").Value = envVar.LevelAsDatabaseChar
                        .Prop("InUse").Value = envVar.InUse
                        .Update()
                    Else
                        businessComponent.Edit(id, ERLockMode.Restrict)
                        .Prop("InUse").Value = envVar.InUse
                        .Update()
                    End If
                End With
            Next
        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(421220, "Error writing envvars", , ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Links the definition to integration pages, and the link rows are always deleted first.
    ''' Buttons of type G share one page row across definitions, found in the PageKeys cache by
    ''' ReferenceID or by a query over all the page settings; other button types always get a new
    ''' page row.
    ''' </summary>
    Private Sub WriteSynergyIntegration(ByRef Def As Definition, definitionExists As Boolean)
        DataHelper.DeleteRecord("RalnoNoIntegrationPageDefs", "DefID", Def.ID)

        If Def.SynergyIntegration Is Nothing OrElse Def.SynergyIntegration.Count = 0 Then Return

        Try
            For Each SIB As RalnoNo.Merge.IntegrationButton In Def.SynergyIntegration
                Dim PageKey As Object = Nothing

                If SIB.ButtonType = "G" Then
                    ' A cache hit avoids one query per definition when many definitions reference
                    ' the same page.
                    If (PageKeys.ContainsKey(SIB.ReferenceID)) Then
                        PageKey = PageKeys(SIB.ReferenceID)
                    Else
                        Dim ValueList As New List(Of Object)
                        Dim queryBuilder As New QueryBuilder(conn)

                        With queryBuilder
                            .AppendSelect("ip.ID")

                            .AppendFrom("RalnoNoIntegrationPages ip")
                            .AppendFrom(JoinType.InnerJoin, "RalnoNoASPXSupported asp", "asp.ID = ip.PageID")

                            'De discussie wat er precies nodig is wat een pagina in Definitie uniek maakt
                            'Er is eerst alleen gekeken wat nodig is dit uniek te maken, nu is gesteld dat wellicht dat we ook DefinitieID nodig hebben

                            ValueList.Add(SIB.ButtonType)
                            ' The parameter number is the value's position in ValueList after it
                            ' is added; for example, the caption is the second value and uses 2.
                            .AppendWhereParameter("ip.ButtonType", ValueList.Count)

                            ValueList.Add(SIB.Caption)
                            .AppendWhereParameter("ip.Caption", ValueList.Count)

                            ValueList.Add(SIB.CaptionTermID)
                            .AppendWhereParameter("ip.CaptionTermID", ValueList.Count)

                            ValueList.Add(SIB.PageName)
                            .AppendWhereParameter("asp.PageName", ValueList.Count)

                            ' A null criterion is matched with IS NULL and adds no value, so the
                            ' numbers of later parameters stay aligned.
                            If SIB.DisplayCriteria Is Nothing Then
                                .AppendWhere("ip.DisplayCriteria", Operators.IsNull)
                            Else
                                ValueList.Add(SIB.DisplayCriteria)
                                .AppendWhereParameter("ip.DisplayCriteria", ValueList.Count)
                            End If

                            If SIB.MyWorkflow Then
                                .AppendWhere("ip.MyWorkflow", 1)
                            Else
                                .AppendWhere("ip.MyWorkflow", 0)
                            End If

                            If SIB.SaveRequestFirst Then
                                .AppendWhere("ip.SaveRequestFirst", 1)
                            Else
                                .AppendWhere("ip.SaveRequestFirst", 0)
                            End If
                        End With

                        ' The result is cached only when a page was found; a miss falls through to
                        ' create the page.
                        PageKey = conn.Query(queryBuilder, ValueList.ToArray, EDLQueryOptions.ParamProhibited)

                        If Not PageKey Is Nothing Then
                            PageKeys.Add(SIB.ReferenceID, PageKey)
                        End If
                    End If
                End If

                If PageKey Is Nothing Then
                    Dim BOM As New BusinessComponent(env, "RalnoNoIntegrationPages")

                    BOM.AddNew()
                    BOM.Prop("PageID").Value = DataHelper.SingleValue("RalnoNoASPXSupported", "PageName", SIB.PageName, "ID")
                    BOM.Prop("Caption").Value = SIB.Caption
                    BOM.Prop("CaptionTermID").Value = SIB.CaptionTermID
                    BOM.Prop("ButtonType").Value = SIB.ButtonType
                    ' Type D never shows as buttons, whatever the file says.
                    If SIB.ButtonType = "D" Then
                        BOM.Prop("ShowAsButtons").Value = False
                    Else
                        BOM.Prop("ShowAsButtons").Value = SIB.ShowAsButtons
                    End If
                    BOM.Prop("MyWorkflow").Value = SIB.MyWorkflow
                    BOM.Prop("SaveRequestFirst").Value = SIB.SaveRequestFirst
                    BOM.Prop("DisplayCriteria").Value = SIB.DisplayCriteria

                    BOM.Update()

                    PageKey = BOM.Prop("ID").Value

                    ' New G pages are cached so later buttons with the same ReferenceID reuse them
                    ' within this request.
                    If SIB.ButtonType = "G" Then
                        PageKeys.Add(SIB.ReferenceID, PageKey)
                    End If
                End If

                ' Each button links this definition to its integration page through a new
                ' RalnoNoIntegrationPageDefs row.
                Dim BOMconn As New BusinessComponent(env, "RalnoNoIntegrationPageDefs")
                BOMconn.AddNew()
                BOMconn.Prop("DefID").Value = Def.ID
                BOMconn.Prop("IntegrationID").Value = PageKey
                BOMconn.Prop("DefColumnName").Value = SIB.DefColumnName
                BOMconn.Prop("DefColumnType").Value = SIB.DefColumnType

                BOMconn.Update()
            Next
        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(421263, "Error writing Synergy Integration", , ":" & ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Resolves a column from the file to its stored row ID by alias and original column name;
    ''' returns Nothing when there is no column.
    ''' </summary>
    Private Function GetDefinitionColumnID(ByVal DefID As Object, ByRef DefinitionColumn As Merge.Column) As Object
        If (DefinitionColumn Is Nothing) Then
            Return Nothing
        End If
        Dim [alias] As String = DefinitionColumn.ColumnName
        Dim column As String = DefinitionColumn.OriginalColumnName
        Return DataHelper.SingleValue("RalnoNoDefColumns", "DefID", DefID, "Alias", [alias], "ColumnName", column, "ID")
    End Function

    ''' <summary>
    ''' The same lookup for list columns within one list.
    ''' </summary>
    Private Function RalnoNoDefListColumns(ListID As Object, ByRef ListColumn As Merge.Column) As Object
        If (ListColumn Is Nothing) Then
            Return Nothing
        End If
        Dim addColumnName As String = ListColumn.ColumnName
        Dim absoluteColumnName As String = ListColumn.OriginalColumnName
        Return DataHelper.SingleValue("RalnoNoDefListColumns", "ListID", ListID, "Alias", addColumnName, "ColumnName", absoluteColumnName, "ID")
    End Function

    ''' <summary>
    ''' Finds a selection row by topic and column name; used to link selection fields.
    ''' </summary>
    Private Function RalnoNoDefSelection(DefID As Object, Topic As String, pColumnName As String) As Object
        Return DataHelper.SingleValue("RalnoNoDefSelection", "DefID", DefID, "Topic", Topic, "ColumnName", pColumnName, "ID")
    End Function

    ''' <summary>
    ''' Builds the edit URL with BCAction set to Edit and the definition ID, for the success links.
    ''' </summary>
    Private Function GetEditURL(ByVal ID As Object) As String
        Dim u As New UrlCreator(env)
        u.Ref = PAGE_EDIT
        u.Add("BCAction", BCActions.Edit)
        u.Add("ID", ID)
        Return u.ToString
    End Function


    ''' <summary>
    ''' Renders the confirm list. Each definition gets one row with a checkbox (checked by default,
    ''' value Def.ID), its title, the file's connection, a connection dropdown, whether it exists
    ''' and the export date. Each of its lists then gets an indented row with its own dropdown. Row
    ''' numbers run across definitions and lists.
    ''' </summary>
    Protected Sub lvConfirm_OnGetData(sender As Object, e As EventArgs)
        If Definitions Is Nothing OrElse Definitions.Count = 0 Then Return

        Dim cs As List(Of ConnectionString) = (New ConnectionStringHelper()).GetConnections(env)
        Dim id = 0
        With lvConfirm
            For Each Def In Definitions
                Dim DefinitionExists As Boolean = DefinitionRecordExists(Def.ID)

                Dim useConnCheck As String = Def.Connection
                .RowStart(id)
                cCheck.RowCellCheck(True, Def.ID)
                .RowCell(Def.Title, "colspan=""2""", True)
                .RowCell(Def.Connection, "", True)

                ' For an existing definition whose file connection is not configured here, the
                ' dropdown preselects the connection stored in the database.
                If DefinitionExists AndAlso cs.Any(Function(x) x.Name = Def.Connection) = False Then
                    useConnCheck = conn.QueryUnsecure("select Connection from RalnoNoDefs where ID = @P1", Def.ID, EDLQueryOptions.ParamProhibited)
                End If

                .RowCell(WriteConnectionDropDown(cs, useConnCheck, Def.ID), "", False)
                .RowCellCheck(DefinitionExists)

                If Def.ExportDate Is Nothing Then
                    .RowCellSpace(1)
                Else
                    .RowCellDate(Def.ExportDate.Value)
                End If
                .RowEnd()
                id = id + 1

                If Not (Def.Lists Is Nothing OrElse Def.Lists.Count = 0) Then
                    For Each list As RalnoNo.Merge.List In Def.Lists
                        .RowStart(id)
                        .RowCellSpace(1)
                        .RowCellSpace(1)
                        .RowCell(list.Name, "", True)
                        .RowCell(list.Connection, "", True)

                        useConnCheck = list.Connection
                        ' The same fallback for lists, using the stored list row with the file's
                        ' list ID.
                        If DefinitionExists AndAlso cs.Any(Function(x) x.Name = list.Connection) = False Then
                            useConnCheck = conn.QueryUnsecure("select Connection from RalnoNoDefLists where ID = @P1", list.ID, EDLQueryOptions.ParamProhibited)
                        End If
                        .RowCell(WriteConnectionDropDown(cs, useConnCheck, list.ID), "", False)

                        .RowCellSpace(1)
                        .RowCellSpace(1)
                        .RowEnd()
                        id = id + 1
                    Next
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Empty IDs count as not existing, without a query.
    ''' </summary>
    Private Function DefinitionRecordExists(ID As String) As Boolean
        If (String.IsNullOrWhiteSpace(ID)) Then Return False

        Return DataHelper.RecordExists("RalnoNoDefs (nolock)", "ID", ID)
    End Function

    Private Function DocumentRecordExists(ID As String) As Boolean
        If (String.IsNullOrWhiteSpace(ID)) Then Return False

        Return DataHelper.RecordExists("BacoDiscussions (nolock)", "ID", ID)
    End Function

    ''' <summary>
    ''' Turns an ID into a form field name: if it starts with a brace, the first and last characters
    ''' are removed, and then dashes are removed. Example: '{12AB-34CD}' becomes '12AB-34CD', then
    ''' '12AB34CD', giving 'UseConn12AB34CD'. Rendering and reading must both use this function.
    ''' </summary>
    Private Function GetConnectionInputName(importID As String) As String
        If importID.StartsWith("{") Then
            importID = importID.Substring(1, importID.Length - 2)
        End If
        importID = importID.Replace("-", "")

        Return $"UseConn{importID}"
    End Function

    ''' <summary>
    ''' Builds the HTML select for one definition or list. The first option has an empty value,
    ''' which ImportDefinitions treats as missing. The connection whose name matches selectedItem,
    ''' ignoring case, is preselected.
    ''' </summary>
    Private Function WriteConnectionDropDown(ByRef connection As List(Of ConnectionString), selectedItem As String, importID As String) As String
        Dim inputName As String = HttpUtility.HtmlAttributeEncode(GetConnectionInputName(importID))
        Dim Result As String = String.Format("<select name=""{0}"" id=""{1}"" class=""saveHistory"" style=""width:;vertical-align:middle;"">", inputName, inputName)
        Result += String.Format("<option value="""">-- {0} -- </option>", term.String(35708, "Please select"))
        Dim addHTML As Object
        For Each cs As ConnectionString In connection
            ' Names are attribute-encoded in the value and HTML-encoded in the visible text.
            addHTML = String.Format("<option value=""{0}""", HttpUtility.HtmlAttributeEncode(cs.Name))
            If (String.Compare(cs.Name, selectedItem, True) = 0) Then
                addHTML = addHTML & " selected=""selected"""
            End If
            addHTML = addHTML & String.Format(">{0}</option>", HttpUtility.HtmlEncode(cs.Name))
            Result &= addHTML
        Next
        Result += "</select>"

        Return Result
    End Function
End Class
