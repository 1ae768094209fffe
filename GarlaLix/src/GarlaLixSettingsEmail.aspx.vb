''' <summary>
''' An administration page for the e-mail integration settings. A hidden Action field holds the page
''' mode on each postback. Page_Load uses that mode to load, validate or save the settings, and
''' InitUI then sets captions, buttons and free-field choices to match the final mode. Most values
''' are stored as general environment settings, while the tenant, client id and secret go through
''' ConnectionQuery. When e-mail is enabled and the fields pass their checks, a save first tests the
''' connection to Microsoft Graph. The lstConfiguration grid is filled by its query handler, and its
''' data handler then renders the rows.
''' </summary>
Public Class GarlaLixSettingsEmail
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Runs before Page_Load and sets the base page's browser support, required security level and
    ''' user license type.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = Exact.Common.UserLicenseType.Tapas
    End Sub
    ''' <summary>
    ''' These are the values kept in the Action hidden field. After a successful save Page_Load
    ''' resets the field to View, and after a failed validation it resets it to Edit.
    ''' </summary>
    Private Enum PageModes
        View = 0
        Edit = 1
        Save = 2
        EditAutoPostback = 3
    End Enum
    ''' <summary>
    ''' Set from env.IsAdmin at the start of each Page_Load. The edit button, save button, grid
    ''' links, saving and validation all check this flag, so a non-admin only gets the read-only
    ''' view.
    ''' </summary>
    Private AllowEditSettings As Boolean = False
    ''' <summary>
    ''' Filled by GetMailSettings in lstConfiguration_OnQuery. lstConfiguration_OnGetData renders no
    ''' rows while this is still Nothing, so the query handler must run first in the same request.
    ''' </summary>
    Private MailSettings As List(Of General.Models.Settings.MailSetting) = Nothing
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        AllowEditSettings = env.IsAdmin
        ' Forces view mode for non-admins even when the posted Action asks for Edit or Save, so
        ' SaveSettings cannot be reached through this path.
        If Not AllowEditSettings Then Action.Value = PageModes.View
        hdr.CaptionSuffix = ":" & term.ConstructTerm(8799, "Settings", 5804, "-E-mail")
        hdr.CaptionSuffixID = 0
        hdrProps.InnerHTML = String.Format("<b>{0}</b>: {1}", term.String(3823, "Version"), General.Settings.GetVersion())
        Select Case Action.Value
            Case PageModes.View
                LoadSettings()
                SetReadOnly(True)
            Case PageModes.Edit
                SetReadOnly(False)
                LoadSettings()
            Case PageModes.EditAutoPostback
                HandleAutoPostback()
            ' When validation fails, LoadSettings is not called, so the posted values stay in the
            ' controls for correction and the mode returns to Edit.
            Case PageModes.Save
                If ValidateSettings() = True Then
                    SaveSettings()
                    ' Action is switched to View before LoadSettings, so the reloaded client id
                    ' and secret are shown masked again.
                    Action.Value = PageModes.View
                    LoadSettings()
                    SetReadOnly(True)
                Else
                    SetReadOnly(False)
                    Action.Value = PageModes.Edit
                End If
        End Select
        ' InitUI runs after the mode has been settled, so the buttons and the grid's button
        ' reflect the final Action value.
        InitUI()
    End Sub

    Private Sub InitUI()
        cfUsersEmail.Caption = term.ConstructTerm(3807, "Users", 8792, ":Selection", 13808, "-Free fields")
        cfUsersEmail.CaptionID = "0"

        ' Adds a localized prefix in front of the folder fields, in Dutch when term.Language is
        ' "NL" and in English otherwise.
        ifRootFolder.Value = If(term.Language = "NL", "Postvak IN", "Inbox") & " > "
        ifRootFolderOutgoing.Value = If(term.Language = "NL", "Verzonden items", "Sent items") & " > "

        Select Case Action.Value
            Case PageModes.View, PageModes.Save
                btnEdit.Visible = AllowEditSettings
                btnSave.Visible = False
            Case PageModes.Edit, PageModes.EditAutoPostback
                btnEdit.Visible = False
                btnSave.Visible = AllowEditSettings
        End Select
        ' Reads the five yes/no free-field labels for the current division as a single row, with
        ' nulls turned into empty strings.
        Dim FreeFields = conn.QueryUnsecure("select IsNull(YesNoField1, ''), IsNull(YesNoField2, ''), IsNull(YesNoField3, ''), IsNull(YesNoField4, ''), IsNull(YesNoField5, '') from HRFreeFields where CompanyNr = @P1",
                                            env.Division, Exact.Data.EDLQueryOptions.SingleRow)
        If FreeFields Is Nothing Then
            ' If the division has no row, the first row of any company is used instead, with no
            ' query parameters.
            FreeFields = conn.QueryUnsecure("select top 1 IsNull(YesNoField1, ''), IsNull(YesNoField2, ''), IsNull(YesNoField3, ''), IsNull(YesNoField4, ''), IsNull(YesNoField5, '') from HRFreeFields", Nothing, Exact.Data.EDLQueryOptions.SingleRow)
            ' The final fallback is five empty labels, so the indexes 0 to 4 used by
            ' InitUI_FreeFields always exist.
            If FreeFields Is Nothing Then FreeFields = New String() {"", "", "", "", ""}
        End If
        InitUI_FreeFields(UsersEmail, FreeFields)
        ' The license check adds any problem it finds to ErrorMsg, so it is shown on the page in
        ' every mode.
        General.LicenseHelper.HasValidLicense(env, ErrorMsg)
        If Action.Value = PageModes.View AndAlso AllowEditSettings Then
            lstConfiguration.ShowButton = True
        Else
            lstConfiguration.ShowButton = False
        End If
    End Sub
    ''' <summary>
    ''' Adds five choices whose values "1" to "5" are the only values the validation accepts. Each
    ''' label comes from the matching YesNoField column, so freefieldLables needs at least five
    ''' entries.
    ''' </summary>
    Private Sub InitUI_FreeFields(ByRef cmb As Exact.Web.UI.Controls.ComboBox, ByRef freefieldLables() As Object)
        cmb.ListItems.Add(New Exact.Web.UI.Controls.ListItem("1", "People: free field 16", 27022, freefieldLables(0)))
        cmb.ListItems.Add(New Exact.Web.UI.Controls.ListItem("2", "People: free field 17", 27021, freefieldLables(1)))
        cmb.ListItems.Add(New Exact.Web.UI.Controls.ListItem("3", "People: free field 18", 26588, freefieldLables(2)))
        cmb.ListItems.Add(New Exact.Web.UI.Controls.ListItem("4", "People: free field 19", 26591, freefieldLables(3)))
        cmb.ListItems.Add(New Exact.Web.UI.Controls.ListItem("5", "People: free field 20", 26604, freefieldLables(4)))
    End Sub
    Private Sub HandleAutoPostback()
    End Sub
    Private Sub LoadSettings()
        With env
            ' The DisableEmail checkbox means "enabled": it shows the negation of
            ' SolutionDisabled_Email and is saved negated under GarlaLixDisabledEmail. Change
            ' both places together.
            DisableEmail.Value = Not GarlaLix.General.Settings.SolutionDisabled_Email(env)
            LogInfoEmail.Value = .Setting(Exact.Core.SettingType.General, "GarlaLixEmailLogInfo", Nothing)
            EmailDebugLog.Value = .Setting(Exact.Core.SettingType.General, "GarlaLixEmailLogDebug", Nothing)
            UsersEmail.Value = .Setting(Exact.Core.SettingType.General, "GarlaLixUsersFreeFieldEmail", Nothing)
            EmailDomainEmail.Value = .Setting(Exact.Core.SettingType.General, "GarlaLixEmailEmailDomain", Nothing)
            ' The tenant, client id and secret are read through ConnectionQuery rather than from
            ' the general settings used for the other fields.
            Dim connection = New General.Queries.ConnectionQuery(env, conn).GetConnectionInfoEmail()
            ExchangeConnectionTenantIdEmail.Value = connection.TenantId
            ' In View the id and secret are replaced by asterisks. Edit loads the real values so
            ' that a save posts them back unchanged unless the user edits them.
            If Action.Value = PageModes.View Then
                ExchangeConnectionClientIdEmail.Value = "**********"
                ExchangeConnectionClientSecretEmail.Value = "**********"
            Else
                ExchangeConnectionClientIdEmail.Value = connection.ClientId
                ExchangeConnectionClientSecretEmail.Value = connection.ClientSecret
            End If
            ' Both root folders fall back to "Easy Synergy" when the setting is not stored.
            Folder.Value = .Setting(Exact.Core.SettingType.General, "GarlaLixEmailRootFolder", "Easy Synergy")
            OutgoingEmailEnabled.Value = .Setting(Exact.Core.SettingType.General, "GarlaLixEmailOutEnabled", Nothing)
            FolderOutgoing.Value = .Setting(Exact.Core.SettingType.General, "GarlaLixEmailRootFolderOut", "Easy Synergy")
        End With

        HandleAutoPostback()

    End Sub
    Private Sub SaveSettings()
        With env
            ' A second admin check, so this method stores nothing for a non-admin. The session is
            ' still cleared afterwards in either case.
            If AllowEditSettings Then
                .Setting(Exact.Core.SettingType.General, "GarlaLixDisabledEmail", Nothing) = Not DisableEmail.Value
                .Setting(Exact.Core.SettingType.General, "GarlaLixEmailLogInfo", Nothing) = LogInfoEmail.Value
                .Setting(Exact.Core.SettingType.General, "GarlaLixEmailLogDebug", Nothing) = EmailDebugLog.Value
                .Setting(Exact.Core.SettingType.General, "GarlaLixUsersFreeFieldEmail", Nothing) = UsersEmail.Value

                ' Prefixes the domain with "@" when it is missing: "example.com" is stored as
                ' "@example.com", while "@example.com" is kept as it is.
                If EmailDomainEmail.Value IsNot Nothing AndAlso Not EmailDomainEmail.Value.ToString.StartsWith("@") Then
                    EmailDomainEmail.Value = "@" & EmailDomainEmail.Value.ToString()
                End If
                .Setting(Exact.Core.SettingType.General, "GarlaLixEmailEmailDomain", Nothing) = EmailDomainEmail.Value

                ' Built from the fields as posted in Save mode. Because Edit mode filled these
                ' fields with the stored values rather than the mask, the real id and secret are
                ' what get saved.
                Dim connection = New General.Models.Settings.ConnectionInfo() With {
                    .ClientId = ExchangeConnectionClientIdEmail.Value,
                    .ClientSecret = ExchangeConnectionClientSecretEmail.Value,
                    .TenantId = ExchangeConnectionTenantIdEmail.Value
                }
                Call New General.Queries.ConnectionQuery(env, conn).SaveConnectionInfoEmail(connection)

                .Setting(Exact.Core.SettingType.General, "GarlaLixEmailRootFolder", Nothing) = Folder.Value
                .Setting(Exact.Core.SettingType.General, "GarlaLixEmailOutEnabled", Nothing) = OutgoingEmailEnabled.Value
                .Setting(Exact.Core.SettingType.General, "GarlaLixEmailRootFolderOut", Nothing) = FolderOutgoing.Value
            End If
        End With

        ' Clears all session state for the current user after saving. Any exception from this is
        ' swallowed, so the save path still completes.
        Try
            Session.Clear()
        Catch ex As Exception
            'Eat...
        End Try

    End Sub

    Private Sub SetReadOnly(Optional bReadOnly As Boolean = True)

        ' Non-admins are always read-only, whatever the caller passes in.
        If Not AllowEditSettings Then bReadOnly = True
        [ReadOnly] = bReadOnly
    End Sub

    Protected Sub lstConfiguration_OnQuery(sender As Object, e As EventArgs)
        GetMailSettings()
        ' Shows "No data found." when the query returns Nothing or an empty list.
        If MailSettings Is Nothing OrElse MailSettings.Count = 0 Then
            errNoDataFound.Errors.Add(term.String(6450, "No data found."))
        End If
    End Sub

    ''' <summary>
    ''' BCAction is added only when it is 0 or more, and ID only when it has a value. For example,
    ''' ("GarlaLixSettingsEmailConfig.aspx", 1, 7) adds BCAction=1 and ID=7.
    ''' </summary>
    Private Function CreateURL(url As String, Optional BCAction As Integer = -1, Optional ID As Integer? = Nothing) As String
        Dim creator As New Exact.Core.UrlCreator(env)
        creator.Ref = url
        If BCAction >= 0 Then creator.Add("BCAction", BCAction)
        If ID.HasValue Then creator.Add("ID", ID)
        Return creator.ToString
    End Function

    Protected Sub lstConfiguration_OnGetData(sender As Object, e As EventArgs)
        If MailSettings IsNot Nothing Then
            Dim i As Integer = 0
            With lstConfiguration
                For Each ms As General.Models.Settings.MailSetting In MailSettings
                    Dim URL As String
                    .RowStart(i)
                    ' The description links to the configuration page only for admins in View
                    ' mode. Otherwise it is plain text.
                    If Action.Value = PageModes.View AndAlso AllowEditSettings Then
                        URL = CreateURL("GarlaLixSettingsEmailConfig.aspx", 1, ms.ID)
                        .RowCellRef(ms.Description, URL)
                    Else
                        .RowCell(ms.Description)
                    End If
                    .RowCell(ms.Folder)
                    .RowCellCheck(ms.MarkAsRead)
                    .RowCell(ms.DocumentTypeDescription)
                    .RowCellCheck(ms.AllowDuplicateDocuments)
                    .RowCellCheck(ms.KeepRepliesTogether)
                    .RowCell(ms.RequestTypeDescription)
                    ' The three request columns are filled only when a request type of 0 or more
                    ' is set. Otherwise three empty cells keep the row aligned with the grid's
                    ' columns.
                    If ms.RequestType.HasValue AndAlso ms.RequestType.Value >= 0 Then
                        .RowCellCheck(ms.AllowDuplicateRequests)
                        .RowCellCheck(ms.UpdateDocumentInRequest)
                        If ms.CreateRequestMoment = "B" Then
                            .RowCellTerm(0, "Incoming and Outgoing")
                        ElseIf ms.CreateRequestMoment = "I" Then
                            .RowCellTerm(24764, "Incoming")
                        ElseIf ms.CreateRequestMoment = "O" Then
                            .RowCellTerm(24765, "Outgoing")
                        End If
                    Else
                        .RowCell("")
                        .RowCell("")
                        .RowCell("")
                    End If
                    .RowCellCheck(ms.Active, Checkmark.Check)
                    .RowEnd()
                    i += 1
                Next
            End With
        End If
    End Sub
    Private Sub GetMailSettings()

        Dim query = New GarlaLix.General.Queries.MailSettingsQuery(env, conn)
        ' Passes False to GetMailSettings and keeps the result in MailSettings for the grid's data
        ' handler.
        MailSettings = query.GetMailSettings(False)

    End Sub

    Private Function ValidateSettings() As Boolean
        If AllowEditSettings Then
            ' When the "enabled" checkbox is off, validation succeeds at once and none of the
            ' later checks run, including the Graph test.
            If Not DisableEmail.Value Then
                Return True
            End If

            ValidateSetting(cfUsersEmail, UsersEmail)
            If UsersEmail.Value IsNot Nothing Then
                If UsersEmail.Value <> "1" AndAlso
                   UsersEmail.Value <> "2" AndAlso
                   UsersEmail.Value <> "3" AndAlso
                   UsersEmail.Value <> "4" AndAlso
                   UsersEmail.Value <> "5" Then
                    With UsersEmail
                        If .Value Is Nothing Then
                            .Valid = False
                            If String.IsNullOrWhiteSpace(cfUsersEmail.CaptionSuffix) Then
                                .ValidationError = term.ConstructTerm(20006, "Invalid", cfUsersEmail.CaptionID, ":" & cfUsersEmail.Caption)
                            Else
                                .ValidationError = term.ConstructTerm(20006, "Invalid", cfUsersEmail.CaptionID, ":" & cfUsersEmail.Caption, cfUsersEmail.CaptionSuffixID, "-" & cfUsersEmail.CaptionSuffix)
                            End If
                            ErrorMsg.Errors.Add(.ValidationError)
                        End If
                    End With
                End If
            End If

            ' Takes the error count before the four connection and domain field checks. The Graph
            ' test below runs only if none of those checks added an error.
            Dim ValidationErrorCount As Integer = ErrorMsg.Errors.Count
            ValidateSetting(cfTenantIdEmail, ExchangeConnectionTenantIdEmail)
            ValidateSetting(cfClientIdEmail, ExchangeConnectionClientIdEmail)
            ValidateSetting(cfClientSecretEmail, ExchangeConnectionClientSecretEmail)
            ValidateSetting(cfEmailDomainEmail, EmailDomainEmail)

            If ValidationErrorCount = ErrorMsg.Errors.Count Then
                '' check the validity of the connection:
                Dim connectionInfo = New General.Models.Settings.ConnectionInfo() With {
                  .ClientId = ExchangeConnectionClientIdEmail.Value,
                  .ClientSecret = ExchangeConnectionClientSecretEmail.Value,
                  .TenantId = ExchangeConnectionTenantIdEmail.Value
              }
                Dim logger = New General.Infra.Logger(env, False, General.Infra.Logger.Modes.Email)
                ' Builds a test context from the entered, not yet saved, connection values, so the
                ' credentials are checked before they are stored.
                Dim o365Context = General.Infra.O365Context.CreateForTest(env, conn, connectionInfo, True)
                Dim graphClient = New General.Infra.GraphService(o365Context, logger)
                Try
                    ' The async connection test is awaited by blocking the request thread until
                    ' the result is available.
                    Dim success = graphClient.TestConnectionAsync().GetAwaiter().GetResult()
                    If Not success Then
                        ErrorMsg.Errors.Add(
                       "Error validating the connection to Microsoft Graph.")
                    End If
                Catch ex As Exception
                    ' Turns any exception into a page error that includes the inner exception's
                    ' message when there is one.
                    ErrorMsg.Errors.Add($"Error validating the connection to Microsoft Graph: {ex.Message}. {ex.InnerException?.Message}")
                End Try

            End If
        End If

        ' Succeeds only when ErrorMsg holds no errors. Non-admins skip every check and are judged
        ' by this count alone.
        Return (ErrorMsg.Errors.Count = 0)

    End Function
    ''' <summary>
    ''' Delegates to GarlaTor.General.UIHelpers.ValidateSetting, which receives ErrorMsg, so any
    ''' failure it reports can raise the error count checked in ValidateSettings.
    ''' </summary>
    Private Sub ValidateSetting(cardField As Exact.Web.UI.Controls.CardField, ByRef inputObject As Exact.Web.UI.Controls.BaseValidatedControl)
        GarlaTor.General.UIHelpers.ValidateSetting(env, cardField, inputObject, ErrorMsg)
    End Sub
End Class
