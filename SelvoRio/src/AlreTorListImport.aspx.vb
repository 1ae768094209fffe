' Imports request definitions from an uploaded XML file over three postback steps: pick a file,
' confirm which definitions to write, then write them. Page_Load chooses the step from the posted
' file and from the XML kept in ViewState, then runs InitUI, HandleFileUpload and HandleImport in
' that order. The upload step deserializes the file into RequestInformation objects and keeps the
' raw XML in ViewState. The confirm list shows one checked row and one connection dropdown per
' definition. On the import postback the XML is parsed again, and each checked definition is
' written through business components with its parameter XML, bulk actions and totals, then
' optionally moved through the approval statuses.
Imports Exact.Web.UI.Controls
Imports Exact.Core
Imports Exact.Data
Imports Exact.Repository
Imports Exact.Web.Standard
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.IO
Imports GarlaTor.General
Imports SelvoRio.General
Imports GarlaTor.General.Models
Imports GarlaTor.General.Queries
Imports SelvoRio.General.BulkActionWorker
Imports SelvoRio.General.TotalsWorker

Public Class AlreTorListImport
    Inherits Exact.Web.UI.Page.Base

    Private PageKeys As New Dictionary(Of String, String)
    ''' <summary>
    ''' Filled by ImportDefinitions with the current short date and time in parentheses.
    ''' </summary>
    Private titlesuffix As String = ""
    ''' <summary>
    ''' Lines added below the success links after an import, after an empty separator entry.
    ''' </summary>
    Private ByteColumnInfo As New List(Of String)
    ''' <summary>
    ''' Step for the current request; Page_Load overwrites it, and the handlers move it back to
    ''' SelectFile or Confirm when their input is unusable.
    ''' </summary>
    Private CurrentAction As PageActions = PageActions.SelectFile
    ''' <summary>
    ''' Definitions parsed in this request, either from the upload or from the ViewState XML;
    ''' lvConfirm_OnGetData builds rows only when this holds at least one item.
    ''' </summary>
    Private Definitions As List(Of RequestInformation) = Nothing
    ''' <summary>
    ''' Raw XML carried between postbacks under the ViewState key XMLFile; a non-blank value means
    ''' the Import step.
    ''' </summary>
    Private XMLFile As String
    Private uploadedFile As System.Web.HttpPostedFile = Nothing

