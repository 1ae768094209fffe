' Runs a step-by-step page that merges a stored definition's template into documents. The Input
' step collects the selection values, the template file and the output format. Confirmation shows
' those choices read-only, and Preview or Generate runs the DocumentGenerator, then shows the
' created documents, streams a file or redirects. Between requests, the hidden UIAction and
' PreviousUIAction values carry the step, and a serializable GenerateConfigurationStorage in
' ViewState maps control IDs to the captured values. Page_Load works in a fixed order: access
' check, definition load, restoring the configuration, building controls in InitUI, validation
' that may fall back to Input, generation, UpdateUI, then saving the state. Integration mode, set
' when an integration page ID is present, replaces the selection fields with one fixed value or
' with a cached search subquery.
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports Exact.Data
Imports RalnoNo.Merge
Imports RalnoNo.Actions
Imports RalnoNo.Actions.Enums
Imports Exact.Web.Standard

Partial Public Class RalnoNoGenerate
	Inherits Base

#Region "Properties"

	''' <summary>
	''' The members are consecutive integers starting at 0 for Input. UpdateUI computes the previous
	''' and next step as Action minus or plus one, and the step travels through UIAction as an
	''' integer, so the order of these members must stay as it is.
	''' </summary>
	Private Enum Actions
		Input
		Confirmation
		Preview
        Generate
	End Enum

    ''' <summary>
    ''' Current step for this request. It is read from UIAction and may be changed by the automatic
    ''' skip, by a validation failure or by the generation result. It is written back to UIAction at
    ''' the end of Page_Load.
    ''' </summary>
    Private Action As Actions = Actions.Input
    ''' <summary>
    ''' Step of the previous request, read from PreviousUIAction. GetValueForSelectionField uses the
    ''' pair (Action, PreviousAction) to decide when posted values are captured.
    ''' </summary>
    Private PreviousAction As Actions = Actions.Input
    ''' <summary>
    ''' Loaded in Page_Load, which redirects before any other use when it is missing or in
    ''' development or archived status. GenerateDocuments changes its attachment list, Status and
    ''' SkipResult.
    ''' </summary>
    Private Definition As Definition
    Private WithEvents Generator As Merge.DocumentGenerator
	''' <summary>
	''' True when a validated integration page ID remains after Page_Load's checks. It switches the
	''' selection fields to the integration field and makes GetIntegrationMode add the filter.
	''' </summary>
	Private IntegrationMode As Boolean = False
	''' <summary>
	''' Error count after the access check. ValidateInput compares the current count against it, so
	''' only errors added afterwards send the user back to Input.
	''' </summary>
	Private ValidationInitialErrorsCount As Object = 0
	''' <summary>
	''' Set when Page_Load skips the Input step on its own. UpdateUI then hides the Previous button
	''' on every later step.
	''' </summary>
	Private DirectBevestigen As Boolean = False

	''' <summary>
	''' Backing field for DataHelper, created on first use.
	''' </summary>
	Private mDataHelper As General.DataHelper = Nothing


    ''' <summary>
    ''' Restored from ViewState early in Page_Load and stored back at its end. It holds the values
    ''' captured between steps, keyed by control ID.
    ''' </summary>
    Private GenerateConfiguration As GenerateConfigurationStorage = Nothing

    ''' <summary>
    ''' Creates the helper on first access from the page's connection and environment, then returns
    ''' the same instance for the rest of the request.
    ''' </summary>
    Private ReadOnly Property DataHelper As General.DataHelper
        Get
            If mDataHelper Is Nothing Then
                mDataHelper = New General.DataHelper(conn, env)
            End If
            Return mDataHelper
        End Get
    End Property

#End Region							 

