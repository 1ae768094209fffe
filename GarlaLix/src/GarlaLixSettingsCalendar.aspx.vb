' Edits the calendar synchronisation settings: on/off and logging flags, a start date, the users
' free field, an email domain, Microsoft Graph connection credentials and request-type defaults,
' all read from and written back to the settings store. The hidden Action field carries the page
' mode across postbacks, and Page_Load dispatches on it to load, switch to editing, or validate
' and save. After that step, InitUI rebuilds the combo lists and buttons for whatever mode the
' page ended in. Saving happens only after ValidateSettings passes, and that check includes a live
' connection test with the entered credentials. A read-only list of request types is filled by the
' OnQuery and OnGetData handlers, which share the RequestTypes field.
Imports GarlaTor.General
Imports GarlaLix.General
Imports GarlaLix.General.Models.Settings
Imports GarlaLix.General.Queries
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls

''' <summary>
''' Non-admins can only view; every write path checks AllowEditSettings as well as the read-only
''' state.
''' </summary>
Public Class GarlaLixSettingsCalendar
    Inherits Page.Base

#Region "Page designer"
    Protected WithEvents ExactCSS As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Hidden field holding the current PageModes value as a number, so the mode survives each
    ''' postback.
    ''' </summary>
    Protected WithEvents Action As Exact.Web.UI.Controls.InputField
    Protected WithEvents Card As Exact.Web.UI.Controls.CardControl
    Protected WithEvents hdr As Exact.Web.UI.Controls.Header
    Protected WithEvents hbFavorite As Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hdrProps As Exact.Web.UI.Controls.HeaderProperties
    Protected WithEvents btnBar As Exact.Web.UI.Controls.ButtonBar
    Protected WithEvents btnClose As Exact.Web.UI.Controls.Button
    Protected WithEvents btnEdit As Exact.Web.UI.Controls.Button
    Protected WithEvents btnSave As Exact.Web.UI.Controls.Button
    Protected WithEvents ErrorMsg As Exact.Web.UI.Controls.BCErrorMessages
    Protected WithEvents cr As Exact.Web.UI.Controls.CardRow
    Protected WithEvents cc As Exact.Web.UI.Controls.CardColumn
    Protected WithEvents csGeneral As Exact.Web.UI.Controls.CardSection
    Protected WithEvents cfDisableCalendar As Exact.Web.UI.Controls.CardField
    Protected WithEvents DisableCalendar As Exact.Web.UI.Controls.CheckBox
    Protected WithEvents csLogInfoCalendar As Exact.Web.UI.Controls.CardField
    Protected WithEvents LogInfoCalendar As Exact.Web.UI.Controls.CheckBox
    Protected WithEvents cfCalendarDebugLog As Exact.Web.UI.Controls.CardField
    Protected WithEvents CalendarDebugLog As Exact.Web.UI.Controls.CheckBox
    Protected WithEvents cfUsersCalendar As Exact.Web.UI.Controls.CardField
    Protected WithEvents UsersCalendar As Exact.Web.UI.Controls.ComboBox
    Protected WithEvents cfCalendarStartDate As Exact.Web.UI.Controls.CardField
    Protected WithEvents CalendarStartDate As Exact.Web.UI.Controls.DateField
    Protected WithEvents cfCalendarDontChangeType As Exact.Web.UI.Controls.CardField
    Protected WithEvents CalendarDontChangeType As Exact.Web.UI.Controls.CheckBox
    Protected WithEvents cfCalendarInclRequestHID As Exact.Web.UI.Controls.CardField
    Protected WithEvents CalendarInclRequestHID As Exact.Web.UI.Controls.CheckBox
    Protected WithEvents cr2 As Exact.Web.UI.Controls.CardRow
    Protected WithEvents cc21 As Exact.Web.UI.Controls.CardColumn
    Protected WithEvents csExchangeConnection As Exact.Web.UI.Controls.CardSection
    Protected WithEvents cfTenantId As Exact.Web.UI.Controls.CardField
    Protected WithEvents ExchangeConnectionTenantId As Exact.Web.UI.Controls.InputField
    Protected WithEvents cfClientId As Exact.Web.UI.Controls.CardField
    Protected WithEvents ExchangeConnectionClientId As Exact.Web.UI.Controls.InputField
    Protected WithEvents cfClientSecret As Exact.Web.UI.Controls.CardField
    Protected WithEvents ExchangeConnectionClientSecret As Exact.Web.UI.Controls.InputField
    Protected WithEvents cfEmailDomainCalendar As Exact.Web.UI.Controls.CardField
    Protected WithEvents EmailDomainCalendar As Exact.Web.UI.Controls.InputField
    Protected WithEvents cr3 As Exact.Web.UI.Controls.CardRow
    Protected WithEvents cc3 As Exact.Web.UI.Controls.CardColumn
    Protected WithEvents csRequestType As Exact.Web.UI.Controls.CardSection
    Protected WithEvents cfRequestTypeDefault As Exact.Web.UI.Controls.CardField
    Protected WithEvents RequestTypeDefault As Exact.Web.UI.Controls.ComboBox
    Protected WithEvents cfRequestChangeType As Exact.Web.UI.Controls.CardField
    Protected WithEvents RequestChangeType As Exact.Web.UI.Controls.ComboBox
    Protected WithEvents csRequestTypes As CardListView
    ''' <summary>
    ''' Each data row must emit exactly seven cells, in the order of the seven columns declared
    ''' below, or the grid misaligns.
    ''' </summary>
    Protected WithEvents lstTypes As ListView
    Protected WithEvents colTypesID As ListViewColumn
    Protected WithEvents colTypesDescription As ListViewColumn
    Protected WithEvents colTypeShowAs As ListViewColumn
    Protected WithEvents colTypeUsePrio As ListViewColumn

    Protected WithEvents colTypeInviteContactPerson As Exact.Web.UI.Controls.ListViewColumn

    Protected WithEvents colTypeSynergyOutlook As Exact.Web.UI.Controls.ListViewColumn

    Protected WithEvents colTypeColour As Exact.Web.UI.Controls.ListViewColumn


    Protected WithEvents errNoDataFound As BCErrorMessages