#Region "Page actions"

    ''' <summary>
    ''' Steps of the import in the order the user passes through them.
    ''' </summary>
    Private Enum PageActions As Integer
        SelectFile
        Confirm
        Import
    End Enum

#End Region


    ''' <summary>
    ''' Page-level settings of the base class are assigned in Init, ahead of Page_Load.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Common.UserLicenseType.Enterprise
        AppSecurityLevel = 10
        IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only administrators may import, and the application setting AlreTorListRequestType must
        ' hold zero or more; the same setting is the Type given to new requests in
        ' WriteDefinition.
        If Not env.IsAdmin Then AccessDenied()
        If env.Setting(SettingType.Application, "AlreTorListRequestType", -1) < 0 Then
            Response.Redirect("SelvoRioettings.aspx", True)
        End If

        Try
            ' ViewState holds the XML only after a successful upload step, so it is empty on the
            ' first visit.
            XMLFile = ViewState("XMLFile")
            If FileAttachment.PostedFile IsNot Nothing Then uploadedFile = FileAttachment.PostedFile
            ' Stored XML wins over a newly posted file: with both present the step is Import, not
            ' Confirm. With neither, or with a zero-length file and no XML, the step is
            ' SelectFile.
            If (uploadedFile Is Nothing OrElse uploadedFile.ContentLength = 0) AndAlso String.IsNullOrWhiteSpace(XMLFile) Then
                CurrentAction = PageActions.SelectFile
            ElseIf Not String.IsNullOrWhiteSpace(XMLFile) Then
                CurrentAction = PageActions.Import
            ElseIf uploadedFile.ContentLength > 0 Then
                CurrentAction = PageActions.Confirm
            End If
            ' InitUI applies the step chosen above; the second call, made when HandleImport
            ' returns False, redraws the controls for the step HandleImport left behind, such as
            ' Confirm when nothing was checked.
            InitUI()
            HandleFileUpload()
            If Not HandleImport() Then
                InitUI()
            End If
        Catch ex As Exception
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.BCErrorMode
            errmsg.Errors.Add(ex.Message)
            btnImport.Visible = False
            crImport.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows the file selector in SelectFile, and the approve option, confirm list and import
    ''' button in Confirm. In Import it hides all of them, so only the messages remain.
    ''' </summary>
    Private Sub InitUI()
        If CurrentAction = PageActions.SelectFile Then
            csImport.Visible = True
            csApprove.Visible = False
            clvConfirm.Visible = False
            btnDisplay.Visible = True
            btnImport.Visible = False
        ElseIf CurrentAction = PageActions.Confirm Then
            csImport.Visible = False
            csApprove.Visible = True
            clvConfirm.Visible = True
            btnDisplay.Visible = False
            btnImport.Visible = True
        Else
            csImport.Visible = False
            csApprove.Visible = False
            clvConfirm.Visible = False
            btnDisplay.Visible = False
            btnImport.Visible = False
        End If
        ' License errors go to the same message control on every call.
        Settings.ShowLicenseErrors(env, errmsg)
    End Sub

    ''' <summary>
    ''' Acts only in the Confirm step. Each of its three failure checks sends the user back to
    ''' SelectFile with the same message.
    ''' </summary>
    Private Sub HandleFileUpload()
        If CurrentAction = PageActions.Confirm Then
            If uploadedFile Is Nothing OrElse uploadedFile.ContentLength = 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.BCErrorMode
                errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
                CurrentAction = PageActions.SelectFile
                Return
            End If

            'get data from the file (XML)
            Dim stream As Stream = uploadedFile.InputStream
            ' VB array declarations take the last index, so a bound of ContentLength minus one
            ' gives exactly ContentLength bytes.
            Dim FileSource(uploadedFile.ContentLength - 1) As Byte
            stream.Read(FileSource, 0, uploadedFile.ContentLength)
            stream.Close()

            Dim Utf As System.Text.UTF8Encoding = New System.Text.UTF8Encoding
            ' UTF8Encoding.GetString keeps a byte order mark as the character U+FEFF, which would
            ' come before the XML declaration, so it is trimmed before deserializing.
            Dim myStr As String = Utf.GetString(FileSource).TrimStart(ChrW(&HFEFF))

            If myStr Is Nothing OrElse myStr.ToString.Length = 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.BCErrorMode
                errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
                CurrentAction = PageActions.SelectFile
                Return
            End If

            ' Parsing here checks the file and also fills Definitions, which lvConfirm_OnGetData
            ' reads to build the confirm rows.
            Definitions = GetDefinitionsFromXML(myStr)
            If Definitions Is Nothing OrElse Definitions.Count = 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.BCErrorMode
                errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
                CurrentAction = PageActions.SelectFile
                Return
            End If

            ' Only a file that yields at least one definition is kept, and keeping it is what
            ' makes the next postback take the Import step.
            ViewState.Add("XMLFile", myStr)
            XMLFile = myStr
        End If
    End Sub

    ''' <summary>
    ''' Returns True outside the Import step and after ImportDefinitions runs; False makes Page_Load
    ''' call InitUI again.
    ''' </summary>
    Private Function HandleImport() As Boolean
        If CurrentAction <> PageActions.Import Then Return True
        ' The definitions are parsed again from the ViewState XML because objects from the upload
        ' postback do not outlive that request. A parse exception here is not caught locally and
        ' reaches Page_Load.
        Definitions = GetDefinitionsFromXML(XMLFile)
        ' A Nothing cCheck.Value is treated like an empty selection and returns the user to
        ' Confirm, with Definitions still loaded for the list.
        If Definitions Is Nothing OrElse Definitions.Count = 0 OrElse cCheck.Value Is Nothing Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.BCErrorMode
            errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
            CurrentAction = PageActions.Confirm
            Return False
        End If

        'import the data
        Try
            ImportDefinitions(Definitions)
            Return True
        Catch ex As Exception
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.BCErrorMode
            errmsg.Errors.Add(ex.Message, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deserializes a list of RequestInformation with XmlSerializer. Invalid XML throws rather than
    ''' returning Nothing, and a root with no items yields a list with zero entries.
    ''' </summary>
    Private Function GetDefinitionsFromXML(xml As String) As List(Of RequestInformation)
        Dim Def As New List(Of RequestInformation)
        Dim serializer As XmlSerializer = New XmlSerializer(Def.GetType())
        Dim s As New StringReader(xml)

        Def = DirectCast(serializer.Deserialize(s), List(Of RequestInformation))
        s.Close()

        Return Def
    End Function

    ''' <summary>
    ''' Returns True when DefID equals any value in cCheck.Value, which holds the IDs of the rows
    ''' left checked in the confirm list; the loop stops at the first match.
    ''' </summary>
    Private Function DoImportID(DefID As Object) As Boolean
        For Each i In cCheck.Value
            If i = DefID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each checked definition is committed or rolled back in its own transaction, so a failing
    ''' definition is reported while the loop goes on with the rest.
    ''' </summary>
    Private Sub ImportDefinitions(ByRef Definitions As List(Of RequestInformation))
        If Definitions Is Nothing OrElse Definitions.Count = 0 Then Return

        titlesuffix = String.Format(" ({0} {1})", env.FormatDateTime(Date.Now, Common.DateTimeFormat.ShortDate), env.FormatDateTime(Date.Now, Common.DateTimeFormat.ShortTime))

        ' IDs are recorded after WriteDefinition, so they hold the ID read back from the saved
        ' request.
        Dim ImportedOK As New List(Of Object)

        For Each Def As RequestInformation In Definitions
            If DoImportID(Def.ID) Then
                Dim tr As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
                Try
                    ' The dropdown built in lvConfirm_OnGetData posts under this same name, so
                    ' both sides must use GetConnectionInputName. An empty choice keeps the
                    ' connection from the file.
                    Dim strUserCon As String = Page.Request.Form(GetConnectionInputName(Def.ID))
                    If Not String.IsNullOrWhiteSpace(strUserCon) Then
                        Def.ConnectionStringName = strUserCon
                    End If
                    WriteDefinition(Def)
                    ImportedOK.Add(Def.ID)
                    ' Commit comes only after WriteDefinition and its bulk action, totals and
                    ' approval writes all succeed.
                    tr.Commit()
                Catch ex As Exception
                    tr.Rollback()
                    ' The message for a failing definition starts with its description.
                    errmsg.Errors.Add(term.String(0, Def.Description) + ":<br />" + ex.Message, True)
                End Try
            End If
        Next

        ' The count covers every entry in errmsg, not only those from this loop, so any earlier
        ' entry also suppresses the success message and links.
        If errmsg.Errors.Count > 0 Then
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.BCErrorMode
            Return
        Else
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.BCInformationMode
            errmsg.Errors.Add(term.String(36782, "All data imported successfully"))
            For Each Def As RequestInformation In Definitions
                ' Links use the ID and HumanID read back in WriteDefinition and follow the order
                ' of the file.
                If ImportedOK.Contains(Def.ID) Then errmsg.Errors.Add($"<a href=""{GetEditURL(Def.ID)}"">{Tools.FormatHumanID(Def.HID)} - {Def.Description}</a>", True)
            Next
            If ByteColumnInfo IsNot Nothing AndAlso ByteColumnInfo.Count > 0 Then
                errmsg.Errors.Add("")
                For Each s As String In ByteColumnInfo
                    errmsg.Errors.Add(s)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates or updates one request record for Def, then replaces its parameter XML, bulk actions
    ''' and totals. Def is updated in place with the stored ID and HumanID. Failures are rethrown
    ''' with the description as prefix.
    ''' </summary>
    Private Sub WriteDefinition(ByRef Def As RequestInformation)
        Dim bc As New BusinessComponent(env, "Request")

        ' The parameters layout allows one or two columns; for example 0 becomes 1 and 3 becomes
        ' 2.
        If Def.ParametersNumberOfColumns < 1 Then Def.ParametersNumberOfColumns = 1
        If Def.ParametersNumberOfColumns > 2 Then Def.ParametersNumberOfColumns = 2

        Try
            With bc
                'new definition
                If Not RequestExists(Def.ID) Then
                    ' A new record gets its Type from the setting Page_Load checks and keeps the
                    ' ID from the file. It gets an employee only when that employee exists.
                    .AddNew("Type", env.Setting(SettingType.Application, "AlreTorListRequestType", -1))
                    .Prop("ID").Value = Def.ID
                    If EmployeeExists(Def.EmpID) Then
                        .Prop("EmployeeID").Value = Def.EmpID
                    End If
                Else
                    ' An existing record is opened with an update lock. Fields set below only
                    ' under a condition keep their stored values when the condition fails.
                    .Edit(Def.ID, ERLockMode.Update, EREditOptions.None)
                End If

                'save the information
                .Prop("Description").Value = Def.Description
                ' Project and role links are written only when they resolve to existing rows, so
                ' references unknown in this database are dropped.
                If ProjectExists(Def.ProjectNr) Then .Prop("ProjectNumber").Value = Def.ProjectNr
                If RoleExists(Def.RoleID) Then .Prop("FreeTextField_01").Value = Def.RoleID
                .Prop("SecurityLevel").Value = Def.SecurityLevel
                .Prop("RequestComments").Value = Def.SQLQuery
                .Prop("FreeTextField_03").Value = Def.ConnectionStringName
                .Prop("FreeBoolField_02").Value = Def.OpenLinkIfOneRecordResult
                .Prop("FreeBoolField_03").Value = Def.AllowPaging
                .Prop("FreeIntField_03").Value = Def.RecordsPerPage
                ' These two options are stored as integers, 1 for True and 0 for False.
                .Prop("FreeIntField_01").Value = If(Def.ShowColumnHeaders, 1, 0)
                .Prop("FreeIntField_02").Value = If(Def.RefreshAfterPopup, 1, 0)
                .Prop("FreeIntField_04").Value = Def.ParametersNumberOfColumns
                If Def.ParametersShowSectionTitle Then
                    .Prop("FreeTextField_10").Value = "Y"
                Else
                    .Prop("FreeTextField_10").Value = "N"
                End If
                .Prop("FreeBoolField_04").Value = Def.ShowRecordCount
                .Prop("FreeTextField_04").Value = Def.RecordCountLabel
                ' Direction becomes JA or JD only when sorting is allowed, and the column is
                ' written only when above zero; otherwise both fields stay untouched.
                If Def.AllowSorting Then
                    If Def.DefaultSortDirection = RequestInformation.SortDirections.ASC Then
                        .Prop("FreeTextField_05").Value = "JA"
                    Else
                        .Prop("FreeTextField_05").Value = "JD"
                    End If
                    If Def.DefaultSortColumn > 0 Then
                        .Prop("FreeIntField_05").Value = Def.DefaultSortColumn
                    End If
                End If
                ' An empty custom title leaves the stored title untouched.
                If Def.CustomPageTitle <> "" Then .Prop("FreeTextField_06").Value = Def.CustomPageTitle
                ' Y and N clear the custom message, while C stores NoDataFoundMessage. A value
                ' outside these three leaves both fields untouched.
                If Def.ShowNoDataFound = RequestInformation.NoDataFound.Yes Then
                    .Prop("FreeTextField_07").Value = "Y"
                    .Prop("FreeTextField_08").Value = ""
                ElseIf Def.ShowNoDataFound = RequestInformation.NoDataFound.No Then
                    .Prop("FreeTextField_07").Value = "N"
                    .Prop("FreeTextField_08").Value = ""
                ElseIf Def.ShowNoDataFound = RequestInformation.NoDataFound.Custom Then
                    .Prop("FreeTextField_07").Value = "C"
                    .Prop("FreeTextField_08").Value = Def.NoDataFoundMessage
                End If
                .Prop("FreeBoolField_05").Value = Def.ShowNoDataFoundInResultList
                .Prop("FreeBoolField_01").Value = Def.AllowBulkActions
                ' Maps No, AboveEasyList and Button to 0, 1 and 2; any other value falls back to
                ' 0.
                If Def.AskParameter = RequestInformation.AskParameters.No Then
                    .Prop("FreeTextField_09").Value = "0"
                ElseIf Def.AskParameter = RequestInformation.AskParameters.AboveEasyList Then
                    .Prop("FreeTextField_09").Value = "1"
                ElseIf Def.AskParameter = RequestInformation.AskParameters.Button Then
                    .Prop("FreeTextField_09").Value = "2"
                Else
                    .Prop("FreeTextField_09").Value = "0"
                End If

                Dim catID As Guid
                ' Guid.Empty from EnsureCategory clears the category field instead of storing an
                ' empty GUID string.
                catID = CategoriesImport.EnsureCategory(env, Def.CategoryID, Def.CategoryDescription)
                If catID = Guid.Empty Then
                    .Prop("FreeTextField_11").Value = Nothing
                Else
                    .Prop("FreeTextField_11").Value = catID.ToString
                End If

                If Not String.IsNullOrWhiteSpace(Def.Parameters_XMLData) Then
                    .Prop("LineID").Value = Def.ID
                End If

                .Update()

                ' Reading back after Update gives the ID and HumanID as stored, which the XMLData
                ' rows, bulk actions, totals and success links then use.
                Def.ID = bc.Prop("ID").Value
                Def.HID = bc.Prop("HumanID").Value

                ' Parameter XML is replaced, not merged: the XMLData row with this ID is deleted,
                ' then inserted again with fresh creation and modification stamps for the current
                ' resource.
                If Not String.IsNullOrWhiteSpace(Def.Parameters_XMLData) Then
                    'remove existing record
                    Dim del As New DeleteBuilder(conn)
                    del.Table = "XMLData"
                    del.AppendWhereParameter("ID")
                    conn.Exec(del, Def.ID)

                    'insert new XMLData record
                    Dim insert As New InsertBuilder(conn)
                    insert.Table = "XMLData"
                    insert.AppendField("ID", Def.ID)
                    insert.AppendField("Data", Def.Parameters_XMLData)
                    insert.AppendField("Syscreated", Date.Now)
                    insert.AppendField("Syscreator", env.ResourceID)
                    insert.AppendField("Sysmodified", Date.Now)
                    insert.AppendField("Sysmodifier", env.ResourceID)
                    conn.Exec(insert)
                End If
            End With

            'Import the bulk actions
            ImportBulkActions(Def)
            ' Totals follow the bulk actions; a failure in either is wrapped with the definition's
            ' description by the Catch below.
            ImportTotals(Def)

        Catch ex As Exception
            Throw New Exception(term.ConstructTerm(0, Def.Description, 0, ":" + ex.Message))
        End Try

        ' With the approve option checked, the request is reloaded before each of three steps, so
        ' each test sees the status written by the step before it.
        If chkApprove.Value Then
            'approve
            Try
                bc.Edit(Def.ID, ERLockMode.Update, EREditOptions.None)
                ' Step one moves status 0 to 1 when an approver or approve role is set.
                If ((bc.Prop("TypeApprover").Value IsNot Nothing AndAlso bc.Prop("TypeApprover").Value <> 0) OrElse bc.Prop("TypeApproveRole").Value IsNot Nothing) AndAlso bc.Prop("Status").Value = 0 Then
                    bc.Prop("Status").Value = 1
                    bc.Update()
                End If

                bc.Edit(Def.ID, ERLockMode.Update, EREditOptions.None)
                ' Step two moves status 0 or 1 to 4 when a realizer or realize role is set.
                If ((bc.Prop("TypeRealizer").Value IsNot Nothing AndAlso bc.Prop("TypeRealizer").Value <> 0) OrElse bc.Prop("TypeRealizeRole").Value IsNot Nothing) AndAlso (bc.Prop("Status").Value = 0 OrElse bc.Prop("Status").Value = 1) Then
                    bc.Prop("Status").Value = 4
                    bc.Update()
                End If

                bc.Edit(Def.ID, ERLockMode.Update, EREditOptions.None)
                ' Step three moves status 0, 1 or 4 to 3 when a process employee or role is set.
                ' For example, with an approver and a process role but no realizer, the status
                ' goes from 0 to 1, stays 1, then becomes 3.
                If ((bc.Prop("TypeProcessEmployee").Value IsNot Nothing AndAlso bc.Prop("TypeProcessEmployee").Value <> 0) OrElse bc.Prop("TypeProcessRole").Value IsNot Nothing) AndAlso (bc.Prop("Status").Value = 0 OrElse bc.Prop("Status").Value = 1 OrElse bc.Prop("Status").Value = 4) Then
                    bc.Prop("Status").Value = 3
                    bc.Update()
                End If
            Catch ex As Exception
                Throw New Exception(term.ConstructTerm(0, Def.Description, 0, ":" + ex.Message))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the bulk actions of the request: existing ones are deleted first, so a definition
    ''' with no BulkActions ends with none.
    ''' </summary>
    Private Sub ImportBulkActions(ByRef Def As RequestInformation)
        DeleteBulkActions(Def.ID)
        If Def.BulkActions IsNot Nothing Then
            For Each ba As BulkAction In Def.BulkActions
                Dim actionGuid As Guid = Guid.NewGuid()
                ' The action ID is a new GUID in braces format, so each import gives new action
                ' IDs; parameter rows refer to it through ActionID.
                Dim easyListActionID As String = actionGuid.ToString("B")
                Dim bc As New BusinessComponent(env, "AlreTorListActions")
                bc.AddNew()
                bc.Prop("ID").Value = easyListActionID
                bc.Prop("EasyListID").Value = Def.ID
                bc.Prop("SortOrder").Value = ba.SortOrder
                bc.Prop("Caption").Value = ba.Caption
                bc.Prop("CaptionID").Value = ba.CaptionID
                bc.Prop("CaptionSuffix").Value = ba.CaptionSuffix
                bc.Prop("CaptionSuffixID").Value = ba.CaptionSuffixID
                bc.Prop("Enabled").Value = ba.Enabled
                ' Role IDs are stored as one comma-separated string, and an empty or absent list
                ' is stored as Nothing.
                If ba.RoleIDs Is Nothing OrElse ba.RoleIDs.Count = 0 Then
                    bc.Prop("RoleIDs").Value = Nothing
                Else
                    bc.Prop("RoleIDs").Value = String.Join(",", ba.RoleIDs)
                End If
                bc.Prop("StoredProcedure").Value = ba.StoredProcedure
                ' Only the first five execute tables are stored. Two tables fill ExecuteTable1 and
                ' ExecuteTable2 and set 3 to 5 to Nothing, and a sixth table is dropped.
                For i As Integer = 1 To 5
                    If ba.ExecuteTables IsNot Nothing AndAlso ba.ExecuteTables.Count >= i Then
                        bc.Prop("ExecuteTable" & i.ToString).Value = ba.ExecuteTables(i - 1)
                    Else
                        bc.Prop("ExecuteTable" & i.ToString).Value = Nothing
                    End If
                Next
                bc.Prop("ConfirmText").Value = ba.ConfirmText
                bc.Prop("ConfirmTermID").Value = ba.ConfirmTermID
                bc.Prop("ResultMessage").Value = ba.ResultMessage
                bc.Prop("ShowErrors").Value = ba.ShowErrors
                bc.Update()
                bc = Nothing

                Dim ix As Integer
                If ba.Params IsNot Nothing Then
                    ix = 0
                    For Each baParam In ba.Params
                        ' Parameters with blank names are skipped, and ix counts only the kept
                        ' ones so sort orders stay consecutive; names a, blank, b get 0 and 1.
                        If Not String.IsNullOrWhiteSpace(baParam.Name) Then
                            Dim paramBC As BusinessComponent = New BusinessComponent(env, "AlreTorListActionParams")
                            paramBC.AddNew()
                            paramBC.Prop("ActionID").Value = easyListActionID
                            paramBC.Prop("SortOrder").Value = ix
                            paramBC.Prop("ParamName").Value = baParam.Name
                            paramBC.Prop("Value").Value = baParam.Value
                            paramBC.Update()
                            ix += 1
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Deletes through one business component call per row instead of a single SQL delete. UBound
    ''' gives the last row index of the two-dimensional result, so every row is visited; a Nothing
    ''' result means no rows.
    ''' </summary>
    Private Sub DeleteBulkActions(easyListID As String)
        Dim data = conn.QueryUnsecure("select ID from AlreTorListActions where EasyListID = @P1", easyListID, EDLQueryOptions.Default)
        If data IsNot Nothing Then
            For i As Integer = 0 To UBound(data)
                Dim bc As New BusinessComponent(env, "AlreTorListActions")
                bc.Delete(data(i, 0).ToString)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Both totals tables are emptied for the request before Totals is checked, so a definition
    ''' without totals removes the stored ones.
    ''' </summary>
    Private Sub ImportTotals(ByRef Def As RequestInformation)
        DeleteTotalsRows("AlreTorListTotalColumns", Def.ID)
        DeleteTotalsRows("AlreTorListTotalGroups", Def.ID)
        If Def.Totals Is Nothing Then Exit Sub
        If Def.Totals.Columns IsNot Nothing Then
            For Each tCol In Def.Totals.Columns
                Dim bc As New BusinessComponent(env, "AlreTorListTotalColumns")
                bc.AddNew()
                bc.Prop("ID").Value = Guid.NewGuid.ToString("B")
                bc.Prop("EasyListID").Value = Def.ID
                bc.Prop("ColumnNr").Value = tCol.ColumnNr
                ' Aggregate names are stored trimmed and in lower case, and Nothing is stored as
                ' an empty string; for example " SUM " becomes "sum".
                bc.Prop("Aggregate").Value = If(tCol.Aggregate, "").Trim.ToLowerInvariant
                bc.Prop("IncludeNulls").Value = tCol.IncludeNulls
                ' A negative Decimals is stored as Nothing.
                If tCol.Decimals < 0 Then
                    bc.Prop("Decimals").Value = Nothing
                Else
                    bc.Prop("Decimals").Value = tCol.Decimals
                End If
                bc.Update()
                bc = Nothing
            Next
        End If
        If Def.Totals.Groups IsNot Nothing Then
            For Each tGrp In Def.Totals.Groups
                Dim bc As New BusinessComponent(env, "AlreTorListTotalGroups")
                bc.AddNew()
                bc.Prop("ID").Value = Guid.NewGuid.ToString("B")
                bc.Prop("EasyListID").Value = Def.ID
                bc.Prop("Level").Value = tGrp.Level
                ' A group column is stored only for a level above 0 with a column above 0; level 0
                ' or column 0 stores Nothing.
                If tGrp.Level > 0 AndAlso tGrp.ColumnNr > 0 Then
                    bc.Prop("ColumnNr").Value = tGrp.ColumnNr
                Else
                    bc.Prop("ColumnNr").Value = Nothing
                End If
                bc.Prop("Caption").Value = tGrp.Caption
                bc.Prop("CaptionID").Value = tGrp.CaptionID
                bc.Prop("ShowCount").Value = tGrp.ShowCount
                bc.Update()
                bc = Nothing
            Next
        End If
    End Sub

    Private Sub DeleteTotalsRows(tableName As String, easyListID As String)
        ' The table name goes into the SQL text while the request ID is passed as @P1. The same
        ' name picks the business component that deletes each row.
        Dim data = conn.QueryUnsecure($"select ID from {tableName} where EasyListID = @P1", easyListID, EDLQueryOptions.Default)
        If data IsNot Nothing Then
            For i As Integer = 0 To UBound(data)
                Dim bc As New BusinessComponent(env, tableName)
                bc.Delete(data(i, 0).ToString)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A request counts as existing when a row with this ID is found in Absences. WriteDefinition
    ''' relies on this to choose between adding and editing, and the confirm list relies on it to
    ''' choose between a link and plain text.
    ''' </summary>
    Private Function RequestExists(ByVal ID As String) As Boolean
        Dim qb As New QueryBuilder(conn)
        qb.Select = "ID"
        qb.From = "Absences"
        qb.AppendWhereParameter("ID")
        Return conn.Query(qb, ID) IsNot Nothing
    End Function

    ''' <summary>
    ''' Cache of employee lookups for the life of this page instance, so a repeated employee ID
    ''' across definitions costs one query.
    ''' </summary>
    Private mEmployeeExists As New Dictionary(Of Integer, Boolean)
    Private Function EmployeeExists(ResID As Integer) As Boolean
        ' IDs below 1 return False without a query and are not cached.
        If ResID < 1 Then Return False
        'Performance-optimalisatie: controleer vooraf of we de status niet al eerder hebben bepaald, als dat het geval is kunnen we die gebruiken
        If mEmployeeExists.ContainsKey(ResID) Then Return mEmployeeExists(ResID)
        Dim qb As New QueryBuilder(conn)
        qb.Select = "res_id"
        qb.From = "humres"
        qb.AppendWhereParameter("res_id")
        Dim result As Boolean = conn.Query(qb, ResID) IsNot Nothing
        mEmployeeExists.Add(ResID, result)
        Return result
    End Function

    ''' <summary>
    ''' Blank input returns False without a query. Results are not cached, so each definition costs
    ''' one lookup.
    ''' </summary>
    Private Function ProjectExists(ProjectNr As String) As Boolean
        If String.IsNullOrWhiteSpace(ProjectNr) Then Return False
        Dim qb As New QueryBuilder(conn)
        qb.Select = "ProjectNr"
        qb.From = "PrProject"
        qb.AppendWhereParameter("ProjectNr")
        Dim result As Boolean = conn.Query(qb, ProjectNr) IsNot Nothing
        Return result
    End Function

    ''' <summary>
    ''' Blank input returns False without a query, and like ProjectExists the result is not cached.
    ''' </summary>
    Private Function RoleExists(RoleID As String) As Boolean
        If String.IsNullOrWhiteSpace(RoleID) Then Return False
        Dim qb As New QueryBuilder(conn)
        qb.Select = "ID"
        qb.From = "HRRoleDefs"
        qb.AppendWhereParameter("ID")
        Dim result As Boolean = conn.Query(qb, RoleID) IsNot Nothing
        Return result
    End Function


    ''' <summary>
    ''' Builds the edit link for a saved request, used in the success list after an import.
    ''' </summary>
    Private Function GetEditURL(ByVal ID As Object) As String
        Dim result As New UrlCreator(env)
        result.Ref = "WflRequest.aspx"
        result.Add("BCAction", BCActionType.Edit)
        result.Add("ID", ID)
        Return result.ToString
    End Function

    ''' <summary>
    ''' Builds one confirm row per definition, with the row's check value set to the definition ID.
    ''' The checked values come back as cCheck.Value, which DoImportID searches.
    ''' </summary>
    Protected Sub lvConfirm_OnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        If Definitions Is Nothing OrElse Definitions.Count = 0 Then Return

        ' Connections are loaded once and reused for every row's dropdown.
        Dim conns As List(Of ConnectionString) = New ConnectionStringHelper().GetConnections(env)

        Dim count As Integer = 0

        With lvConfirm
            For Each obj As RequestInformation In Definitions
                Dim exists As Boolean = RequestExists(obj.ID)

                .RowStart(count)
                ' Every row starts checked, so the user unchecks what should not be imported.
                cCheck.RowCellCheck(True, obj.ID)
                ' Only existing requests get a link, since a new ID has no request to open yet.
                If exists Then
                    .RowCellStandardRef(obj.Description, StandardRef.Request, obj.ID)
                Else
                    .RowCell(obj.Description, , True)
                End If
                'Original connection
                .RowCell(obj.ConnectionStringName, , True)
                'Write dropdown
                .RowCell(WriteConnectionDropDown(conns, obj.ConnectionStringName, obj.ID))
                'Overwrite checkbox
                .RowCellCheck(exists)

                .RowEnd()

                count += 1
            Next
        End With
    End Sub

    ''' <summary>
    ''' Builds the form field name shared by the dropdown and ImportDefinitions. A leading brace
    ''' removes the first and last characters, then dashes are dropped; for example {12AB-34CD}
    ''' gives UseConn12AB34CD. importID must not be Nothing.
    ''' </summary>
    Private Function GetConnectionInputName(importID As String) As String
        If importID.StartsWith("{") Then importID = importID.Substring(1, importID.Length - 2)
        importID = importID.Replace("-", "")
        Return String.Format("UseConn{0}", importID)
    End Function

    ''' <summary>
    ''' Builds the dropdown as HTML text. The first option has an empty value, which
    ''' ImportDefinitions treats as keeping the file's connection. Then comes one option per
    ''' connection, with the file's connection preselected by a case-insensitive name match.
    ''' </summary>
    Private Function WriteConnectionDropDown(ByRef connection As List(Of ConnectionString), selectedItem As String, importID As String) As String
        Dim idName = GetConnectionInputName(importID)
        Dim sHTML As String = String.Format("<select name=""{0}"" id=""{1}"" class=""saveHistory"" style=""width:;vertical-align:middle;"">", idName, idName)
        sHTML += String.Format("<option value="""">-- {0} -- </option>", term.String(35708, "Please select"))
        Dim s_SelectedStatus
        For Each connItem As ConnectionString In connection
            s_SelectedStatus = String.Format("<option value=""{0}""", connItem.Name)
            If String.Compare(connItem.Name, selectedItem, True) = 0 Then s_SelectedStatus += " selected=""selected"""
            s_SelectedStatus += String.Format(">{0}</option>", connItem.Name)
            sHTML += s_SelectedStatus
        Next
        sHTML += "</select>"
        Return sHTML
    End Function
End Class