#Region "Events"

	''' <summary>
	''' Settings read by the Base page, assigned during Init so they are in place before Page_Load
	''' runs.
	''' </summary>
	Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
		MultiBrowserSupport = True
		AppUserLicenseType = Exact.Common.UserLicenseType.Normal
		AppSecurityLevel = 10
		IgnoreCallStack = True
		RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.Off
	End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' When the access check throws, its message is shown and every section and button is
        ' hidden. The page is made read-only and UIAction stays at Input, so none of the later
        ' load steps run. The baseline error count is recorded only when the check returns
        ' normally.
        Try
            General.Security.HasWordMergeAccess(env, errMsg)
            ValidationInitialErrorsCount = errMsg.Errors.Count
        Catch ex As Exception
            errMsg.Errors.Add(ex.Message)
            crDefinition.Visible = False
            crTemplateDocument.Visible = False
            crSelectionFields.Visible = False
            crIntegrationFields.Visible = False
            crOutputFormats.Visible = False
            crConfirmation.Visible = False
            crGenerate.Visible = False

            btnPrevious.Visible = False
            btnNext.Visible = False
            btnPreview.Visible = False
            btnGenerate.Visible = False

            UIAction.Value = CInt(Actions.Input)
            Me.ReadOnly = True

            Exit Sub
        End Try

        ' Replaces the request value with the value read back from RalnoNoDefs for that ID, so the
        ' rest of the page works with what the lookup returned.
        If DefinitionID.Value IsNot Nothing Then
            DefinitionID.Value = DataHelper.SingleValue("RalnoNoDefs", "ID", DefinitionID.Value, "ID")
        End If

        ' Converts the posted integers back to the enum. They are later overridden when no stored
        ' configuration exists.
        Action = CType(UIAction.Value, Actions)
        PreviousAction = CType(PreviousUIAction.Value, Actions)


        Dim DocFunctionsInc As New Exact.Documents.Common.DocFunctionsInc(env)
        Definition = DefinitionHelpers.GetDefinition(DefinitionID.Value, conn, True, True, Not DocFunctionsInc.StandardDocStructure)

        ' Generation is refused for a missing definition or one in development or archived status.
        ' The user is sent back to the menu instead.
        If DefinitionID.Value Is Nothing OrElse Definition Is Nothing OrElse Definition.Status = Definition.DefinitionStatus.Development OrElse Definition.Status = Definition.DefinitionStatus.Archived Then
            RedirectClient("RalnoNoMenu.aspx", True)
            Exit Sub 'QUIT!
        End If

        ' Both the general page access and the definition's own role and level rules must pass.
        If Not (General.Security.HasPageAccess(env) AndAlso DefinitionHelpers.IsValidUserRoleAndLevel(Definition, env)) Then
            AccessDenied()
            Exit Sub 'QUIT!
        End If

        ' The integration ID and the search-cache ID go through the same table lookup as
        ' DefinitionID.
        If iid.Value IsNot Nothing Then
            iid.Value = DataHelper.SingleValue("RalnoNoIntegrationPages", "ID", iid.Value, "ID")
        End If

        If mc.Value IsNot Nothing Then
            mc.Value = DataHelper.SingleValue("RalnoNoSearchMergeCache", "ID", mc.Value, "ID")
        End If

        ' An integration ID with neither a direct value (ival) nor a search cache (mc) gives
        ' nothing to filter by. It is cleared, so the normal selection fields are used.
        If iid.Value IsNot Nothing AndAlso ival.Value Is Nothing AndAlso mc.Value Is Nothing Then
            'Reset because not existing
            iid.Value = Nothing
        End If

        IntegrationMode = (iid.Value IsNot Nothing)

        'Get Generate Configuration
		If ViewState("GenerateConfiguration") IsNot Nothing Then
			' TryCast gives Nothing when the stored object has another type, which then falls into
			' the reset below.
			GenerateConfiguration = TryCast(ViewState("GenerateConfiguration"), GenerateConfigurationStorage)
		End If
		' Without a stored configuration, as on the first request or when ViewState is lost, the
		' posted step is ignored and the user starts again at Input with an empty value map.
		If GenerateConfiguration Is Nothing Then
			Action = Actions.Input
			GenerateConfiguration = New GenerateConfigurationStorage
		End If

		' Skips Input when there is nothing to choose: no enabled selection fields, exactly one
		' output format and exactly one template file. For example, formats [Docx] with one
		' attachment store rblOutput = Docx and rblAttachment = 0, then jump to Confirmation
		' before InitUI builds the controls. InitUI therefore renders the confirmation view with
		' these values.
		If Action = Actions.Input AndAlso Not HaveEnabledSelectionFields() AndAlso Definition.Outputformats.Count = 1 AndAlso Definition.TemplateDocument.AttachmentList.Count = 1 Then
			AddKeyToConfigurationSelectionValues("rblOutput", Definition.Outputformats.First.Format)
			AddKeyToConfigurationSelectionValues("rblAttachment", 0)
			Action = Actions.Confirmation
			DirectBevestigen = True
		End If

		'InitUI
		InitUI()

		'ValidateInput
		ValidateInput()

        'Generate
        If Action = Actions.Preview OrElse Action = Actions.Generate Then
            ' Generation runs after InitUI and ValidateInput for two reasons. The merge
            ' configuration reads the controls InitUI created, and a validation failure has
            ' already reset Action to Input, which skips this block.
            AsposeLoader.EnsureLoaded()
            GenerateDocuments()

            ' Runs two collections around a wait for pending finalizers, so objects freed during
            ' generation and finalized in between are reclaimed within this request.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.Collect()
        End If

        ' Runs after generation so the buttons match the final Action, which generation may have
        ' reset to Input.
        UpdateUI()

        WaitMessageStart()

        ' Saves the final step for the next postback. PreviousUIAction then receives the same
        ' value, so the next request knows which step it came from.
        UIAction.Value = CInt(Action)

		If ViewState("GenerateConfiguration") Is Nothing Then
			ViewState.Add("GenerateConfiguration", GenerateConfiguration)
		Else
			ViewState("GenerateConfiguration") = GenerateConfiguration
        End If

        PreviousUIAction.Value = UIAction.Value
    End Sub

    ''' <summary>
    ''' True only when the definition has at least one enabled selection field. A Nothing or empty
    ''' list gives False.
    ''' </summary>
    Private Function HaveEnabledSelectionFields() As Boolean
        Return (Definition.SelectionFields IsNot Nothing AndAlso Definition.SelectionFields.Count > 0 AndAlso
                Definition.SelectionFields.Any(Function(x) x.Enabled))
    End Function

    Private Sub UpdateUI()
		'previous en next acties bepalen
		Dim PreviousActionint As Integer = 0
		' The previous step is Action - 1, except at Input, where it stays 0. The next step is
		' Action + 1, except at Confirmation, where it stays 0. Example: at Preview (2), Previous
		' posts 1. At Input (0), Next posts 1.
		Dim NextActionint As Integer = 0
		If Action <> Actions.Input Then
			PreviousActionint = Action - 1
		End If
		If Action <> Actions.Confirmation Then
			NextActionint = Action + 1
		End If

		' Previous and Next set UIAction on the client and submit the page. Generate and Preview
		' run client-side script functions instead.
		Me.btnPrevious.OnClick = $"SysSet('UIAction', {PreviousActionint}); SysSubmit(1);"
		Me.btnNext.OnClick = $"SysSet('UIAction', {NextActionint}); SysSubmit(1);"
		Me.btnGenerate.OnClick = "GenerateDocuments();"
		Me.btnPreview.OnClick = "GenerateDocumentsPreview();"
		' The Close button navigates to ReferenceURL only when IsLocalReferenceUrl accepts it. The
		' value is JavaScript-string-encoded because it is placed inside a quoted script literal.
		If ReferenceURL.Value IsNot Nothing AndAlso IsLocalReferenceUrl(CStr(ReferenceURL.Value)) Then
			Me.btnClose.OnClick = $"document.location='{System.Web.HttpUtility.JavaScriptStringEncode(CStr(ReferenceURL.Value))}';"
		End If

		' Sets which buttons each step shows. Previous stays hidden after an automatic skip to
		' Confirmation.
		If Action = Actions.Input Then
			btnPrevious.Visible = False
			btnNext.Visible = True
			btnGenerate.Visible = False
			btnPreview.Visible = False
		ElseIf Action = Actions.Confirmation Then
			btnPrevious.Visible = Not DirectBevestigen
			btnNext.Visible = False
			btnGenerate.Visible = True
			btnPreview.Visible = Not Definition.SkipPreview
		ElseIf Action = Actions.Preview Then
			btnPrevious.Visible = Not DirectBevestigen
			btnNext.Visible = False
			btnGenerate.Visible = True
			btnPreview.Visible = False
		ElseIf Action = Actions.Generate Then
			btnPrevious.Visible = Not DirectBevestigen
			btnNext.Visible = False
			btnGenerate.Visible = False
			btnPreview.Visible = False
		End If

		' Definitions not in Released status never offer Generate. Preview is then shown on every
		' step after Input, which overrides the SkipPreview rule above.
		If Definition.Status <> Definition.DefinitionStatus.Released Then
			btnGenerate.Visible = False
			btnPreview.Visible = Action <> Actions.Input
		End If
	End Sub


	Private Sub InitUI()
        ' Appends the definition title to the header caption, plus a test-mode marker when the
        ' definition is in Test status.
        hdr.CaptionSuffix = ":" & term.ConstructTerm(330, "Generate", 0, Definition.Title)
        If Definition.Status = Definition.DefinitionStatus.Test Then
            hdr.CaptionSuffix += " (" & term.String(421058, "Test mode") & ")"
        End If
        DefinitionTitle.Value = Definition.Title
        ' The description field is hidden when the description is Nothing or empty.
        If Definition.Description Is Nothing OrElse Definition.Description.Length = 0 Then
            cfDefinitionDescription.Visible = False
        Else
            DefinitionDescription.Caption = Definition.Description
		End If

		litGenerating.Text = term.String(6469, "One moment please...")

		hbDefinition.navigateURL = $"RalnoNoDefinition.aspx?BCAction=1&ID={Definition.ID}"

		cfDefinitionInTest.Visible = (Definition.Status = Definition.DefinitionStatus.Test)

		' Builds either the integration field or the selection fields, never both. Each helper
		' hides the other's section.
		If IntegrationMode Then
			InitUI_IntegrationFields()
		Else
			InitUI_SelectionFields()
		End If

		' Builds the template and output-format choices on every step. Their placement depends on
		' Action.
		InitUI_TemplateAttachment()

		InitUI_OutputFormats()

		InitUI_Confirmation()
	End Sub

	''' <summary>
	''' Only the Confirmation step gets the Edit-in-Word and Open-single options. Their defaults
	''' come from the user's global settings.
	''' </summary>
	Private Sub InitUI_Confirmation()
		If Action = Actions.Confirmation Then
			cbEditWord.Value = CBool(env.Setting(Exact.Core.SettingType.User_Global, "RalnoNoOpenWordLink"))
            cbOpenSingle.Value = CBool(env.Setting(Exact.Core.SettingType.User_Global, "RalnoNoOpenSingle"))

            ' In Test status both options are hidden and forced to False, so GenerateDocuments
            ' neither adds Word links nor opens a single document.
            If Definition.Status = Definition.DefinitionStatus.Test Then
                cfEditWord.Visible = False
                cfOpenSingle.Visible = False

                cbEditWord.Value = False
                cbOpenSingle.Value = False
            Else
                ' Resolves the selected output format first, because both visibility checks below
                ' read Selectedoutputformat.
                ValidateInput_OutputFormat()

                ' Open-single is offered only when the selected format has a Document set.
                ' Otherwise the option is hidden and cleared.
                If Definition.Selectedoutputformat IsNot Nothing AndAlso Definition.Selectedoutputformat.Document IsNot Nothing Then
                    cfOpenSingle.Visible = True
                Else
                    cfOpenSingle.Visible = False

                    cbOpenSingle.Value = False
                End If

                ' Edit-in-Word is offered only when the selected format is Docx and Docx is among
                ' the definition's formats. Any other case hides and clears it.
                If Definition.Outputformats IsNot Nothing AndAlso Definition.Outputformats.Any(Function(x) x.Format = Enums.DocumentFormat.Docx) AndAlso Definition.Selectedoutputformat IsNot Nothing AndAlso Definition.Selectedoutputformat.Format = Enums.DocumentFormat.Docx Then
                    cfEditWord.Visible = True
                Else
                    cfEditWord.Visible = False
                    cbEditWord.Value = False
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' A form value takes precedence over a query-string value of the same name. Nothing is
    ''' returned when the name is in neither.
    ''' </summary>
    Private Function RequestValue(Controlname As String) As Object
        If Request.Form(Controlname) IsNot Nothing Then
            Return Request.Form(Controlname)
        ElseIf Request.QueryString(Controlname) IsNot Nothing Then
            Return Request.QueryString(Controlname)
        Else
            Return Nothing
        End If
    End Function