#End Region

#Region "Constants and Enums"
    ' Constants with menu URLs.
    Private Const PAGE_MAINT_REQUEST_TYPE As String = "WflRequestType.aspx"
#End Region
#Region "Member variables"
    ''' <summary>
    ''' Recomputed on each Load from the admin flag; it gates edit buttons, read-only state,
    ''' validation and saving.
    ''' </summary>
    Private AllowEditSettings As Boolean = False
    ''' <summary>
    ''' Filled by lstTypes_OnQuery and read by lstTypes_OnGetData in the same request, so the query
    ''' handler must run first.
    ''' </summary>
    Private RequestTypes As List(Of RequestType) = Nothing
#End Region

#Region "Page action handling"
    ''' <summary>
    ''' Default numbering applies: View is 0, Edit 1, Save 2, EditAutoPostback 3; these are the
    ''' numbers stored in Action.
    ''' </summary>
    Private Enum PageModes
        View
        Edit
        Save
        EditAutoPostback
    End Enum

#End Region

#Region "Page life cycle handling"
    ''' <summary>
    ''' These are set in Init so they are in place before Load runs.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        Me.AppSecurityLevel = 10
        Me.AppUserLicenseType = 1
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        AllowEditSettings = Me.env.IsAdmin
        ' A non-admin posting Edit or Save is forced back to View, so no edit or save branch runs
        ' for them.
        If Not AllowEditSettings Then
            Action.Value = PageModes.View
        End If
        hdr.CaptionSuffix = ":" & Me.term.ConstructTerm(8799, "Settings", 8422, "-Calendar")
        hdr.CaptionSuffixID = 0
        hdrProps.InnerHTML = String.Format("<b>{0}</b>: {1}", Me.term.String(3823, "Version"), General.Settings.GetVersion())

        Select Case Action.Value
            Case PageModes.View
                LoadSettings()
                SetReadOnly(True)
            ' Read-only is lifted before loading, and Action is still Edit while LoadSettings
            ' runs, so the real client ID and secret are filled in rather than the mask.
            Case PageModes.Edit
                SetReadOnly(False)
                LoadSettings()
                ' Later postbacks while editing land in EditAutoPostback, which leaves the posted
                ' values in the controls instead of reloading them from storage.
                Action.Value = PageModes.EditAutoPostback
            Case PageModes.EditAutoPostback
                HandleAutoPostback()
            ' On success the page reloads from storage in View mode, so credentials come back
            ' masked; on failure it stays editable with the user's input and the collected errors.
            Case PageModes.Save
                If ValidateSettings() Then
                    SaveSettings()
                    Action.Value = PageModes.View
                    LoadSettings()
                    SetReadOnly(True)
                Else
                    SetReadOnly(False)
                    Action.Value = PageModes.EditAutoPostback
                End If
        End Select
        ' Runs after the mode switch so button visibility reflects the final mode, e.g. View after
        ' a successful save.
        InitUI()
    End Sub
