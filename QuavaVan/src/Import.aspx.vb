' Lets an administrator import verification definitions from an uploaded XML file in three steps:
' select a file, confirm, and import. Page_Load works out the step from two things: whether a file
' was posted, and whether XML text was kept in ViewState on the previous postback.
' HandleFileUpload decodes and deserializes the upload and stores its text in ViewState.
' lvConfirm_OnGetData then renders one row per verification, with a checkbox, a connection
' drop-down and, for N8n actions, an n8n connection drop-down. On the import postback,
' HandleImport deserializes the stored text again, and ImportDefinitions writes each checked
' definition through a business component, reading the drop-downs back by names built from the
' definition ID.
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Linq
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.Serialization

Imports GarlaTor.General
Imports GarlaTor.General.Models
Imports QuavaVan.General
Imports QuavaVan.General.Models
Imports LicenseHelper = QuavaVan.General.LicenseHelper

Imports Exact.Web.UI.Controls

Public Class QuavaVanImport
    Inherits Exact.Web.UI.Page.Base

#Region "PageStates"
    Private PageKeys As New Dictionary(Of String, String)

    ' Lookups
    Private ddTestMessageTypes As Dictionary(Of String, DDTest) = Nothing
    ''' <summary>
    ''' These lookups, with the one above, are keyed by one-letter codes ("M", "E", "S", …).
    ''' Page_Load fills them on every request, and lvConfirm_OnGetData uses them to turn a
    ''' definition's codes into display captions.
    ''' </summary>
    Private ddTestMessageTimings As Dictionary(Of String, DDTest) = Nothing
    Private ddTestActions As Dictionary(Of String, DDTest) = Nothing

    ''' <summary>
    ''' Recomputed on every request in Page_Load. HandleFileUpload and HandleImport may move it back
    ''' a step when validation fails.
    ''' </summary>
    Private CurrentAction As PageActions = PageActions.SelectFile
    ''' <summary>
    ''' Set by HandleFileUpload on the confirm request or by HandleImport on the import request.
    ''' lvConfirm_OnGetData renders nothing while it is Nothing.
    ''' </summary>
    Private Definitions As ExportImport = Nothing
    ''' <summary>
    ''' Decoded XML text carried between postbacks through the ViewState key "XMLFile". A non-blank
    ''' value is what moves the page to the import step.
    ''' </summary>
    Private XMLFile As String
    Private uploadedFile As System.Web.HttpPostedFile = Nothing
#End Region

#Region "PageSetup"
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Steps of the wizard, in the order the user passes through them.
    ''' </summary>
    Private Enum PageActions
        SelectFile
        Confirm
        Import
    End Enum

    ''' <summary>
    ''' Runs before Page_Load, so the license type and security level are set before any page logic.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.Develop
        AppSecurityLevel = 10
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' If we have no Administrator access, redirect to AccessDenied
        If (env.IsAdmin = False) Then
            Me.AccessDenied()
        End If

        Try
            ' Lookups are loaded on every request because the confirm list may be rendered on both
            ' the confirm and the import postback.
            Dim DDQueries = New General.Queries.DDTestQueries(env)
            ddTestMessageTimings = DDQueries.GetMessageTimings
            ddTestMessageTypes = DDQueries.GetMessageTypes
            ddTestActions = DDQueries.GetActions

            ' Holds the XML stored by HandleFileUpload on the previous postback, or Nothing on a
            ' first visit.
            XMLFile = CStr(Me.ViewState("XMLFile"))
            If FileAttachment.PostedFile IsNot Nothing Then
                uploadedFile = FileAttachment.PostedFile
            End If

            ' Stored XML is checked before the upload, so it wins. Three cases: a first visit with
            ' no file gives SelectFile; a post with a file and empty ViewState gives Confirm; the
            ' postback after confirming gives Import, even if a file is posted again.
            If (uploadedFile Is Nothing OrElse uploadedFile.ContentLength = 0) AndAlso _
                String.IsNullOrWhiteSpace(XMLFile) Then
                    CurrentAction = PageActions.SelectFile

            Else
                If Not String.IsNullOrWhiteSpace(XMLFile) Then
                    CurrentAction = PageActions.Import
                ElseIf uploadedFile.ContentLength > 0 Then
                    CurrentAction = PageActions.Confirm
                End If
            End If
            ' InitUI runs before the handlers. When HandleImport returns False, InitUI runs again
            ' with the step HandleImport left behind (Confirm after failed validation, Import
            ' after an exception), so the matching controls are shown.
            InitUI()
            HandleFileUpload()
            If Not HandleImport() Then
                InitUI()
            End If


        Catch ex As Exception
            ' Any exception from the lookups, deserialization or handlers lands here. The message
            ' is shown and the import controls are hidden.
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.ErrorDisplay
            errmsg.Errors.Add(ex.Message)

            btnImport.Visible = False
            crImport.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows the file selector and Display button for the select step, and the confirm list and
    ''' Import button for the confirm step. The import step hides all four, so only the messages
    ''' area remains. The license check reports into errmsg on every call.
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

        LicenseHelper.HasValidLicense(env, errmsg)
    End Sub

    ''' <summary>
    ''' Acts only on the confirm step. Each failure path adds the same message and drops back to
    ''' SelectFile without touching ViewState.
    ''' </summary>
    Private Sub HandleFileUpload()
        ' After select file, read the text file and deseriallize the XML content into ExportImport object.
        If CurrentAction = PageActions.Confirm Then
            If uploadedFile Is Nothing OrElse uploadedFile.ContentLength = 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.ErrorDisplay
                errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))

                CurrentAction = PageActions.SelectFile
                Return
            End If

            Dim stream As Stream = uploadedFile.InputStream
            ' A VB array declared with upper bound ContentLength - 1 holds exactly ContentLength
            ' bytes.
            Dim fileContent(uploadedFile.ContentLength - 1) As Byte
            stream.Read(fileContent, 0, uploadedFile.ContentLength)
            stream.Close()

            ' Decodes as UTF-8 and strips a leading U+FEFF byte order mark, so the text begins
            ' with the XML itself. An upload that is only a mark ends up empty and is treated like
            ' no file.
            Dim fileContentDecoded = New System.Text.UTF8Encoding().GetString(fileContent).TrimStart(ChrW(&HFEFF))
            If fileContentDecoded Is Nothing OrElse fileContentDecoded.ToString.Length = 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.ErrorDisplay
                errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))

                CurrentAction = PageActions.SelectFile
                Return
            End If

            ' Malformed XML makes the serializer throw. That exception is not caught here and
            ' reaches the catch in Page_Load.
            Definitions = GetDefinitionsFromXML(fileContentDecoded)
            If Definitions Is Nothing OrElse Definitions.Verifications Is Nothing OrElse
                Not Definitions.Verifications.Count > 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.ErrorDisplay
                errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))

                CurrentAction = PageActions.SelectFile
                Return
            End If

            ' Assign value
            ViewState.Add("XMLFile", fileContentDecoded)
            ' The text is kept in ViewState so the next postback finds it and moves to Import.
            ' Definitions stays set so the confirm list can render in this request.
            XMLFile = fileContentDecoded
        End If
    End Sub

    ''' <summary>
    ''' Shadows hides any base-class member with the same name. Returns True when this is not the
    ''' import step or the import ran, and False to make Page_Load call InitUI again.
    ''' </summary>
    Private Shadows Function HandleImport() As Boolean
        If CurrentAction <> PageActions.Import Then
            Return True
        End If

        Definitions = GetDefinitionsFromXML(XMLFile)
        ' A Nothing checkbox value means no row was checked, so the page goes back to the confirm
        ' step with Definitions loaded for the list.
        If Definitions Is Nothing OrElse Definitions.Verifications Is Nothing OrElse Definitions.Verifications.Count = 0 OrElse cCheck.Value Is Nothing Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.ErrorDisplay
            errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))

            CurrentAction = PageActions.Confirm
            Return False
        End If

        Try
            ImportDefinitions(Definitions)

            Return True

        Catch ex As Exception
            ' Reset to import page when error occur in OnImport.
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.ErrorDisplay
            errmsg.Errors.Add(ex.Message, True)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deserializes the text into ExportImport. Any verification without a connection gets a fixed
    ''' default name, so the confirm list shows a connection and the drop-down can preselect it.
    ''' </summary>
    Private Function GetDefinitionsFromXML(xml As String) As ExportImport
        Dim ImportedExportImport As ExportImport

        Dim serializer As New XmlSerializer(New ExportImport().GetType())
        Dim stringXml As New StringReader(xml)
        ImportedExportImport = CType(serializer.Deserialize(stringXml), ExportImport)

        stringXml.Close()

        If ImportedExportImport IsNot Nothing AndAlso
            ImportedExportImport.Verifications IsNot Nothing AndAlso
            ImportedExportImport.Verifications.Count > 0 Then
            For Each Verification In ImportedExportImport.Verifications
                If String.IsNullOrEmpty(Verification.Connection) Then
                    Verification.Connection = "Synergy"
                End If
            Next
        End If

        Return ImportedExportImport
    End Function

    ''' <summary>
    ''' cCheck.Value carries the checked rows' values, which lvConfirm_OnGetData writes as the
    ''' definition ID's ToString() text. The same call is used here, so the two strings match. An ID
    ''' that is not found returns False.
    ''' </summary>
    Private Function DoImportID(DefID As Guid) As Boolean
        ' Check if checkbox selected. This applies if we have a mixture of
        ' checkboxes selected for import and not selected
        For Each s In CType(cCheck.Value, System.Collections.IEnumerable)
            If s = DefID.ToString() Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Imports only the checked definitions, each in its own transaction. It then shows either the
    ''' collected errors or a success message with edit links for the imported IDs. It ends by
    ''' clearing the whole session.
    ''' </summary>
    Private Sub ImportDefinitions(ByRef Definitions As ExportImport)
        If Definitions Is Nothing OrElse Definitions.Verifications.Count = 0 Then
            'Nothing to do
            Return
        End If

        Dim list As New List(Of Object)()
        For Each _Definition As Verification In Definitions.Verifications
            If DoImportID(_Definition.ID) = False Then
                Continue For
            End If

            ' One transaction per definition: a failure rolls back only that definition, and the
            ' loop goes on with the next one.
            Dim dbTran = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
            Try
                ' With given category information, create new category if it's not exist
                If _Definition.CategoryID <> Guid.Empty Then
                    Try
                        If Definitions.Categories IsNot Nothing AndAlso Definitions.Categories.Any(Function(x) x.ID = _Definition.CategoryID) Then
                            Dim cat = Definitions.Categories.SingleOrDefault(Function(x) x.ID = _Definition.CategoryID)
                            _Definition.CategoryID = GarlaTor.General.Queries.CategoriesImport.EnsureCategory(env, cat.ID, cat.Description)
                        Else
                            _Definition.CategoryID = Guid.Empty
                        End If
                        ' Ignore category handling logic
                    Catch e As Exception
                        _Definition.CategoryID = Guid.Empty
                    End Try
                End If

                ImportOneDefinition(_Definition)

                ' The IDs collected here decide which definitions get an edit link in the success
                ' message.
                list.Add(_Definition.ID)

                dbTran.Commit()
            Catch ex As Exception
                dbTran.Rollback()

                ' The entry is HTML: the description and message are encoded and joined with a
                ' line break, and the True flag goes with markup entries throughout this page.
                errmsg.Errors.Add(System.Web.HttpUtility.HtmlEncode(_Definition.Description) + ":<br />" + System.Web.HttpUtility.HtmlEncode(ex.Message), True)
            End Try
        Next

        ' Count includes every errmsg entry made during this request, not only this loop's, so any
        ' earlier entry also suppresses the success list.
        If errmsg.Errors.Count > 0 Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.ErrorDisplay
        Else
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Info
            errmsg.Errors.Add(term.String(36782, "All data imported successfully"))

            ' Links follow the file's order, limited to the IDs recorded in the list.
            For Each Verification As Verification In Definitions.Verifications
                If list.Contains(Verification.ID) Then
                    errmsg.Errors.Add($"<a href=""{GetEditURL(Verification.ID)}"">{System.Web.HttpUtility.HtmlEncode(Verification.Description)}</a>", True)
                End If
            Next
        End If

        Try
            ' Clears every session value for the user. Any exception from this is ignored.
            Me.Session.Clear()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The connection must come from the posted drop-down. A definition whose ID already exists is
    ''' edited; otherwise a new record is added with the file's ID, so importing again updates the
    ''' same record. Any failure is rethrown with the description as a prefix.
    ''' </summary>
    Private Sub ImportOneDefinition(ByRef Def As Models.Verification)
        Try
            Dim succeed = False

            ' Check if we have user select connection
            Dim SelectedConnection = Me.Request.Form(Me.GetConnectionInputName(Def.ID.ToString()))
            If Not String.IsNullOrWhiteSpace(SelectedConnection) Then
                Def.Connection = SelectedConnection
            Else
                Throw New Exception(String.Format("{0} - {1}", Def.Description, term.ConstructTerm(20005, "Missing", 27055, ":Connection")))
            End If

            Dim bcDef = New Exact.Repository.BusinessComponent(env, "QuavaVanVerifications")

            ' succeed is True only for a new record and is passed on as IsNew, which decides
            ' whether the uniqueness check excludes this record's own ID.
            Dim exists = VerifiyDefinitionExists(Def.ID)
            If Not exists Then
                bcDef.AddNew()

                bcDef.Prop("ID").Value = Def.ID

                succeed = True
            Else
                bcDef.Edit(Def.ID)
            End If

            bcDef.Prop("Description").Value = GetUniqueDescriptionForVerification(Def.Description, Def.ID, succeed)
            bcDef.Prop("Remarks").Value = Def.Remarks

            ' With an empty category the property is not assigned, so an edited record keeps the
            ' category it had.
            If Def.CategoryID <> Guid.Empty Then
                bcDef.Prop("CategoryID").Value = Def.CategoryID
            End If

            bcDef.Prop("PageID").Value = Def.PageID

            bcDef.Prop("Active").Value = Def.Active
            bcDef.Prop("SortOrder").Value = Def.SortOrder
            bcDef.Prop("Connection").Value = Def.Connection
            bcDef.Prop("Criteria").Value = Def.Criteria
            bcDef.Prop("Message").Value = Def.Message


            ' The same one-letter codes as in lvConfirm_OnGetData. An unmapped value throws, which
            ' rolls back this definition in ImportDefinitions.
            If Def.MessageType = Models.Verification.Types.Error Then
                bcDef.Prop("MessageType").Value = "E"

            ElseIf Def.MessageType = Models.Verification.Types.Information Then
                bcDef.Prop("MessageType").Value = "I"

            ElseIf Def.MessageType = Models.Verification.Types.PopUp Then
                bcDef.Prop("MessageType").Value = "P"

            Else
                Throw New NotImplementedException($"Not implemented: message type {Def.MessageType}")
            End If


            If Def.MessageTiming = Models.Verification.Timings.AfterSave Then
                bcDef.Prop("MessageTiming").Value = "S"

            ElseIf Def.MessageTiming = Models.Verification.Timings.Display Then
                    bcDef.Prop("MessageTiming").Value = "D"

            Else
                Throw New NotImplementedException($"Not implemented: message timing {Def.MessageTiming}")
            End If


            If Def.MessageFormat = Models.Verification.Formats.Text Then
                bcDef.Prop("MessageFormat").Value = "T"

            ElseIf Def.MessageFormat = Models.Verification.Formats.Html Then
                bcDef.Prop("MessageFormat").Value = "H"

            Else
                Throw New NotImplementedException($"Not implemented: message format {Def.MessageFormat}")
            End If

            ' Message and AccessDenied do not assign ActionData, so an edited record keeps its
            ' stored value. ExecuteTable also stores its table serialized as XML. N8n stores
            ' ActionData rewritten with the selected n8n connection.
            If Def.Action = Models.Verification.Actions.Message Then
                bcDef.Prop("Action").Value = "M"
            ElseIf Def.Action = Models.Verification.Actions.Orbis Then
                bcDef.Prop("Action").Value = "O"
                bcDef.Prop("ActionData").Value = Def.ActionData
            ElseIf Def.Action = Models.Verification.Actions.StoredProcedure Then
                bcDef.Prop("Action").Value = "S"
                bcDef.Prop("ActionData").Value = Def.ActionData
            ElseIf Def.Action = Models.Verification.Actions.ExecuteTable Then
                bcDef.Prop("Action").Value = "T"
                bcDef.Prop("ActionData").Value = Def.ActionData
                bcDef.Prop("ExecuteTable").Value = Serializers.Object2Xml(Def.ExecuteTable, True)
            ElseIf Def.Action = Models.Verification.Actions.AccessDenied Then
                bcDef.Prop("Action").Value = "A"
            ElseIf Def.Action = Models.Verification.Actions.EasyWordMerge Then
                bcDef.Prop("Action").Value = "W"
                bcDef.Prop("ActionData").Value = Def.ActionData
            ElseIf Def.Action = Models.Verification.Actions.N8n Then
                bcDef.Prop("Action").Value = "N"
                bcDef.Prop("ActionData").Value = ActionDataWithSelectedN8nConnection(Def)
            Else
                Throw New NotImplementedException($"Not implemented: message type {Def.Action}")
            End If

            bcDef.Update()

            bcDef = Nothing

        Catch ex As Exception
            Throw New Exception(Def.Description + ":" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends " (n)" until no other verification has the description. For example, if "Check
    ''' stock" is taken, the result is "Check stock (1)", then "(2)", and so on. Results are kept to
    ''' 255 characters by cutting the base text. For example, a 254-character name with i = 1 gives
    ''' 258 characters, so the name is cut by 3 to give exactly 255.
    ''' </summary>
    Private Function GetUniqueDescriptionForVerification(current As String, ID As Guid, IsNew As Boolean) As String
        Dim result = current
        Dim Params = New List(Of Object)

        Params.Add(result)

        Dim Query = "select 1 from QuavaVanVerifications where Description = @P1"
        ' For an existing record its own row is excluded, so keeping its current name does not
        ' count as a clash.
        If Not IsNew Then
            Query = Query + " and ID <> @P2"
            Params.Add(ID)
        End If

        Dim i = 0
        ' A non-Nothing result is treated as a clash, and the loop tries the next number.
        While conn.QueryUnsecure(Query, Params.ToArray(), Exact.Data.EDLQueryOptions.NoLock, Nothing, -1) IsNot Nothing
            i = i + 1

            result = String.Format("{0} ({1})", current, i)

            If result.Length > 255 Then
                result = String.Format("{0} ({1})", current.Substring(0, current.Length - (result.Length - 255)), i)
            End If

            ' Only the description parameter changes between attempts; the ID parameter stays in
            ' place.
            Params(0) = result
        End While

        Return result
    End Function

    ''' <summary>
    ''' Binds the ID as the first query parameter and reports whether the query returned anything.
    ''' Both the import and the confirm list use it to tell new records from existing ones.
    ''' </summary>
    Private Function VerifiyDefinitionExists(ID As Guid) As Boolean
        Dim qb = New Exact.Data.QueryBuilder(conn)
        qb.Select = "ID"
        qb.From = "QuavaVanVerifications"
        qb.AppendWhereParameter("ID", 1)

        Return (conn.Query(qb, ID, Exact.Data.EDLQueryOptions.NoLock, Nothing, -1) IsNot Nothing)
    End Function

    ''' <summary>
    ''' Builds a link to the verification edit page in edit mode for the given ID.
    ''' </summary>
    Private Function GetEditURL(ID As Guid) As String
        Dim url = New Exact.Core.UrlCreator(env)

        url.Ref = "QuavaVanVerification.aspx"
        url.Add("BCAction", Exact.Web.UI.Page.Base.Constants.BCActions.Edit)
        url.Add("ID", ID.ToString())

        Return url.ToString()
    End Function