#End Region


#Region "UI Generate Selection Fields"

    ''' <summary>
    ''' Replaces the selection fields in integration mode with one read-only field. Its caption
    ''' comes from the integration page row, and its value is either idesc or a "based on search
    ''' results" text when a search cache is used.
    ''' </summary>
    Private Sub InitUI_IntegrationFields()
        crSelectionFields.Visible = False

        'Prepare Query
        Dim Qb As New QueryBuilder(conn)
        Qb.Top = 1
        Qb.Select = "Caption, CaptionTermID"
        Qb.From = "RalnoNoIntegrationPages"
        ' Parameter 1 is bound to iid.Value in the Query call below, which returns the first row
        ' as a record.
        Qb.AppendWhereParameter("ID", 1)
		' Execute The Query; its one row is read as a record (caption, term ID).
		Dim Value = conn.Query(Qb, iid.Value, EDLQueryOptions.Record)

		'Wrong Agresso ASPX page
		If Value Is Nothing Then
            ' No matching integration page row means the whole integration section is hidden.
            crIntegrationFields.Visible = False
            Exit Sub
        End If

        ' Value(0) is the caption and Value(1) the caption term ID, in the order of the Select
        ' list.
        Dim General = New CardField() With {.ID = "cfIntegrationFields", .Caption = Value(0), .CaptionID = Value(1)}
        Dim Input = New InputField() With {.ID = "ifIntegrationFields", .ReadOnly = True}
		If mc.Value Is Nothing Then
			Input.Value = idesc.Value
		Else
			Input.Value = term.String(421201, "Based on searchresults")
		End If
		General.Controls.Add(Input)

		' On Input the field goes into the integration section. On later steps it is shown among
		' the confirmation fields.
		If Action = Actions.Input Then
			csIntegrationFields.Controls.Add(General)
		Else
			csConfirmation.Controls.Add(General)
		End If
    End Sub

	''' <summary>
	''' Inserts or overwrites the entry for ID, so a later capture always replaces an earlier one.
	''' </summary>
	Private Sub AddKeyToConfigurationSelectionValues(ByVal ID As String, oValue As Object)
		If Not GenerateConfiguration.SelectionValues.ContainsKey(ID) Then
			GenerateConfiguration.SelectionValues.Add(ID, oValue)
		End If
		GenerateConfiguration.SelectionValues(ID) = oValue
	End Sub

	''' <summary>
	''' Values are re-read from the request only on postbacks that cross between Input and
	''' Confirmation, in either direction, since AndAlso binds tighter than OrElse. Input to
	''' Confirmation (1, 0) captures what the user entered. Confirmation to Input (0, 1) captures
	''' the hidden fields the confirmation view posts under the original IDs. Every other request
	''' reuses the stored value, and Nothing is returned for a value never captured.
	''' </summary>
	Private Function GetValueForSelectionField(ID As String) As Object
		If IsPostBack Then
			If Action = Actions.Confirmation AndAlso PreviousAction = Actions.Input OrElse Action = Actions.Input AndAlso PreviousAction = Actions.Confirmation Then
				'go to confirmation page
				Dim v As Object = RequestValue(ID)

				AddKeyToConfigurationSelectionValues(ID, v)
			End If
		End If

		If GenerateConfiguration.SelectionValues.ContainsKey(ID) Then
			Return GenerateConfiguration.SelectionValues(ID)
		End If

		Return Nothing
	End Function

    ''' <summary>
    ''' Builds one CardField per enabled selection field, with the control chosen by Topic. On Input
    ''' the editable control uses ID "if"+normalized ID. On later steps that control gets the suffix
    ''' "conf" and is made read-only, and a hidden InputField under the unsuffixed ID carries the
    ''' value. That hidden field is what GetValueForSelectionField reads when the user goes back.
    ''' </summary>
    Private Sub InitUI_SelectionFields()
        crIntegrationFields.Visible = False

        If Not HaveEnabledSelectionFields() Then
            crSelectionFields.Visible = False
            Exit Sub
        End If

        Dim ControlID As String = ""
        Dim ControlSuffix As String = ""
        ' The suffix is added only after Input, so the editable and hidden controls do not share
        ' an ID on the confirmation view.
        If Action <> Actions.Input Then
            ControlSuffix = "conf"
        End If


        'Generate Selection
        For Each sf In Definition.SelectionFields.Where(Function(x) x.Enabled)
            ' Reset for each field, so a topic matched by no Case leaves it empty and gets no
            ' hidden field.
            ControlID = ""

            'MainSection
            Dim cf As New CardField() With {.ID = CreateClientControlName(sf.ID, False), .Caption = sf.Caption, .CaptionID = sf.CaptionID}

            Select Case sf.Topic
                Case SelectionField.Topics.Employee, SelectionField.Topics.Creditor, SelectionField.Topics.Debtor
                    'Browse - ReferenceNumber
                    Dim BrowseField As New BrowseField()
                    With BrowseField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                        .EnableQuickSearch = False
                        .StandardBrowser = StandardBrowser.Customer
                    End With
                    If sf.SelectionCriteria IsNot Nothing AndAlso sf.SelectionCriteria.Length > 0 Then
                        BrowseField.BrowserWhereClause = sf.SelectionCriteria
                    End If
                    ' Creditor and Employee join an extra crdnr condition to any definition
                    ' criteria with " and ". Example: criteria "x = 1" become "x = 1 and crdnr is
                    ' not null and crdnr <> '000000'". Without criteria, only the crdnr condition
                    ' is used.
                    If sf.Topic = SelectionField.Topics.Creditor Then
                        'Creditor
                        If BrowseField.BrowserWhereClause IsNot Nothing AndAlso BrowseField.BrowserWhereClause.Length > 0 Then
                            BrowseField.BrowserWhereClause += " and "
                        End If
                        BrowseField.BrowserWhereClause += "crdnr is not null and crdnr <> '000000'"
                    ElseIf sf.Topic = SelectionField.Topics.Employee Then
                        'Employee
                        If BrowseField.BrowserWhereClause IsNot Nothing AndAlso BrowseField.BrowserWhereClause.Length > 0 Then
                            BrowseField.BrowserWhereClause += " and "
                        End If
                        BrowseField.BrowserWhereClause += "crdnr is not null and crdnr <> '000000'"
                    End If

                    ' ControlID is captured before the suffix is appended, so the hidden field
                    ' gets the unsuffixed ID that the value map is keyed by.
                    If Action <> Actions.Input Then
                        ControlID = BrowseField.ID
                    End If
                    BrowseField.ID &= ControlSuffix
                    cf.Controls.Add(BrowseField)

                Case SelectionField.Topics.Assortment
                    'Combo - ItemAssortment
                    Dim ComboBox As New ComboBox()
                    With ComboBox
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                        ' The combo's entries come from this query as value/description pairs
                        ' ordered by description.
                        .listvalues = "select Assortment, Description from ItemAssortment order by Description"
                    End With

                    If Action <> Actions.Input Then
                        ControlID = ComboBox.ID
                    End If
                    ComboBox.ID &= ControlSuffix
                    cf.Controls.Add(ComboBox)

                Case SelectionField.Topics.ContactPerson
                    'Browse - ReferenceContact
                    Dim BrowseField As New BrowseField()
                    With BrowseField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                        .EnableQuickSearch = False
                    End With

                    ' With a linked selection field, the contact browser passes that field's input
                    ' control (unsuffixed ID) as parameter cmp_wwn.
                    If sf.LinkToSelection IsNot Nothing Then
                        'Contact selected account
                        BrowseField.StandardBrowser = StandardBrowser.CRMContact
                        Dim fi = New BrowseFieldParam() With {.ControlID = CreateClientControlName(sf.LinkToSelection.ID, True), .Name = "cmp_wwn"}
                        BrowseField.Params.Add(fi)
                    Else
                        'Show all contacts
                        BrowseField.BrowserName = "RequestAllContacts"
                        ' Without a link, a generic browser lists all contacts. RefSQL resolves
                        ' the stored contact ID to a last name for display.
                        BrowseField.BrowserResultColumns = "cicntp.cnt_id,cicntp.cnt_l_name"
                        BrowseField.RefSQL = "select cnt_l_name from cicntp where cnt_id = @P1"
                        BrowseField.RefURL = "CRMContactCard.aspx?ContactID="
                    End If

                    BrowseField.RefShowKey = False
                    BrowseField.InputHidden = True

                    If sf.SelectionCriteria IsNot Nothing AndAlso sf.SelectionCriteria.Length > 0 Then
                        BrowseField.BrowserWhereClause = sf.SelectionCriteria
                    End If

                    BrowseField.InputHidden = True

                    If Action <> Actions.Input Then
                        ControlID = BrowseField.ID
                    End If
                    BrowseField.ID &= ControlSuffix
                    cf.Controls.Add(BrowseField)

                Case SelectionField.Topics.Project
                    'Browse - ReferenceProject
                    Dim BrowseField As New BrowseField()
                    With BrowseField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                        .EnableQuickSearch = False
                        .StandardBrowser = StandardBrowser.Project
                    End With
                    If sf.SelectionCriteria IsNot Nothing AndAlso sf.SelectionCriteria.Length > 0 Then
                        BrowseField.BrowserWhereClause = sf.SelectionCriteria
                    End If

                    If Action <> Actions.Input Then
                        ControlID = BrowseField.ID
                    End If
                    BrowseField.ID &= ControlSuffix
                    cf.Controls.Add(BrowseField)

                Case SelectionField.Topics.Account
                    'Browse - ReferenceAccount
                    Dim BrowseField As New BrowseField()
                    With BrowseField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                        .EnableQuickSearch = False
                        .StandardBrowser = StandardBrowser.Accounting
                    End With
                    If sf.SelectionCriteria IsNot Nothing AndAlso sf.SelectionCriteria.Length > 0 Then
                        BrowseField.BrowserWhereClause = sf.SelectionCriteria
                    End If

                    If Action <> Actions.Input Then
                        ControlID = BrowseField.ID
                    End If
                    BrowseField.ID &= ControlSuffix
                    cf.Controls.Add(BrowseField)

                Case SelectionField.Topics.Request, SelectionField.Topics.ParentProject
                    'Browse - ReferenceOperation / ReferenceProjectActivity
                    Dim BrowseField As New BrowseField()
                    With BrowseField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                        .EnableQuickSearch = False
                        .StandardBrowser = StandardBrowser.Activities
                    End With
                    If sf.SelectionCriteria IsNot Nothing AndAlso sf.SelectionCriteria.Length > 0 Then
                        BrowseField.BrowserWhereClause = sf.SelectionCriteria
                    End If
                    ' ParentProject additionally limits the list to projects that some project
                    ' names as its ParentProject, joined to any criteria with " and ".
                    If sf.Topic = SelectionField.Topics.ParentProject Then
                        If BrowseField.BrowserWhereClause IsNot Nothing AndAlso BrowseField.BrowserWhereClause.Length > 0 Then
                            BrowseField.BrowserWhereClause += " and "
                        End If
                        BrowseField.BrowserWhereClause += "PrProject.ProjectNr in (select ParentProject from PrProject)"
                    End If
                    If Action <> Actions.Input Then
                        ControlID = BrowseField.ID
                    End If
                    BrowseField.ID &= ControlSuffix
                    cf.Controls.Add(BrowseField)

                Case SelectionField.Topics.Item
                    'Browse - ReferenceItem
                    Dim BrowseField As New BrowseField()
                    With BrowseField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                        .EnableQuickSearch = False
                        .StandardBrowser = StandardBrowser.Item
                    End With
                    If sf.SelectionCriteria IsNot Nothing AndAlso sf.SelectionCriteria.Length > 0 Then
                        BrowseField.BrowserWhereClause = sf.SelectionCriteria
                    End If

                    If Action <> Actions.Input Then
                        ControlID = BrowseField.ID
                    End If
                    BrowseField.ID &= ControlSuffix
                    cf.Controls.Add(BrowseField)

                Case SelectionField.Topics.SalesForecast
                    'Browse - ReferenceOpportunity / ReferenceOpportunity
                    Dim BrowseField As New BrowseField()
                    With BrowseField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                        .EnableQuickSearch = False
                    End With
                    ' Opportunities use a named browser with their own result columns instead of a
                    ' standard browser.
                    BrowseField.BrowserName = "Opportunities"
                    BrowseField.BrowserResultColumns = "o.Code,o.Description"
                    BrowseField.InputHidden = True
                    If sf.SelectionCriteria IsNot Nothing AndAlso sf.SelectionCriteria.Length > 0 Then
                        BrowseField.BrowserWhereClause = sf.SelectionCriteria
                    End If

                    If Action <> Actions.Input Then
                        ControlID = BrowseField.ID
                    End If
                    BrowseField.ID &= ControlSuffix
                    cf.Controls.Add(BrowseField)

                Case SelectionField.Topics.Date
                    'Date
                    Dim DateField As New DateField()
                    With DateField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                    End With

                    If Action <> Actions.Input Then
                        ControlID = DateField.ID
                    End If
                    DateField.ID &= ControlSuffix
                    cf.Controls.Add(DateField)

                Case SelectionField.Topics.DateRange
                    'Daterange
                    Dim DateRange = New DateRange() With {.ID = CreateClientControlName(sf.ID, True), .AllowEmpty = False, .ShowQuickSelect = True}
                    ' A date range stores two values, keyed by the control ID plus "$From" and
                    ' "$To", each captured and restored separately.
                    DateRange.ValueFrom = GetValueForSelectionField(DateRange.ID & "$From")
                    DateRange.ValueTo = GetValueForSelectionField(DateRange.ID & "$To")

                    If Action <> Actions.Input Then
                        ControlID = DateRange.ID
                    End If
                    DateRange.ID &= ControlSuffix
                    cf.Controls.Add(DateRange)

                Case SelectionField.Topics.Double
                    'InputField - Quantity
                    Dim InputField As New InputField()
                    With InputField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        ' Numeric input validated against the named validation domain.
                        .ValidationAs = ValidationAs.Numeric
                        .ValidationDomain = "8NumberPrec2Signed"
                        .AllowEmpty = False
                    End With

                    If Action <> Actions.Input Then
                        ControlID = InputField.ID
                    End If
                    InputField.ID &= ControlSuffix
                    cf.Controls.Add(InputField)

                Case SelectionField.Topics.Integer, SelectionField.Topics.Text
                    'InputField - Text / Code
                    If sf.SelectionValues Is Nothing OrElse sf.SelectionValues.Count = 0 Then
                        Dim InputField As New InputField()
                        With InputField
                            .ID = CreateClientControlName(sf.ID, True)
                            .Value = GetValueForSelectionField(.ID)
                            .AllowEmpty = False

                            ' Integer fields accept only digits. Text fields are 30 wide with a
                            ' maximum length of 255.
                            If sf.Topic = SelectionField.Topics.Integer Then
                                .ValidationAs = ValidationAs.Numbers
                            Else
                                .InputSize = "30"
                                .MaxLength = "255"
                            End If
                        End With

                        If Action <> Actions.Input Then
                            ControlID = InputField.ID
                        End If
                        InputField.ID &= ControlSuffix
                        cf.Controls.Add(InputField)
                    Else
                        Dim cb As New ComboBox()
                        With cb
                            .ID = CreateClientControlName(sf.ID, True)
                            .Value = GetValueForSelectionField(.ID)
                            .AllowEmpty = False
                            For Each SelectionValue In sf.SelectionValues
                                Dim li = New ListItem()
                                li.Caption = SelectionValue.Caption
                                li.CaptionID = SelectionValue.CaptionTermID
                                li.Value = SelectionValue.Value
                                .ListItems.Add(li)
                            Next
                        End With
                        If Action <> Actions.Input Then
                            ControlID = cb.ID
                        End If
                        cb.ID &= ControlSuffix
                        cf.Controls.Add(cb)
                    End If

                Case SelectionField.Topics.YesNo
                    'Checkbox
                    Dim CheckBox As New CheckBox()
                    With CheckBox
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        ' A Yes/No field defaults to True when no value has been captured.
                        .ValidationDefault = True
                    End With

                    If Action <> Actions.Input Then
                        ControlID = CheckBox.ID
                    End If
                    CheckBox.ID &= ControlSuffix
                    cf.Controls.Add(CheckBox)

                Case SelectionField.Topics.Quotation
                    'Browse - ReferenceQuotation
                    Dim BrowseField As New BrowseField()
                    With BrowseField
                        .ID = CreateClientControlName(sf.ID, True)
                        .Value = GetValueForSelectionField(.ID)
                        .AllowEmpty = False
                        .EnableQuickSearch = False
                    End With
                    ' Quotations use a named browser. RefSQL shows the quotation number for the
                    ' stored ID.
                    BrowseField.BrowserName = "QuotationData"
                    BrowseField.BrowserResultColumns = "q.ID, q.QuotationNo"

                    BrowseField.InputHidden = True

                    If sf.SelectionCriteria IsNot Nothing AndAlso sf.SelectionCriteria.Length > 0 Then
                        BrowseField.BrowserWhereClause = sf.SelectionCriteria
                    End If
                    BrowseField.RefSQL = "select QuotationNo from QuotationHeaders where ID = @P1"
                    BrowseField.RefShowKey = False


                    If Action <> Actions.Input Then
                        ControlID = BrowseField.ID
                    End If
                    BrowseField.ID &= ControlSuffix
                    cf.Controls.Add(BrowseField)

            End Select


            ' Controls(0) is the control just added for this field. It is made read-only, and a
            ' hidden field with the stored value is added under the original ID.
            If Action <> Actions.Input AndAlso ControlID.Length > 0 Then
				'Hidden field for original value
				CType(cf.Controls(0), BaseValidatedControl).ReadOnly = True
				Dim field = New InputField() With {.ID = ControlID, .Hidden = True, .Value = GetValueForSelectionField(ControlID)}
				cf.Controls.Add(field)
            End If

            ' On Input the card goes into the selection section. On later steps it goes into the
            ' confirmation section.
            If Action = Actions.Input Then
                csSelectionFields.Controls.Add(cf)
            Else
                csConfirmation.Controls.Add(cf)
            End If

        Next
    End Sub

#End Region


#Region "UI Generate Templates"
    ''' <summary>
    ''' Builds the template choice as a radio list whose values are attachment indexes. Nothing is
    ''' built when the definition has no template document ID.
    ''' </summary>
    Private Sub InitUI_TemplateAttachment()
		If Definition Is Nothing OrElse Definition.TemplateDocument Is Nothing OrElse Definition.TemplateDocument.ID Is Nothing Then
			Exit Sub
		End If

		Dim cf As New CardField()
        cf.ID = "cfAttachment"
		If Action = Actions.Input Then
            cf.Caption = "Select the template file"
            cf.CaptionID = 36757
		Else
            cf.Caption = "Template"
            cf.CaptionID = 9844
		End If

        Dim rbl As New RadioButtonList() With {.ID = "rblAttachment", .Layout = Orientation.Vertical, .AllowEmpty = False}

		Dim rblValue = GetValueForSelectionField(rbl.ID)
        For i As Integer = 0 To Definition.TemplateDocument.AttachmentList.Count - 1
            ' On Input every attachment is listed. On later steps only the stored index is listed,
            ' so the read-only list shows just the chosen file.
            If Action = Actions.Input OrElse i = rblValue Then
                Dim li = New ListItem
                li.Caption = Definition.TemplateDocument.AttachmentList(i).FileName
                li.CaptionID = 0
                li.Value = i
                rbl.ListItems.Add(li)
            End If
        Next

		' Defaults to index 0, the first attachment. A first (non-postback) request uses the
		' default, and postbacks use the captured value.
		rbl.ValidationDefault = 0
        If IsPostBack Then
            rbl.Value = rblValue

        Else
            rbl.Value = rbl.ValidationDefault
		End If

        cf.Controls.Add(rbl)

        If Action = Actions.Input Then
            csTemplateDocument.Controls.Add(cf)
        Else
            ' Later steps use the same pattern as the selection fields: a read-only list renamed
            ' with "conf" plus a hidden field under "rblAttachment" carrying the index.
            rbl.ReadOnly = True
            Dim field = New InputField() With {.ID = rbl.ID, .Hidden = True, .Value = rbl.Value}
            cf.Controls.Add(field)

            rbl.ID &= "conf"
            csConfirmation.Controls.Add(cf)
        End If
    End Sub

#End Region

#Region "UI Generate Outputformat"

    Private Sub InitUI_OutputFormats()
        ' An empty format list gets a single default Docx entry. That guarantees a format marked
        ' default for the Single call below.
        If Definition.OutputFormats.Count = 0 Then
            Definition.OutputFormats.Add(New OutputFormat() With {.Format = Enums.DocumentFormat.Docx, .IsDefault = True})
        End If
        Dim cf As New CardField()
        cf.ID = "cfOutput"
        cf.Caption = "Output format"
        cf.CaptionID = 421012

        Dim rbl As New RadioButtonList() With {.ID = "rblOutput", .Layout = Orientation.Horizontal, .AllowEmpty = False}

		Dim rblValue = GetValueForSelectionField(rbl.ID)
		For Each li In Definition.Outputformats
			' Same filtering as the template list: every format on Input, only the stored format
			' afterwards.
			If Action = Actions.Input OrElse rblValue = li.Format Then
				Dim oListItem = New ListItem
				oListItem.Caption = li.FormatByName
				oListItem.CaptionID = 0
				oListItem.Value = li.Format
				rbl.ListItems.Add(oListItem)
			End If
		Next

        ' Single throws unless exactly one output format is marked IsDefault. Any exception here
        ' escapes Page_Load.
        rbl.ValidationDefault = Definition.Outputformats.Single(Function(x) x.IsDefault).Format

        If IsPostBack Then
			rbl.Value = rblValue
		Else
            rbl.Value = rbl.ValidationDefault
		End If

        cf.Controls.Add(rbl)

        If Action = Actions.Input Then
            csOutputFormats.Controls.Add(cf)
        Else
            rbl.ReadOnly = True
            ' The hidden field keeps "rblOutput" as the posted name, so going back to Input
            ' recaptures the chosen format.
            Dim field = New InputField() With {.ID = rbl.ID, .Hidden = True, .Value = rbl.Value}
            cf.Controls.Add(field)

            rbl.ID &= "conf"
            csConfirmation.Controls.Add(cf)
        End If
    End Sub

#End Region

#Region "Validations"

	Private Sub ValidateInput()
		' Validates only on postbacks after the Input step. Any error added since the access check
		' resets Action to Input, which skips generation in Page_Load.
		If IsPostBack AndAlso Action <> Actions.Input Then

			'Specific Validation
			If Not IntegrationMode Then
                ValidateInput_SelectionValues()
            End If

			ValidateInput_OutputFormat()
			ValidateInput_TemplateAttachment()

            ' The count comparison, not the Boolean returned by ValidateInput_SelectionValues,
            ' decides the outcome.
            If errMsg.Errors.Count > ValidationInitialErrorsCount Then
				Action = Actions.Input
			End If
		End If
	End Sub

	''' <summary>
	''' A single format is selected directly. The stored rblOutput value then overrides it when it
	''' matches a format's Format. No match keeps the earlier choice, which is Nothing when there
	''' are several formats and none was selected before.
	''' </summary>
	Private Sub ValidateInput_OutputFormat()
		If Definition IsNot Nothing AndAlso Definition.OutputFormats IsNot Nothing AndAlso Definition.OutputFormats.Count <> 0 Then
			If Definition.OutputFormats.Count = 1 Then
				Definition.Selectedoutputformat = Definition.OutputFormats.First
			End If

			Dim value As Object = GetValueForSelectionField("rblOutput")
			For Each [of] In Definition.OutputFormats
				If [of].Format = value Then
					Definition.Selectedoutputformat = [of]
					Exit Sub
				End If
			Next
		End If
	End Sub

    ''' <summary>
    ''' Adds a "Mandatory" message for each validated control inside a CardField in
    ''' csSelectionFields whose Value is Nothing. When the card has a caption suffix, the suffix
    ''' becomes part of the message.
    ''' </summary>
    Private Function ValidateInput_SelectionValues() As Boolean
        Dim HasErrors = False
        If Not HaveEnabledSelectionFields() Then
            Return HasErrors
        End If

        For Each cf In csSelectionFields.Controls.OfType(Of CardField)()
            For Each bvc In cf.Controls.OfType(Of BaseValidatedControl)()
                If bvc.Value Is Nothing Then
                    HasErrors = True
                    If cf.CaptionSuffix IsNot Nothing AndAlso cf.CaptionSuffix.Length > 0 Then
                        errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 0, ":" & term.ConstructTerm(cf.CaptionID, cf.Caption, cf.CaptionSuffixID, cf.CaptionSuffix)))
                    Else
                        errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", cf.CaptionID, ":" & cf.Caption))
                    End If
                End If
            Next
        Next

        Return HasErrors
    End Function

    Private Sub ValidateInput_TemplateAttachment()
		' Checked only when the attachment count is not exactly one. The stored index must lie
		' from 0 up to count - 1. Example: with 3 attachments, 3 fails; with 0 attachments, every
		' value fails.
		If Definition IsNot Nothing AndAlso Definition.TemplateDocument IsNot Nothing AndAlso Definition.TemplateDocument.ID IsNot Nothing AndAlso Definition.TemplateDocument.AttachmentList.Count <> 1 Then
			Dim value As Object = GetValueForSelectionField("rblAttachment")
			If value Is Nothing OrElse value < 0 OrElse value >= Definition.TemplateDocument.AttachmentList.Count Then
                errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 9844, ":Template", 421262, "-Template file"))
			End If
		End If
	End Sub
#End Region

#Region "Generate"

    ''' <summary>
    ''' Combines the definition ID and selected format with either the selection-field filters or
    ''' the integration filter. Each helper returns early in the other mode.
    ''' </summary>
    Private Function GetMergeConfiguration() As MergeConfiguration
        Dim def As New MergeConfiguration
        With def
            .DefinitionID = Definition.ID
            .Format = Definition.Selectedoutputformat
        End With
        GetSelectionFields(def)
        GetIntegrationMode(def)
        Return def
    End Function

    Private Sub GetIntegrationMode(ByRef def As MergeConfiguration)
        If IntegrationMode Then
            'Ophalen ColumnName uit ID
            Dim columnname = DataHelper.SingleValue("RalnoNoIntegrationPageDefs", "IntegrationID", iid.Value, "DefID", DefinitionID.Value, "DefColumnName")
            If columnname Is Nothing Then
                Throw New Exception("ColumnName is missing!")
            End If

            Dim type = DataHelper.SingleValue("RalnoNoIntegrationPageDefs", "IntegrationID", iid.Value, "DefID", DefinitionID.Value, "DefColumnType")
            If type Is Nothing Then
                type = "N"

            End If


            ' The page ID of the integration page leads to the supported page name, which picks
            ' the key column of the subquery.
            Dim PageID = DataHelper.SingleValue("RalnoNoIntegrationPages", "ID", iid.Value, "PageID")
            If PageID Is Nothing Then
                Throw New Exception("PageID is missing!")
            End If

            Dim PageName = DataHelper.SingleValue("RalnoNoASPXSupported", "ID", PageID, "PageName")
            If PageName Is Nothing Then
                Throw New Exception("PageName is missing!")
            End If

            Dim subQuery As QueryBuilder

            ' With a search cache and a type other than "N", the filter becomes a subquery. The
            ' cached From, Where and GroupBy of the search are read first, and a second query is
            ' built that selects the key column.
            If mc.Value IsNot Nothing AndAlso type <> "N" Then
                'This means it's a subquery!
                'Retrieve Subquery
                subQuery = New QueryBuilder(conn)
                subQuery.Top = 1
                subQuery.Select = "[From],[Where],[GroupBy]"
                subQuery.From = "[RalnoNoSearchMergeCache]"
                subQuery.AppendWhereParameter("[ID]", 1)

                'Use HyperLinkClicked Parameter to find the correct row
                Dim tbl = conn.Query(subQuery, mc.Value, EDLQueryOptions.Record)
                If tbl Is Nothing Then
                    Throw New Exception("RalnoNoSearchMergeCache is missing!")
                End If

                'This is the subquery which will be used in the query
                subQuery = New QueryBuilder(conn)
                With subQuery
                    ' Page names are compared case-insensitively. Example: CRMSearch.aspx with
                    ' type "C" selects cn.cnt_id. A page/type pair not listed here leaves Select
                    ' empty and throws below.
                    If String.Compare(PageName, "CRMSearch.aspx", True) = 0 Then
                        If type = "A" Then
                            .Select = "c.cmp_wwn"
                        ElseIf type = "C" Then
                            .Select = "cn.cnt_id"
                        End If

                    ElseIf String.Compare(PageName, "WflSearch.aspx", True) = 0 Then
                        If type = "R" Then
                            .Select = "rq.ID"
                        End If

                    ElseIf String.Compare(PageName, "ProSearch.aspx", True) = 0 Then
                        If type = "P" Then
                            .Select = "p.ProjectNr"
                        End If

                    ElseIf String.Compare(PageName, "HRMResourceSearch.aspx", True) = 0 Then
                        If type = "F" Then
                            .Select = "h.res_id"
                        End If

                    ElseIf String.Compare(PageName, "LogSearch.aspx", True) = 0 Then
                        If type = "J" Then
                            .Select = "i.ItemCode"
                        End If

                    ElseIf String.Compare(PageName, "CRMOppSearch.aspx", True) = 0 Then
                        If type = "O" Then
                            .Select = "opp.ID"
                        End If
                    End If

                    If String.IsNullOrWhiteSpace(.Select) Then
                        Throw New Exception("'Select' clause for integration subquery is missing!")
                    End If

                    ' From always comes from the cache row. Where and GroupBy are set only when
                    ' they are not blank.
                    .From = tbl(0)
                    If Not String.IsNullOrWhiteSpace(tbl(1)) Then
                        .Where = tbl(1)
                    End If
                    If Not String.IsNullOrWhiteSpace(tbl(2)) Then
                        .GroupBy = tbl(2)
                    End If
                End With
                ' The filter value is the parenthesised SQL of the subquery with the Equals
                ' operator and False as the fourth argument.
                def.AddSelectionField(columnname, "(" & subQuery.SQL & ")", MergeConfiguration.SelectionField.Operators.Equals, False)

            Else
                ' Without a usable search cache, the column is compared with the integration value
                ' passed in ival.
                def.AddSelectionField(columnname, ival.Value)
            End If
        End If
    End Sub

    Private Sub GetSelectionFields(ByRef def As MergeConfiguration)
		'Info ophalen
        If IntegrationMode OrElse Not HaveEnabledSelectionFields() Then
            Exit Sub
        End If

        For Each sf As SelectionField In Definition.SelectionFields
			' Looks up each field's input control by its unsuffixed "if" ID inside
			' csSelectionFields. Fields whose control is not found there or has no value add no
			' filter.
			Dim bvc = TryCast(csSelectionFields.FindControl(CreateClientControlName(sf.ID, True)), BaseValidatedControl)
			If bvc IsNot Nothing AndAlso bvc.Value IsNot Nothing Then
				' Integer values are added only when they parse as Int32. Unparsable text is
				' dropped silently.
				If sf.Topic = SelectionField.Topics.Integer Then
                    Dim r As Integer
                    If Int32.TryParse(CStr(bvc.Value), r) Then
                        def.AddSelectionField(sf.ColumnName, r)
                    End If
				ElseIf sf.Topic = SelectionField.Topics.DateRange Then
					Dim dr = DirectCast(bvc, DateRange)
					If dr IsNot Nothing Then
						' A date range becomes a lower bound of ">= From" and an upper bound of "<
						' To + 1 day", so the whole To day is included. Example: 1 to 31 March
						' gives >= 1 March and < 1 April.
						If dr.DateFrom.Value IsNot Nothing Then
                            def.AddSelectionField(sf.ColumnName, dr.DateFrom.Value, MergeConfiguration.SelectionField.Operators.GreaterThenOrEqual)
						End If
						If dr.DateTo.Value IsNot Nothing Then
                            def.AddSelectionField(sf.ColumnName, dr.DateTo.Value.AddDays(1), MergeConfiguration.SelectionField.Operators.LessThen)
                        End If
					End If
				Else
                    ' Every other topic adds the control value as is, compared with the default
                    ' operator.
                    def.AddSelectionField(sf.ColumnName, bvc.Value)
				End If
			End If
		Next
	End Sub


	Private Sub GenerateDocuments()
		' Outside Preview and Generate, only the fileDownload cookie is set to false and nothing
		' is generated.
		If Action <> Actions.Generate AndAlso Action <> Actions.Preview Then
			Response.AppendHeader("Set-Cookie", "fileDownload=false; path=/")
			Exit Sub
		End If

		litGenerating.Visible = False
		HideGenerateSection.Value = 1

		' Uses index 0 unless several attachments exist and the stored index is within range.
		Dim i = 0
		If Definition.TemplateDocument.AttachmentList.Count > 1 Then
			Dim value As Object = GetValueForSelectionField("rblAttachment")
			If value IsNot Nothing AndAlso value >= 0 AndAlso value < Definition.TemplateDocument.AttachmentList.Count Then
				i = value
			End If
		End If

		'Remove all other attachments than the selected
		Dim lst = New List(Of TemplateAttachment)
		' Replaces the definition's attachment list with a new list holding a copy of the chosen
		' entry's file name, extension and document, so the generator sees exactly one template.
		Dim oTemplateAttachment As TemplateAttachment = New TemplateAttachment()
		oTemplateAttachment.FileName = Definition.TemplateDocument.AttachmentList(i).FileName
		oTemplateAttachment.Extension = Definition.TemplateDocument.AttachmentList(i).Extension
		oTemplateAttachment.Document = Definition.TemplateDocument.AttachmentList(i).Document
		lst.Add(oTemplateAttachment)
		Definition.TemplateDocument.AttachmentList = lst

		Generator = New Merge.DocumentGenerator(env, conn)

		Dim def As MergeConfiguration = GetMergeConfiguration()

		' Preview forces Test status and clears the selected format's Document, which later routes
		' the result to the file-download branch. SkipResult is dropped when the format has no
		' Document.
		If Action = Actions.Preview Then
			Definition.Status = Definition.DefinitionStatus.Test
            Definition.Selectedoutputformat.Document = Nothing
        ElseIf Definition.SkipResult AndAlso Definition.Selectedoutputformat.Document Is Nothing Then
            Definition.SkipResult = False
        End If

		Try
			AsposeLoader.EnsureLoaded()

			Dim Result = Generator.Generate(Definition, def)

			' A missing definition or merge errors return to Input with messages. No data only
			' shows an information message and restores the generating section.
			If Result.Result = MergeResults.Results.NoDefinition Then
				errMsg.Errors.Add(term.ConstructTerm(20005, "Missing", 421008, ":WordMerge Definition"))
				Action = Actions.Input
			ElseIf Result.Result = MergeResults.Results.NoDataFound Then
				infoMsg.Mode = BCErrorMessages.BCErrorMessagesMode.Information
				infoMsg.Errors.Add(term.String(421055, "No data found to generate a document."))
				HideGenerateSection.Value = 0
				litGenerating.Visible = True
			ElseIf Result.Result = MergeResults.Results.Errors Then
                For Each e In Result.Errors
                    errMsg.Errors.Add(e)
                Next
                Action = Actions.Input
            ElseIf Result.Result = MergeResults.Results.Generated AndAlso Not Definition.SkipResult Then
                ' Applies when the status value is 2, the selected format has a Document, at least
                ' one document was produced and Action is Generate. It may open the single
                ' document, then lists a link per created document.
                If Definition.Status = 2 AndAlso
                    Definition.SelectedOutputFormat.Document IsNot Nothing AndAlso (Result.Documents IsNot Nothing AndAlso Result.Documents.Count > 0) AndAlso Action = Actions.Generate Then
                    'Generation succeeded
                    RedirectToSingleDocument(Result)

                    If Result.Documents.Count > 1 Then
                        infoMsg.Errors.Add(term.String(421056, "The following documents have been created:"))
                    Else
                        infoMsg.Errors.Add(term.String(421124, "The following document has been created:"))
                    End If

                    For Each oDocumentEntry In Result.Documents
                        Dim s = $"<a href=""DocView.aspx?DocumentID={oDocumentEntry.ID}"" class=""saveHistory"">{Exact.Core.Tools.FormatHumanID(oDocumentEntry.HID)}</a>"

                        ' With Edit-in-Word checked, the first attachment row of the document is
                        ' looked up. A download link to it is added next to the document link when
                        ' a row exists.
                        If cbEditWord.Value Then
                            Dim Qb = New QueryBuilder(conn)
							Qb.AppendSelect("att.ID, att.AttachmentFileName")
							Qb.AppendFrom("Attachments att")
                            Qb.AppendWhere("att.Entity", oDocumentEntry.ID)

                            Dim DocID = conn.Query(Qb, Nothing, EDLQueryOptions.Record)
                            If DocID IsNot Nothing Then
                                Dim sWhiteSpace = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"

                                s &= String.Format("<span>" & sWhiteSpace & "<img src=""images/filetype_word.svg"">&nbsp;<a href=""DocBinBlob.aspx?ID={0}&AttID={1}&Download=1"" class=""saveHistory"">{2}</a></span>", oDocumentEntry.ID, DocID(0), DocID(1))

                            End If
                        End If

                        infoMsg.Errors.Add(s, True)
                    Next

                End If

                ' When the status value is 1 or the format has no Document, the single result is
                ' streamed as an attachment. Preview always qualifies because it cleared Document.
                ' Response.End stops the request after the bytes are written.
                If Definition.Status = 1 OrElse Definition.SelectedOutputFormat.Document Is Nothing Then
                    'Test or Preview - Download Single WORD document
                    If Result.SingleDocument IsNot Nothing Then
                        'Download
                        Response.AppendHeader("Set-Cookie", "fileDownload=true; path=/")

                        Response.Clear()
                        Response.ContentType = Definition.SelectedoutputFormat.ContentType
                        Response.AddHeader("Content-Disposition", "attachment;filename=""" & GenerateFileName() & """")
                        Response.BinaryWrite(Result.SingleDocument.Document.Data)
                        Response.End()
                    End If
                End If

            End If

            ' Notifications from the generator are shown instead of any final redirect.
            If Result.Notifications.Count > 0 Then
                For Each s As String In Result.Notifications
                    errNotifications.Errors.Add(s)
                Next
            Else
                ' With SkipResult on a generated run, the user goes to the accepted ReferenceURL.
                ' Otherwise Source 1 goes to the menu, Source 2 to the maintenance page, and any
                ' other Source value causes no redirect.
                If Definition.Status = 2 AndAlso Action = Actions.Generate AndAlso Definition.SkipResult AndAlso Definition.Selectedoutputformat IsNot Nothing AndAlso Definition.Selectedoutputformat.Document IsNot Nothing Then
                    RedirectToSingleDocument(Result)
                    'document gegenereerd
                    If ReferenceURL.Value IsNot Nothing AndAlso IsLocalReferenceUrl(CStr(ReferenceURL.Value)) Then
                        'Postback met referenceURL
                        RedirectClient(CStr(ReferenceURL.Value), True)

                    Else
                        Dim iSource As Integer = Request.QueryString("Source")
                        If iSource = 1 Then
                            RedirectClient(CreateMenuHyperLink(Definition.ID), True)
                        ElseIf iSource = 2 Then
                            RedirectClient(CreateMaintHyperLink(Definition.ID), True)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception from generation or redirecting shows its message and returns to Input.
            errMsg.Errors.Add(ex.Message)

            Action = Actions.Input
        End Try

    End Sub

    Private Sub RedirectToSingleDocument(result As MergeResults)
		' Opens the document viewer only when exactly one document was created and Open-single is
		' checked.
		If result.Documents.Count = 1 AndAlso cbOpenSingle.Value Then
			RedirectClient("DocView.aspx?DocumentID=" & result.Documents.First.ID)
		End If
	End Sub

	Private Function GenerateFileName() As String
		' Builds the file name from the sanitized title, a test-mode marker in Test status and the
		' format name as extension. Example: title "Offer" in Test gives "Offer (Test
		' mode).<format name>".
		Dim s As String = GarlaTor.General.IOHelpers.SanitizeFileName(Definition.Title)
		If Definition.Status = Definition.DefinitionStatus.Test Then
            s &= $" ({term.String(421058, "Test mode")})"
        End If
		s &= $".{Definition.Selectedoutputformat.FormatByName}"

        Return s
    End Function

    ''' <summary>
    ''' Serializable because the instance is stored in ViewState between requests.
    ''' </summary>
    <Serializable>
    Private Class GenerateConfigurationStorage

        Public Property SelectionValues As New Dictionary(Of String, Object)

    End Class


    ''' <summary>
    ''' Removes hyphens and braces and upper-cases the rest, with prefix "if" for input controls and
    ''' "cf" for cards. Example: "{ab-12}" gives "ifAB12" or "cfAB12". A Nothing ID gives "".
    ''' </summary>
    Private Function CreateClientControlName(ID As String, IsInputField As Boolean) As String
        If ID Is Nothing Then
            Return ""
        Else
            Return IIf(IsInputField, "if", "cf") & ID.Replace("-", "").Replace("{", "").Replace("}", "").ToUpper
        End If
	End Function

	Private Function IsLocalReferenceUrl(url As String) As Boolean
		If String.IsNullOrWhiteSpace(url) Then
			Return False
		End If
		Dim trimmed As String = url.Trim()
		' Protocol-relative and backslash-prefixed values are rejected before parsing.
		If trimmed.StartsWith("//") OrElse trimmed.StartsWith("\") OrElse trimmed.StartsWith("/\") Then
			Return False
		End If
		Dim target As Uri = Nothing
		If Not Uri.TryCreate(Request.Url, trimmed, target) Then
			Return False
		End If
		Return (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) AndAlso
			String.Equals(target.Authority, Request.Url.Authority, StringComparison.OrdinalIgnoreCase)
	End Function

	''' <summary>
	''' Builds the menu URL carrying DefinitionID through the environment's URL creator.
	''' </summary>
	Private Function CreateMenuHyperLink(ID As String) As String
		Dim lnk As New Exact.Core.UrlCreator(env) With {.Ref = "RalnoNoMenu.aspx"}
		lnk.Add("DefinitionID", ID)

		Return lnk.ToString
	End Function

	''' <summary>
	''' Builds the maintenance URL with BCAction 1 and the definition ID.
	''' </summary>
	Private Function CreateMaintHyperLink(ID As String) As String
		Dim lnk As New Exact.Core.UrlCreator(env) With {.Ref = "RalnoNoMenuMaint.aspx"}
		lnk.Add("BCAction", 1)
		lnk.Add("ID", ID)

		Return lnk.ToString
	End Function

#End Region

End Class