#End Region

#Region "GUI related"
    Private Sub InitUI()
        ' First day of the month two months back: on day 17, AddDays(-16) lands on day 1 of this
        ' month, then AddMonths(-2) moves back two months; the upper bound and default are today.
        CalendarStartDate.ValidationLowerRange = DateTime.Now.AddDays(DateTime.Now.Day * -1 + 1).AddMonths(-2).Date
        CalendarStartDate.ValidationUpperRange = DateTime.Now.Date
        CalendarStartDate.ValidationDefault = DateTime.Now.Date

        cfUsersCalendar.Caption = Me.term.ConstructTerm(3807, "Users", 8792, ":Selection", 13808, "-Free fields")
        cfUsersCalendar.CaptionID = "0"
        ' Edit is shown only in View or Save mode and Save only while editing, and either button
        ' appears only for admins.
        Select Case Action.Value
            Case PageModes.View, PageModes.Save
                btnEdit.Visible = AllowEditSettings
                btnSave.Visible = False
            Case PageModes.Edit, PageModes.EditAutoPostback
                btnEdit.Visible = False
                btnSave.Visible = AllowEditSettings
        End Select


        ' Labels for the five yes/no people free fields come from this division's row first.
        Dim labels As Object = conn.QueryUnsecure(
            "select IsNull(YesNoField1, ''), IsNull(YesNoField2, ''), IsNull(YesNoField3, ''), IsNull(YesNoField4, ''), IsNull(YesNoField5, '') from HRFreeFields where CompanyNr = @P1",
            env.Division,
            EDLQueryOptions.Generic Or EDLQueryOptions.EmptyIsNull)
        If (labels Is Nothing) Then
            ' If nothing came back for the division, the first row of any company is used, and
            ' failing that five empty labels, so InitUI_FreeFields always gets five entries.
            labels = conn.QueryUnsecure(
                "select top 1 IsNull(YesNoField1, ''), IsNull(YesNoField2, ''), IsNull(YesNoField3, ''), IsNull(YesNoField4, ''), IsNull(YesNoField5, '') from HRFreeFields",
                Nothing,
                EDLQueryOptions.Generic Or EDLQueryOptions.EmptyIsNull)
            If (labels Is Nothing) Then
                labels = {"", "", "", "", ""}
            End If
        End If
        InitUI_FreeFields(UsersCalendar, labels)

        ' The change-type field list depends on the selected default request type and is only
        ' built once one is set.
        If RequestTypeDefault.Value IsNot Nothing Then
            Dim changeTypeFields As String = "select rf.Property, l.XMLValue
from RequestFields rf
	left join RequestFieldOptions o on o.FieldID = rf.ID and o.RequestType = @P1
	left join RequestFieldLabels l on l.RequestType = o.RequestType and l.FieldID = rf.ID
