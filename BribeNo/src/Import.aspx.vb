' Imports section definitions from an uploaded XML file in three steps across postbacks: choose a
' file, confirm which sections to import and pick a connection for each, then import. Page_Load
' works out the step from the posted file and the XML text kept in ViewState. HandleFileUpload
' parses the upload and stores its text, and HandleImport parses that text again and writes each
' checked section through a business component. The confirm list reads the Definitions field,
' which is only filled by one of those parses during the same request. Connection choices travel
' as form fields whose names come from GetConnectionInputName, which the drop-down writer, the
' list and the importer all share.
Imports Exact.Web
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports Exact.Common
Imports Exact.Repository
Imports Exact.Data
Imports Exact.Core

Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.SqlClient

Imports GarlaTor.General.Models
Imports GarlaTor.General.Queries
Imports GarlaTor.General

Imports BribeNo.General
Imports BribeNo.General.Queries


Public Class BribeNoImport
    Inherits Exact.Web.UI.Page.Base

    Private PageKeys As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Private titlesuffix As String = ""
    ''' <summary>
    ''' Steps of the import flow. Page_Load picks one per request, and the Handle methods can move
    ''' back to an earlier step when input is missing or invalid.
    ''' </summary>
    Private Enum PageActions
        SelectFile
        Confirm
        Import
    End Enum
    Private CurrentAction As PageActions = PageActions.SelectFile

    ''' <summary>
    ''' Parsed sections for the current request only. They are not kept between postbacks and are
    ''' rebuilt from XMLFile when needed.
    ''' </summary>
    Private Definitions As List(Of EasySection) = Nothing
    ''' <summary>
    ''' Raw XML text restored from ViewState. A non-empty value means a file was already parsed
    ''' successfully on an earlier postback.
    ''' </summary>
    Private XMLFile As String

    Private uploadedFile As HttpPostedFile = Nothing
    ''' <summary>
    ''' Sets the base page's requirements: several browsers supported, a system license type and
    ''' security level 10.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        MyBase.AppUserLicenseType = Exact.Common.UserLicenseType.System
        MyBase.AppSecurityLevel = 10
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (Not env.IsAdmin) Then
            AccessDenied()
        End If

        Try
            ' The stored text is read first, so on the confirm postback the Import step wins even
            ' if a new file is also posted.
            XMLFile = CType(ViewState("XMLFile"), String)
            If (FileAttachment.PostedFile IsNot Nothing) Then
                uploadedFile = FileAttachment.PostedFile
            End If
            ' For example, with no upload and nothing stored the step is SelectFile; with stored
            ' XML it is Import; with only a non-empty upload it is Confirm.
            If ((uploadedFile Is Nothing OrElse uploadedFile.ContentLength = 0) AndAlso String.IsNullOrWhiteSpace(XMLFile)) Then
                CurrentAction = PageActions.SelectFile
            Else
                If (Not String.IsNullOrWhiteSpace(XMLFile)) Then
                    CurrentAction = PageActions.Import
                ElseIf (uploadedFile.ContentLength > 0) Then
                    CurrentAction = PageActions.Confirm
                End If
            End If

            ' The layout is applied before the handlers run, so it matches the step chosen above.
            InitUI()

            HandleFileUpload()

            ' When HandleImport fails, the layout is applied again for the step it left behind,
            ' such as Confirm when nothing was checked.
            If (Not HandleImport()) Then
                InitUI()
            End If
        Catch ex As Exception
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.[Error]
            errmsg.Errors.Add(ex.Message)
            btnImport.Visible = False
            crImport.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows the file chooser and the Display button for SelectFile, the confirm list and the
    ''' Import button for Confirm, and hides all of them for Import so that only messages remain.
    ''' </summary>
    Private Sub InitUI()
        If (CurrentAction = PageActions.SelectFile) Then
            csImport.Visible = True
            clvConfirm.Visible = False
            btnDisplay.Visible = True
            btnImport.Visible = False
        ElseIf (CurrentAction = PageActions.Confirm) Then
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

        BribeNo.General.UIHelpers.ShowLicenseMessage(env, errmsg)
    End Sub

    Private Sub HandleFileUpload()
        If (CurrentAction <> PageActions.Confirm) Then
            Return
        End If

        If (uploadedFile Is Nothing OrElse uploadedFile.ContentLength = 0) Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.[Error]
            errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
            CurrentAction = PageActions.SelectFile
            Return
        End If

        ' Reads the posted stream into a buffer sized by ContentLength, then decodes it as UTF-8.
        Dim fs As Stream = uploadedFile.InputStream
        Dim btArray As Byte() = New Byte(uploadedFile.ContentLength - 1) {}
        fs.Read(btArray, 0, uploadedFile.ContentLength)
        fs.Close()

        Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
        ' A leading byte-order mark character is stripped so the string starts with the XML
        ' itself.
        Dim tmpXMLFile As String = encoding.GetString(btArray).TrimStart(ChrW(&HFEFF))
        ' Catches a file that is empty after decoding, for example one that holds only a
        ' byte-order mark.
        If (tmpXMLFile Is Nothing OrElse tmpXMLFile.ToString.Length = 0) Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.[Error]
            errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
            CurrentAction = PageActions.SelectFile
            Return
        End If

        ' Parsing here rejects a file with no sections before the confirm step. A malformed file
        ' throws and is reported by Page_Load's catch.
        Definitions = GetDefinitionsFromXML(tmpXMLFile)
        If Definitions Is Nothing OrElse Definitions.Count = 0 Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.[Error]
            errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
            CurrentAction = PageActions.SelectFile
            Return
        End If

        ' Keeping the text in ViewState lets the next postback reach the Import step without
        ' uploading the file again.
        ViewState.Add("XMLFile", tmpXMLFile)
        XMLFile = tmpXMLFile
    End Sub

    ''' <summary>
    ''' Returns True when this is not the Import step or when the import ran. False tells Page_Load
    ''' to render the layout again.
    ''' </summary>
    Private Function HandleImport() As Boolean
        If (CurrentAction <> PageActions.Import) Then
            Return True
        End If

        ' Parsed again from the stored text, because Definitions does not survive the postback.
        Definitions = GetDefinitionsFromXML(XMLFile)

        ' A Nothing value from cCheck means no checked IDs were posted, so the page falls back to
        ' the confirm list.
        If (Definitions Is Nothing OrElse Definitions.Count = 0 OrElse cCheck.Value Is Nothing) Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.[Error]
            errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
            CurrentAction = PageActions.Confirm
            Return False
        End If

        Try
            ImportDefinitions(Definitions)
            Return True
        Catch ex As Exception
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.[Error]
            errmsg.Errors.Add(ex.Message, True)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Expects the XML root to be a serialized List(Of EasySection). Any section without a
    ''' connection gets "Synergy".
    ''' </summary>
    Private Function GetDefinitionsFromXML(ByVal xml As String) As List(Of EasySection)
        Dim myList As New List(Of EasySection)()

        Dim serializer As New XmlSerializer(myList.[GetType]())

        Dim reader As New StringReader(xml)
        myList = DirectCast(serializer.Deserialize(reader), List(Of EasySection))
        reader.Close()

        If (myList IsNot Nothing AndAlso myList.Count > 0) Then
            For Each section As EasySection In myList
                If (String.IsNullOrEmpty(section.Connection)) Then
                    section.Connection = "Synergy"
                End If
            Next
        End If

        Return myList
    End Function

    ''' <summary>
    ''' Compares each checked value with the ID's default Guid string, which is the same text
    ''' lvConfirm_OnGetData writes as the checkbox value.
    ''' </summary>
    Private Function DoImportID(ByVal DefID As Guid) As Boolean
        For Each iWord As Object In cCheck.Value
            If (iWord = DefID.ToString) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Runs two passes: first the top-level sections with an empty ParentSectionID, then the child
    ''' sections, so parents are written before their children. For example, with A (no parent) and
    ''' B (parent A) both checked, pass 1 writes A and pass 2 writes B. Each section gets its own
    ''' transaction; a failure rolls back only that section, its error is collected, and the loop
    ''' continues.
    ''' </summary>
    Private Sub ImportDefinitions(ByRef Definitions As List(Of EasySection))

        If ((Definitions Is Nothing) OrElse (Definitions.Count = 0)) Then
            Return
        End If

        titlesuffix = String.Format(" ({0} {1})", env.FormatDateTime(DateTime.Now, Exact.Common.DateTimeFormat.ShortDate), env.FormatDateTime(DateTime.Now, Exact.Common.DateTimeFormat.Time))
        Dim importedSections As New List(Of Object)

        For Pass = 1 To 2
            For Each section As EasySection In Definitions

                ' Unchecked sections are skipped in both passes.
                If Not DoImportID(section.ID) Then Continue For

                If (Pass = 1) Then
                    If (section.ParentSectionID <> Guid.Empty) Then
                        Continue For
                    End If
                Else
                    If (section.ParentSectionID = Guid.Empty) Then
                        Continue For
                    End If
                End If

                Dim openTransaction As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)

                Try
                    ImportOneDefinition(section)
                    importedSections.Add(section.ID)
                    openTransaction.Commit()

                Catch ex As Exception
                    openTransaction.Rollback()
                    errmsg.Errors.Add(term.String(section.CaptionID, section.Caption) & ":<br />" & ex.Message, True)
                End Try
            Next
        Next

        ' Any entry already in errmsg, including ones added earlier in the request, turns the
        ' result into an error and suppresses the success links.
        If errmsg.Errors.Count > 0 Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.[Error]
            Return
        End If

        errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Information
        errmsg.Errors.Add(term.String(36782, "All data imported successfully"))

        ' Adds an edit link for each section that was committed, in the file's order.
        For Each section As EasySection In Definitions
            If importedSections.Contains(section.ID) Then
                errmsg.Errors.Add(String.Format("<a href=""{0}"">{1}</a>", GetEditURL(section.ID), term.String(section.CaptionID, section.Caption)), True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the form field name from a section ID. A braced ID loses its first and last
    ''' characters and all hyphens, so "a1b2c3d4-0000-1111-2222-333344445555" becomes
    ''' "UseConna1b2c3d4000011112222333344445555".
    ''' </summary>
    Private Function GetConnectionInputName(importID As String) As String
        If importID.StartsWith("{") Then importID = importID.Substring(1, importID.Length - 2)
        importID = importID.Replace("-", "")
        Return String.Format("UseConn{0}", importID)
    End Function

    ''' <summary>
    ''' Builds a select element as HTML text. The first option has an empty value, which
    ''' ImportOneDefinition rejects as a missing connection. The preselected option is matched on
    ''' name, ignoring case.
    ''' </summary>
    Private Function WriteConnectionDropDown(ByRef connection As List(Of GarlaTor.General.Models.ConnectionString), selectedItem As String, importID As String) As String
        Dim connName As String = GetConnectionInputName(importID)

        Dim siteIDName As String = String.Format("<select name=""{0}"" id=""{1}"" class=""saveHistory"" style=""width:;vertical-align:middle;"">", connName, connName)

        'Add an empty line first
        siteIDName &= String.Format("<option value="""">-- {0} -- </option>", term.String(35708, "Please select"))

        'Add the other options
        For Each siteID In connection
            Dim selectedControl = String.Format("<option value=""{0}""", siteID.Name)

            If String.Compare(siteID.Name, selectedItem, True) = 0 Then
                selectedControl &= " selected=""selected"""
            End If

            selectedControl &= String.Format(">{0}</option>", siteID.Name)
            siteIDName &= selectedControl
        Next
        siteIDName &= "</select>"
        Return siteIDName
    End Function

    ''' <summary>
    ''' Takes the connection from the posted drop-down; an empty choice throws. The section is then
    ''' added or edited by ID, and any error is thrown again with the section caption in front.
    ''' </summary>
    Private Sub ImportOneDefinition(ByRef Def As EasySection)
        Try
            Dim frm As System.Collections.Specialized.NameValueCollection = Request.Form
            Dim connectionName As String = frm.Item(GetConnectionInputName(Def.ID.ToString))
            If (Not String.IsNullOrWhiteSpace(connectionName)) Then
                Def.Connection = connectionName
            Else
                Throw New Exception($"{Def.Description} - {term.ConstructTerm(20005, "Missing", 27055, ":Connection")}")
            End If

            Dim bc As New BusinessComponent(env, "BribeNoSections")
            ' A new record gets the ID from the file, so a later import of the same file edits
            ' this record instead of adding a second one.
            If (Not ScriptDefinitionExists(Def.ID)) Then
                bc.AddNew(Nothing, Nothing)
                bc.Prop("ID").Value = Def.ID

            Else
                bc.Edit(Def.ID, ERLockMode.Optimistic, EREditOptions.None)
            End If

            bc.Prop("Caption").Value = Def.Caption
            bc.Prop("CaptionID").Value = Def.CaptionID
            bc.Prop("PageID").Value = Def.PageID
            bc.Prop("Script").Value = Def.Script
            bc.Prop("Enabled").Value = Def.Enabled
            bc.Prop("Description").Value = Def.Description
            bc.Prop("RoleIDs").Value = Def.RoleID
            bc.Prop("Criteria").Value = Def.Criteria
            bc.Prop("CaptionXML").Value = Def.CaptionXML

            ' avoid SectionTypeID = X
            If (Def.SectionType = "S" OrElse Def.SectionType = "T" OrElse Def.SectionType = "J" OrElse Def.SectionType = "W") Then
                bc.Prop("SectionType").Value = Def.SectionType
            Else
                bc.Prop("SectionType").Value = "S"
            End If

            ' A top-level section leaves ParentSectionID untouched, so an existing record keeps
            ' its current value.
            If (Def.ParentSectionID <> Guid.Empty) Then
                bc.Prop("ParentSectionID").Value = Def.ParentSectionID
            End If

            bc.Prop("DisplayOrder").Value = Def.DisplayOrder
            bc.Prop("FullRow").Value = Def.FullRow
            bc.Prop("IsSqlCriteria").Value = Def.IsSqlCriteria
            bc.Prop("Connection").Value = Def.Connection

            Dim newCategoryID As Guid = GarlaTor.General.Queries.CategoriesImport.EnsureCategory(env, Def.CategoryID, Def.CategoryDescription)
            ' An empty Guid from EnsureCategory is stored as Nothing instead of Guid.Empty.
            If (newCategoryID = Guid.Empty) Then
                bc.Prop("CategoryID").Value = Nothing
            Else
                bc.Prop("CategoryID").Value = newCategoryID
            End If

            bc.Update(False)
            bc = Nothing

        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(Def.CaptionID, Def.Caption, 0, ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' A row with the given ID exists exactly when the query returns something other than Nothing.
    ''' </summary>
    Private Function ScriptDefinitionExists(ByVal ID As Guid) As Boolean
        Dim query As QueryBuilder = New QueryBuilder(conn)
        query.Select = "ID"
        query.From = "BribeNoSections"
        query.AppendWhereParameter("ID")

        Return conn.Query(query, ID, EDLQueryOptions.NoHistory, Nothing, -1) IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns the stored connection of an existing section, or Nothing when no row matches.
    ''' </summary>
    Private Function ExistingSectionConnection(ByVal ID As Guid) As String
        Dim query As QueryBuilder = New QueryBuilder(conn)
        query.Select = "Connection"
        query.From = "BribeNoSections"
        query.AppendWhereParameter("ID")

        Dim result = conn.Query(query, ID, EDLQueryOptions.NoHistory)
        If (result Is Nothing) Then Return Nothing

        Return result.ToString
    End Function

    Private Function GetEditURL(ByVal ID As Guid) As String
        Dim url As New UrlCreator(env)
        url.Ref = "BribeNoSection.aspx"
        url.Add("BCAction", 1)
        url.Add("ID", ID.ToString)
        Return url.ToString
    End Function

    ''' <summary>
    ''' Adds one row per parsed section: a checkbox, the caption, a marker for existing records, the
    ''' file's connection and a connection drop-down. The drop-down prefers the posted value, then
    ''' the file's connection, and for existing sections whose file connection is not configured,
    ''' the stored one.
    ''' </summary>
    Protected Sub lvConfirm_OnGetData(sender As Object, e As EventArgs)
        If (Me.Definitions Is Nothing OrElse Me.Definitions.Count = 0) Then
            Return
        End If

        Dim EasySectionHelper = New ConnectionStringHelper()
        Dim connection As List(Of ConnectionString) = EasySectionHelper.GetConnections(env)
        Dim selectedConnection As String
        Dim rowNum As Integer = 0

        With lvConfirm
            For Each Section As EasySection In Me.Definitions
                selectedConnection = Request.Form.Item(GetConnectionInputName(Section.ID.ToString))
                If (String.IsNullOrWhiteSpace(selectedConnection)) Then
                    selectedConnection = Section.Connection
                End If

                .RowStart(rowNum)
                ' The checkbox starts checked and carries the ID string that DoImportID matches
                ' later.
                cCheck.RowCellCheck(True, Section.ID.ToString)

                If (ScriptDefinitionExists(Section.ID)) Then

                    ' When nothing was posted and the file's connection is not one of the configured
                    ' connections, the existing record's connection is preselected instead.
                    If String.IsNullOrWhiteSpace(Request.Form.Item(GetConnectionInputName(Section.ID.ToString))) AndAlso connection.Any(Function(x) x.Name = Section.Connection) = False Then
                        selectedConnection = ExistingSectionConnection(Section.ID)
                    End If

                    .RowCellRef(term.String(Section.CaptionID, Section.Caption), GetEditURL(Section.ID))
                    ' The question mark shows that importing will edit an existing record instead
                    ' of adding one; new sections get an empty cell in this column so the columns
                    ' line up.
                    .RowCellCheck(True, Checkmark.QuestionMark)

                Else
                    .RowCellTerm(Section.CaptionID, Section.Caption)
                    .RowCellSpace(1)
                End If

                ' Shows the connection named in the file, which may differ from the one chosen in
                ' the drop-down next to it.
                .RowCell(Section.Connection, , True)
                .RowCell(WriteConnectionDropDown(connection, selectedConnection, Section.ID.ToString))

                .RowEnd()
                rowNum = rowNum + 1
            Next
        End With
    End Sub


End Class