#End Region

#Region "Formatting"

    ''' <summary>
    ''' Data callback for the confirm list. It renders only when Definitions is set in this request.
    ''' A connection posted by the user is preferred over the one in the file, so the choice
    ''' survives a re-render after failed validation.
    ''' </summary>
    Protected Sub lvConfirm_OnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        If (Definitions Is Nothing OrElse Definitions.Verifications Is Nothing OrElse
            Definitions.Verifications.Count = 0) Then
            Return
        End If

        Dim ConnectionString As String
        Dim ConnectionStringHelper As New ConnectionStringHelper
        Dim ConnectionStrings = ConnectionStringHelper.GetConnections(env)

        ' Consolidate the list view objects
        Dim CurRow As Integer = 0

        With lvConfirm
            For Each _Def As Verification In Definitions.Verifications
                ConnectionString = Me.Request.Form(Me.GetConnectionInputName(_Def.ID.ToString()))
                If String.IsNullOrWhiteSpace(ConnectionString) Then
                    ConnectionString = _Def.Connection
                End If

                ' Assign value if necessary
                If String.IsNullOrWhiteSpace(_Def.Action_Value) Then
                    If _Def.Action = Models.Verification.Actions.Message Then
                        _Def.Action_Value = "M"
                    ElseIf _Def.Action = Models.Verification.Actions.Orbis Then
                        _Def.Action_Value = "O"
                    ElseIf _Def.Action = Models.Verification.Actions.StoredProcedure Then
                        _Def.Action_Value = "S"
                    ElseIf _Def.Action = Models.Verification.Actions.ExecuteTable Then
                        _Def.Action_Value = "T"
                    ElseIf _Def.Action = Models.Verification.Actions.AccessDenied Then
                        _Def.Action_Value = "A"
                    ElseIf _Def.Action = Models.Verification.Actions.EasyWordMerge Then
                        _Def.Action_Value = "W"
                    ElseIf _Def.Action = Models.Verification.Actions.N8n Then
                        _Def.Action_Value = "N"
                    Else
                        Throw New NotImplementedException($"Not implemented: action {_Def.Action}")
                    End If
                End If

                If String.IsNullOrWhiteSpace(_Def.MessageType_Value) Then
                    If _Def.MessageType = Models.Verification.Types.Error Then
                        _Def.MessageType_Value = "E"
                    ElseIf _Def.MessageType = Models.Verification.Types.Information Then
                        _Def.MessageType_Value = "I"
                    ElseIf _Def.MessageType = Models.Verification.Types.PopUp Then
                        _Def.MessageType_Value = "P"
                    Else
                        Throw New NotImplementedException()
                    End If
                End If

                If String.IsNullOrWhiteSpace(_Def.MessageTiming_Value) Then
                    If _Def.MessageTiming = Models.Verification.Timings.AfterSave Then
                        _Def.MessageTiming_Value = "S"
                    ElseIf _Def.MessageTiming = Models.Verification.Timings.Display Then
                        _Def.MessageTiming_Value = "D"
                    Else
                        Throw New NotImplementedException()
                    End If
                End If

                ' Cells in order: checkbox, description (a link when the record exists), action,
                ' message type, timing, existing-record checkmark, file connection, connection
                ' drop-down, and the n8n drop-down or a blank cell.
                .RowStart(CurRow)

                ' The checkbox value is the ID text that DoImportID compares against on the import
                ' postback.
                cCheck.RowCellCheck(True, _Def.ID.ToString)
                Dim exists = VerifiyDefinitionExists(_Def.ID)
                If exists Then
                    .RowCell(_Def.Description, GetEditURL(_Def.ID), True)
                Else
                    .RowCell(_Def.Description, "", True)
                End If

                .RowCell(ddTestActions(_Def.Action_Value).Caption, "", True)
                .RowCell(ddTestMessageTypes(_Def.MessageType_Value).Caption, "", True)
                .RowCell(ddTestMessageTimings(_Def.MessageTiming_Value).Caption, "", True)

                ' Only show overwrite checkbox if a file with the same name exists.
                .RowCellCheck(exists, Checkmark.Checked, "")

                .RowCell(_Def.Connection, "", True)
                .RowCell(
                    Me.WriteConnectionDropDown(ConnectionStrings, ConnectionString, _Def.ID.ToString()),
                    "", False)

                If _Def.Action = Models.Verification.Actions.N8n Then
                    .RowCell(
                        Me.WriteN8nConnectionDropDown(Me.GetN8nConnectionFromDefinition(_Def), _Def.ID.ToString()),
                        "", False)
                Else
                    .RowCellSpace()
                End If

                .RowEnd()

                CurRow = CurRow + 1
            Next
        End With

    End Sub

    ''' <summary>
    ''' Strips optional braces and the hyphens. For example, "aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee"
    ''' becomes "UseN8naaaaaaaabbbbccccddddeeeeeeeeeeee". The same name is used for rendering and
    ''' for reading the form back.
    ''' </summary>
    Private Function GetN8nConnectionInputName(importID As String) As String
        If importID.StartsWith("{") Then
            importID = importID.Substring(1, importID.Length - 2)
        End If

        importID = importID.Replace("-", "")

        Return String.Format("UseN8n{0}", importID)
    End Function

    ''' <summary>
    ''' The first option has an empty value, so leaving it selected makes
    ''' ActionDataWithSelectedN8nConnection throw on import. Preselection compares names
    ''' case-insensitively.
    ''' </summary>
    Private Function WriteN8nConnectionDropDown(selectedItem As String, importID As String) As String
        Dim ID = Me.GetN8nConnectionInputName(importID)
        Dim html As String = String.Format("<select name=""{0}"" id=""{1}"" class=""saveHistory"" style=""width:;vertical-align:middle;"">",
            ID, ID)

        html = html + String.Format("<option value="""">-- {0} -- </option>", term.String(35708, "Please select"))
        For Each item In QuavaVan.General.N8nConnectionHelper.GetN8nConnections(env)
            Dim opt As String = String.Format("<option value=""{0}""", item.Name)

            If String.Compare(item.Name, selectedItem, True) = 0 Then
                opt += " selected=""selected"""
            End If

            opt += String.Format(">{0}</option>", item.Name)

            html += opt
        Next

        html += "</select>"


        Return html
    End Function

    ''' <summary>
    ''' Requires a posted n8n connection and ActionData that deserializes. It replaces only
    ''' ConnectionName and serializes the rest back to XML.
    ''' </summary>
    Private Function ActionDataWithSelectedN8nConnection(ByRef Def As Verification) As String
        Dim SelectedConnection = Me.Request.Form(Me.GetN8nConnectionInputName(Def.ID.ToString()))
        If String.IsNullOrWhiteSpace(SelectedConnection) Then
            Throw New Exception(String.Format("{0} - {1}", Def.Description, term.ConstructTerm(20005, "Missing", 0, ":n8n", 27055, "-Connection")))
        End If

        Dim ActionData = Serializers.Xml2Object(Of ActionData)(Def.ActionData)
        If ActionData Is Nothing Then
            Throw New Exception(String.Format("{0} - {1}", Def.Description, term.ConstructTerm(20005, "Missing", 10221, ":Action", 8515, "-Data")))
        End If

        ActionData.ConnectionName = SelectedConnection

        Return Serializers.Object2Xml(ActionData, True)
    End Function

    ''' <summary>
    ''' Returns an empty string for non-N8n actions, blank ActionData, or ActionData that fails to
    ''' deserialize, so the drop-down then preselects "Please select".
    ''' </summary>
    Private Function GetN8nConnectionFromDefinition(ByRef Def As Verification) As String
        If Def.Action <> Models.Verification.Actions.N8n OrElse
            String.IsNullOrWhiteSpace(Def.ActionData) Then
            Return ""
        End If

        Try
            Dim ActionData = Serializers.Xml2Object(Of Models.ActionData)(Def.ActionData)
            If ActionData Is Nothing Then
                Return ""
            End If

            Return ActionData.ConnectionName

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same shape as GetN8nConnectionInputName with the prefix "UseConn". ImportOneDefinition and
    ''' lvConfirm_OnGetData must both build the name here to find the same form field.
    ''' </summary>
    Private Function GetConnectionInputName(importID As String) As String
        If importID.StartsWith("{") Then
            importID = importID.Substring(1, importID.Length - 2)
        End If

        importID = importID.Replace("-", "")

        Return String.Format("UseConn{0}", importID)
    End Function


    ''' <summary>
    ''' The connection list comes from ConnectionStringHelper in lvConfirm_OnGetData. An empty first
    ''' option means no selection, which ImportOneDefinition rejects. The selected item is matched
    ''' case-insensitively.
    ''' </summary>
    Private Function WriteConnectionDropDown(ByRef connection As List(Of ConnectionString),
        selectedItem As String, importID As String) As String
        Dim ID = Me.GetConnectionInputName(importID)
        Dim html As String = String.Format("<select name=""{0}"" id=""{1}"" class=""saveHistory"" style=""width:;vertical-align:middle;"">",
            ID, ID)

        html += String.Format("<option value="""">-- {0} -- </option>", term.String(35708, "Please select"))
        For Each item In connection
            Dim opt = String.Format("<option value=""{0}""", item.Name)

            If String.Compare(item.Name, selectedItem, True) = 0 Then
                opt += " selected=""selected"""
            End If

            opt += String.Format(">{0}</option>", item.Name)

            html += opt
        Next

        html += "</select>"


        Return html
    End Function

#End Region

End Class