where  (rf.ID between 42 and 51 or rf.ID between 84 and 88)
order by rf.Property"
            ' Each result row is a property name plus an optional XML label for that request type.
            Dim freeFields As Object = conn.QueryUnsecure(changeTypeFields, RequestTypeDefault.Value)
            If (freeFields Is Nothing) Then

                ' With no rows, fifteen generic items are listed instead, keyed FreeTextField_01
                ' to FreeTextField_15; PadLeft turns 7 into "07".
                For i = 1 To 15
                    RequestChangeType.ListItems.Add(
                    New ListItem(
                    String.Format("FreeTextField_{0}", i.ToString().PadLeft(2, "0"c)),
                    "Free",
                    16732,
                    String.Format(":Text*{0}", i),
                    8893)
                    )
                Next

            Else
                For j As Integer = 0 To UBound(freeFields)
                    Dim caption As String
                    ' Without a label the property name alone is the caption.
                    If (freeFields(j, 1) Is Nothing) Then
                        caption = freeFields(j, 0)
                    Else
                        Try
                            ' The label XML holds one entry per language; the entry matching the
                            ' user's language is used, and a missing match or parse failure falls
                            ' back to the property name.
                            Dim langXML = Serializers.Xml2Object(Of Models.LanguagesXML.langs)(CStr(freeFields(j, 1)))
                            If (langXML Is Nothing OrElse Not langXML.lang.Any(Function(x) x.code = term.Language)) Then
                                caption = freeFields(j, 0)
                            Else
                                caption = langXML.lang.SingleOrDefault(
                                    Function(x) x.code = term.Language).Value
                            End If
                        Catch ex As Exception
                            caption = freeFields(j, 0)
                        End Try
                        ' Captions that have a label always read "Property (label)", so a fallback
                        ' gives the property name twice.
                        caption = String.Format("{0} ({1})", freeFields(j, 0), caption)
                    End If
                    RequestChangeType.ListItems.Add(New ListItem(freeFields(j, 0), caption))
                Next
            End If
        End If
        ' Shows any license problem in ErrorMsg.
        Call General.LicenseHelper.HasValidLicense(Me.env, Me.ErrorMsg)
        ' The default request type combo is populated last, after its current value was already
        ' used above to build the change-type list.
        Call UIHelpers.PopulateRequestTypeComboBox(Me.env, New List(Of ComboBox) From {RequestTypeDefault}, "")

    End Sub

    ''' <summary>
    ''' Item values "1" to "5" are the only ones ValidateSettings accepts; the labels array must
    ''' hold at least five entries, read by index 0 to 4.
    ''' </summary>
    Private Sub InitUI_FreeFields(ByRef cmb As ComboBox, ByRef freefieldLables As Object())
        cmb.ListItems.Add(New ListItem("1",
                                       "People: free field 16", 27022,
                                       freefieldLables(0), 0))
        cmb.ListItems.Add(New ListItem("2", "People: free field 17", 27021, freefieldLables(1), 0))
        cmb.ListItems.Add(New ListItem("3", "People: free field 18", 26588, freefieldLables(2), 0))
        cmb.ListItems.Add(New ListItem("4", "People: free field 19", 26591, freefieldLables(3), 0))
        cmb.ListItems.Add(New ListItem("5", "People: free field 20", 26604, freefieldLables(4), 0))
    End Sub

    Private Sub HandleAutoPostback()

    End Sub

#End Region

#Region "Settings"
    ''' <summary>
    ''' Fills every control from stored settings; it reads Action to decide whether the credentials
    ''' are shown or masked.
    ''' </summary>
    Private Sub LoadSettings()
        With Me.env
            With DisableCalendar
                ' The checkbox shows the opposite of the disabled flag, so checked means the
                ' calendar is enabled. SaveSettings writes it back inverted to
                ' GarlaLixDisabledCalendar.
                .Value = Not Settings.SolutionDisabled_Calendar(Me.env)
            End With
            LogInfoCalendar.Value = .Setting(SettingType.Synergy, "GarlaLixCalendarLogInfo")
            ' When a setting is missing, the third argument is used, here today's date, and 0 for
            ' the three flags below.
            CalendarStartDate.Value = .Setting(SettingType.Synergy, "GarlaLixCalendarSince", DateTime.Now.Date)
            CalendarDontChangeType.Value = .Setting(SettingType.Synergy, "GarlaLixCalendarDontChangeType", 0)
            CalendarInclRequestHID.Value = .Setting(SettingType.Synergy, "GarlaLixCalendarInclRequestHID", 0)
            CalendarDebugLog.Value = .Setting(SettingType.Synergy, "GarlaLixCalendarLogDebug", 0)
            UsersCalendar.Value = .Setting(SettingType.Synergy, "GarlaLixUsersFreeFieldCalendar")

            EmailDomainCalendar.Value = .Setting(SettingType.Synergy, "GarlaLixCalEmailDomain")


            ' Tenant, client ID and secret are kept through ConnectionQuery rather than as plain
            ' settings.
            With New ConnectionQuery(Me.env, Me.conn)
                Dim connection = .GetConnectionInfoCalendar()

                ExchangeConnectionTenantId.Value = connection.TenantId
                ' In View mode the client ID and secret are replaced by asterisks, while the
                ' tenant ID is always shown.
                If (Me.Action.Value = PageModes.View) Then
                    ExchangeConnectionClientId.Value = "**********"
                    ExchangeConnectionClientSecret.Value = "**********"
                Else
                    ExchangeConnectionClientId.Value = connection.ClientId
                    ExchangeConnectionClientSecret.Value = connection.ClientSecret
                End If
            End With

            ' Restored before InitUI runs, so InitUI can build the change-type list for this
            ' request type.
            RequestTypeDefault.Value = .Setting(SettingType.Synergy, "GarlaLixCalendarDefType")
            RequestChangeType.Value = .Setting(SettingType.Synergy, "GarlaLixCalendarDefTypeField")

            HandleAutoPostback()
        End With
    End Sub

    ''' <summary>
    ''' Writes each control back to the key LoadSettings reads from, then clears the session.
    ''' </summary>
    Private Sub SaveSettings()
        With Me.env
            ' Nothing is written for non-admins, even though the session is still cleared below.
            If AllowEditSettings Then
                .Setting(SettingType.Synergy, "GarlaLixDisabledCalendar") = Not DisableCalendar.Value
                .Setting(SettingType.Synergy, "GarlaLixCalendarLogInfo") = LogInfoCalendar.Value
                .Setting(SettingType.Synergy, "GarlaLixCalendarSince") = CalendarStartDate.Value
                .Setting(SettingType.Synergy, "GarlaLixCalendarDontChangeType") = CalendarDontChangeType.Value
                .Setting(SettingType.Synergy, "GarlaLixCalendarInclRequestHID") = CalendarInclRequestHID.Value
                .Setting(SettingType.Synergy, "GarlaLixCalendarLogDebug") = CalendarDebugLog.Value
                .Setting(SettingType.Synergy, "GarlaLixUsersFreeFieldCalendar") = UsersCalendar.Value

                ' A domain without a leading "@" gets one added, so the value is stored with
                ' exactly one "@" prefix; an empty value stays Nothing.
                If EmailDomainCalendar.Value IsNot Nothing AndAlso
                    Not EmailDomainCalendar.Value.ToString.StartsWith("@") Then
                    EmailDomainCalendar.Value = "@" & EmailDomainCalendar.Value.ToString
                End If
                .Setting(SettingType.Synergy, "GarlaLixCalEmailDomain") = EmailDomainCalendar.Value

                ' Built from whatever the fields hold, so it relies on the page being in edit
                ' mode, where the unmasked values were loaded.
                Dim connectioInfo = New ConnectionInfo() With {
                    .ClientId = ExchangeConnectionClientId.Value,
                    .ClientSecret = ExchangeConnectionClientSecret.Value,
                    .TenantId = ExchangeConnectionTenantId.Value
                }

                With New ConnectionQuery(Me.env, Me.conn)
                    .SaveConnectionInfoCalendar(connectioInfo)
                End With

                ' The change-type field is stored as the property name chosen from the list built
                ' in InitUI.
                .Setting(SettingType.Synergy, "GarlaLixCalendarDefType") =
                    RequestTypeDefault.Value
                .Setting(SettingType.Synergy, "GarlaLixCalendarDefTypeField") =
                    RequestChangeType.Value
            End If
        End With

        ' Any failure while clearing the session is ignored, so the save still counts as complete.
        Try
            Session.Clear()
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' Non-admins always end up read-only, whatever the caller passes.
    ''' </summary>
    Private Sub SetReadOnly(Optional ByVal bReadOnly As Boolean = True)

        If (Not AllowEditSettings) Then
            bReadOnly = True
        End If

        MyBase.ReadOnly = bReadOnly
    End Sub
    ''' <summary>
    ''' Runs before OnGetData and fills RequestTypes; an empty or missing result adds a "No data
    ''' found." message to the list's own error box.
    ''' </summary>
    Protected Sub lstTypes_OnQuery(sender As Object, e As EventArgs)
        GetRequestTypes()
        If RequestTypes Is Nothing OrElse RequestTypes.Count = 0 Then
            errNoDataFound.Errors.Add(term.String(6450, "No data found."))
        End If
    End Sub

    ''' <summary>
    ''' BCAction is added only when 0 or more, so the default -1 leaves it out; ID is added only
    ''' when given. CreateURL(page, 1, 5) yields the page with BCAction=1 and ID=5.
    ''' </summary>
    Private Function CreateURL(url As String, Optional BCAction As Integer = -1, Optional ID As Integer? = Nothing) As String
        Dim uc As New UrlCreator(env) With {
                .Ref = url
            }
        If BCAction >= 0 Then
            uc.Add("BCAction", BCAction)
        End If
        If ID.HasValue Then
            uc.Add("ID", ID)
        End If
        Return uc.ToString()
    End Function

    ''' <summary>
    ''' Emits one row per request type in the sorted order from GetRequestTypes; it does nothing
    ''' when OnQuery found no list.
    ''' </summary>
    Protected Sub lstTypes_OnGetData(sender As Object, e As EventArgs)
        If RequestTypes IsNot Nothing Then
            Dim index As Integer = 0
            With lstTypes
                For Each type In RequestTypes
                    Dim url As Object
                    .RowStart(index)
                    ' Only in View mode is the ID a link to the request type maintenance page,
                    ' opened with BCAction 1 for that ID.
                    If Action.Value = PageModes.View Then
                        url = CreateURL(PAGE_MAINT_REQUEST_TYPE, 1, type.ID)
                        .RowCellRef(type.ID, url, "", "")
                    Else
                        .RowCell(type.ID, "", True)
                    End If
                    .RowCell(type.Description, "", True)
                    .RowCellTerm(type.ShowAsTermId, type.ShowAsDescription, 0, "")
                    .RowCellCheck(type.UsePriority)

                    ' The invite cell holds a check icon for a direct invite and a clock icon for
                    ' a later one, separated by a space when both apply.
                    Dim invite As String = ""
                    If type.InviteContactPerson Then
                        If invite.Length > 0 Then
                            invite = invite & " "
                        End If
                        invite = invite & String.Format("<img src=""images/check.svg"" alt=""{0}"" title=""{1}"" />", term.String(30279, "Directly"), term.String(30279, "Directly"))
                    End If
                    If type.InviteLater Then
                        If invite.Length > 0 Then
                            invite = invite & " "
                        End If
                        invite = invite & String.Format("<img src=""images/clock.svg"" alt=""{0}"" title=""{1}"" />", term.String(40968, "Later"), term.String(40968, "Later"))
                    End If
                    .RowCell(invite, "", False)

                    .RowCellCheck(type.SynergyLeading)

                    ' A colour block is drawn only when colour use is on and both the raw colour
                    ' and its resolved value are non-blank; otherwise a blank cell keeps the
                    ' columns aligned.
                    Dim colour = Settings.GetColour(type.Color)
                    If type.UseColor AndAlso
                            (Not String.IsNullOrWhiteSpace(type.Color.Value)) AndAlso
                            (Not String.IsNullOrWhiteSpace(colour)) Then
                        .RowCell("<div style=""width: 100%; background-color: " & colour & """>&nbsp;</div>", "", False)
                    Else
                        .RowCellSpace(1, "")
                    End If
                    .RowEnd()
                    index += 1
                Next
            End With
        End If
    End Sub

    Private Sub GetRequestTypes()
        Dim query As New RequestTypesQuery(Me.env, Me.conn)
        ' The loaded list is then sorted by description for display.
        RequestTypes = query.GetRequestTypes(-1)
        If RequestTypes IsNot Nothing AndAlso RequestTypes.Count > 0 Then

            Me.RequestTypes = RequestTypes.OrderBy(Function(x) x.Description).ToList
        End If
    End Sub


    ''' <summary>
    ''' Returns True only if ErrorMsg holds no errors at the end; validation controls add their
    ''' messages there.
    ''' </summary>
    Private Function ValidateSettings() As Boolean
        If AllowEditSettings Then
            ' The checkbox is inverted, so unchecked means the calendar is disabled and all
            ' validation is skipped.
            If Not DisableCalendar.Value Then
                Return True
            End If

            ' The start date and the users free field are required; the helper reports missing or
            ' out-of-range input.
            ValidateSetting(cfCalendarStartDate, CalendarStartDate)
            ValidateSetting(cfUsersCalendar, UsersCalendar)


            If UsersCalendar.Value IsNot Nothing AndAlso
                    UsersCalendar.Value <> "1" AndAlso
                    UsersCalendar.Value <> "2" AndAlso
                    UsersCalendar.Value <> "3" AndAlso
                    UsersCalendar.Value <> "4" AndAlso
                    UsersCalendar.Value <> "5" Then
                With UsersCalendar
                    If .Value Is Nothing Then
                        .Valid = False
                        If String.IsNullOrWhiteSpace(cfUsersCalendar.CaptionSuffix) Then
                            .ValidationError = term.ConstructTerm(20006, "Invalid", cfUsersCalendar.CaptionID, ":" & cfUsersCalendar.Caption)
                        Else
                            .ValidationError = term.ConstructTerm(20006, "Invalid", cfUsersCalendar.CaptionID, ":" & cfUsersCalendar.Caption, cfUsersCalendar.CaptionSuffixID, "-" & cfUsersCalendar.CaptionSuffix)
                        End If
                        ErrorMsg.Errors.Add(.ValidationError)
                    End If
                End With

            End If

            ' Error count is taken before checking the connection fields, so the Graph test below
            ' runs only when those four fields added no new errors.
            Dim errorCount = ErrorMsg.Errors.Count

            ValidateSetting(cfTenantId, ExchangeConnectionTenantId)
            ValidateSetting(cfClientId, ExchangeConnectionClientId)
            ValidateSetting(cfClientSecret, ExchangeConnectionClientSecret)
            ValidateSetting(cfEmailDomainCalendar, EmailDomainCalendar)

            If ErrorMsg.Errors.Count = errorCount Then
                Dim connectioInfo = New ConnectionInfo() With {
                        .ClientId = ExchangeConnectionClientId.Value,
                        .ClientSecret = ExchangeConnectionClientSecret.Value,
                        .TenantId = ExchangeConnectionTenantId.Value
                    }
                Dim logger = New Infra.Logger(Me.env, False, Infra.Logger.Modes.CalenderAll)
                ' A test context is built from the entered, not the stored, credentials, so the
                ' check reflects what is about to be saved.
                Dim context = Infra.O365Context.CreateForTest(Me.env, Me.conn, connectioInfo, False)
                Dim svc = New Infra.GraphService(context, logger)

                Try
                    ' The async test is waited on synchronously because page loading here is
                    ' synchronous; a False result and an exception both become error messages.
                    If Not svc.TestConnectionAsync().GetAwaiter().GetResult() Then
                        ErrorMsg.Errors.Add("Error validating the connection to Microsoft Graph.")
                    End If
                Catch ex As Exception
                    ' The inner exception's message is appended when present, since it often
                    ' carries the actual failure reason.
                    ErrorMsg.Errors.Add("Error validating the connection to Microsoft Graph: " & ex.Message & ". " & ex.InnerException?.Message)
                End Try


            End If

            ' Both request type fields are checked after the connection test, so their errors
            ' appear together with any Graph error.
            ValidateSetting(cfRequestTypeDefault, RequestTypeDefault)
            ValidateSetting(cfRequestChangeType, RequestChangeType)

        End If

        Return ErrorMsg.Errors.Count = 0
    End Function


    ''' <summary>
    ''' Delegates to the shared helper, passing this page's ErrorMsg so every failure is counted by
    ''' ValidateSettings.
    ''' </summary>
    Private Sub ValidateSetting(ByVal cardField As Exact.Web.UI.Controls.CardField, ByRef inputObject As Exact.Web.UI.Controls.BaseValidatedControl)
        UIHelpers.ValidateSetting(Me.env, cardField, inputObject, Me.ErrorMsg)
    End Sub

#End Region

End Class
