' Drives the edit page for one verification rule: it decides which action, message and timing
' choices the record may use, shows the inputs for the chosen action, and packs those inputs into
' XML on save. Page_Load calls bc_BeforeValidate before bc.Apply, so the ActionData and
' ExecuteTable properties are rebuilt from the posted controls before the business component
' applies them; InitUI then redraws the form from the final Action value. InitUI fetches each
' action's catalogue (task folders, stored procedures, merge groups) into Session on a first view
' and reuses it on postbacks. bc_BeforeValidate resolves the selected item only from those Session
' entries. Parameter inputs are created with ids "Param" plus a suffix, and the GetParameters
' overloads read Request.Form with the same suffix rule, so both sides must stay in step.
Imports GarlaTor.General
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports QuavaVan.General
Imports QuavaVan.General.Models
Imports QuavaVan.General.Queries
Imports LicenseHelper = QuavaVan.General.LicenseHelper
Imports UIHelpers = QuavaVan.General.UIHelpers
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Public Class QuavaVanVerification
    Inherits Base
    ''' <summary>
    ''' Connection settings for the task-folder ("O") action, loaded lazily by InitOrbisConnection
    ''' and then reused for the rest of this page instance by InitUI and ShowOrbisTasks, so the
    ''' settings are read at most once per request.
    ''' </summary>
    Dim orbisConnection As QuavaVan.Orbis.Models.OrbisConnectionInfo = Nothing

    ''' <summary>
    ''' Sets the page's access rules and fills the PageID list during Init, so the list is already
    ''' present when Page_Load and InitUI read PageID.Value.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True ' Voorkom foutmelding in Internet Explorer
        AppSecurityLevel = 10 ' Alleen voor admins
        AppUserLicenseType = Exact.Common.UserLicenseType.Light ' Geen Desktop gebruikers toelaten

        ' Fill Verification Page combobox
        Dim pageInfo As List(Of PageInfo) = New PageInfoQueries(env).GetAllPageInfo()
        ' Every known page is passed in; LoadSupportedPages decides which of them end up in the
        ' PageID combobox.
        UIHelpers.LoadSupportedPages(env, PageID, pageInfo)
    End Sub

    ''' <summary>
    ''' Order matters: access check, then serialization of action inputs, then bc.Apply, then an
    ''' optional copy, then rebuilding the choice lists, and only then InitUI, which depends on the
    ''' final Action and MessageTiming values.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Page is read only for non - admins
        Me.ReadOnly = Not env.IsAdmin

        ' Non-admins may not start a new record (StartAction None); they may still open an
        ' existing record, which the line above has already made read-only.
        If bc.StartAction = BCDataSourceAction.None AndAlso Not env.IsAdmin Then
            AccessDenied()
            Exit Sub
        End If

        ' For a new page record, this will assign our default values
        bc_BeforeValidate()

        ' Tell BC where to return to
        bc.ListPage = CreateURL("QuavaVanVerifications.aspx")
        ' By this point bc_BeforeValidate has already written any rebuilt ActionData and
        ' ExecuteTable XML into bc and added its validation messages to bc.Errors, so Apply works
        ' with the serialized values.
        bc.Apply()

        Try
            ' MakeCopy is set to 1 only by the client script on btnCopy (see InitUI), and that
            ' script also sends BCAction 7; the non-admin check here blocks a hand-crafted post.
            If MakeCopy.Value = 1 AndAlso env.IsAdmin Then
                ' The copy target gets a fresh GUID, which is written into CopyToID of the current
                ' record and then used as the ID in the redirect URL.
                Dim newVerificationID As Guid = System.Guid.NewGuid()
                Dim bs As New Exact.Repository.BusinessComponent(env, "QuavaVanVerifications")
                ' A separate business component opens the current record by bc's ID, so the
                ' CopyToID change is written independently of the page's own bc.
                bs.Edit(bc.Prop("ID").Value, Exact.Repository.ERLockMode.LockDiscard, Exact.Repository.EREditOptions.None)
                bs.Prop("CopyToID").Value = newVerificationID
                bs.Update(False)
                Try
                    ' Drops the session entry stored under this key before leaving the page; any
                    ' exception here is swallowed so the redirect still happens.
                    Session.Remove("Baco.BC_QuavaVanVerifications")
                Catch ex As Exception
                End Try
                ' Because an ID is passed, CreateURL adds BCAction=1 and ID=<new GUID>, so the
                ' browser opens the page again on the copy's ID.
                RedirectClient(CreateURL("QuavaVanVerification.aspx", newVerificationID.ToString()))
            End If
        Catch ex As Exception
            ' A failed copy does not stop the page; the message and any inner message are shown,
            ' and the rest of Page_Load runs as a normal load.
            errMsg.Errors.Add($"Error tijdens maken kopie: {ex.Message}")
            If ex.InnerException IsNot Nothing Then
                errMsg.Errors.Add($"{ex.InnerException.Message}")
            End If
        End Try

        ' The first branch applies only when a page is chosen, that page is a maintenance screen,
        ' and the action is not "A". Everything else uses the last branch, including a maintenance
        ' screen whose action is "A": for example PageIsMaintScreen True with Action "A" lands in
        ' the last branch and forces MessageTiming to "D".
        If Not bc.Prop("PageID").Value Is DBNull.Value AndAlso CBool(bc.Prop("PageIsMaintScreen").Value) AndAlso Action.Value <> "A" Then
            ' Only Maint screens supports msg.
            If MessageTiming.Value = "S" Then
                ' Voor validatiescherm is een vaste instelling
                MessageType.ListItems.Clear()
                ' With timing "S", MessageType and MessageFormat each get a single choice, and
                ' their values are forced to match it, so a stored value that is not in the list
                ' is replaced.
                MessageType.ListItems.Add(New ListItem("E", "Error", 4467))
                MessageType.Value = "E"
                MessageFormat.ListItems.Clear()
                MessageFormat.ListItems.Add(New ListItem("T", "Text", 8893))
                MessageFormat.Value = "T"
                ' Voor validatiescherm is Message, Stored Procedure en Orbis mogelijk
                Action.ListItems.Clear()
                ' Choices for integration-based actions are added only when that integration is
                ' enabled; InitUI resets a stored value whose option is missing back to "M".
                Action.ListItems.Add(New ListItem("M", "Message", 1778))
                If Settings.OrbisIntegrationEnabled(env) Then
                    Action.ListItems.Add(New ListItem("O", "BPA Platform (Orbis)"))
                End If
                Action.ListItems.Add(New ListItem("S", "Stored Procedure"))
                Action.ListItems.Add(New ListItem("T", "Tabel uitvoeren"))
                If Settings.EasyWordMergeIntegrationEnabled(env) Then
                    Action.ListItems.Add(New ListItem("W", "Easy WordMerge", 421000, "-Definition", 421008))
                End If
                ' For timing "S" the choice list has M, S and T, plus O, W and N when their
                ' integrations are on, but never "A".
                If Settings.N8nIntegrationEnabled(env) Then
                    Action.ListItems.Add(New ListItem("N", "n8n"))
                End If
            Else
                ' Voor aanvullend scherm is Message en Stored Procedure en Orbis
                Action.ListItems.Clear()
                ' Under any other timing, table execution ("T") and the W and N actions are not
                ' offered, but "A" is.
                Action.ListItems.Add(New ListItem("M", "Message", 1778))
                If Settings.OrbisIntegrationEnabled(env) Then
                    Action.ListItems.Add(New ListItem("O", "BPA Platform (Orbis)"))
                End If
                Action.ListItems.Add(New ListItem("S", "Stored Procedure"))
                Action.ListItems.Add(New ListItem("A", "Access denied.", 10008))
                ' Table execution is not offered in this branch, so any table selection is wiped
                ' from the controls and from the bc property.
                ClearExecuteTable()
            End If
        Else
            'Het veld staat wel open al er is geen pagina gekozen.
            'Vandaar deze opties voor MessageTiming toevoegen.
            MessageTiming.ListItems.Clear()
            ' With no page chosen, or a non-maintenance page, or action "A", "D" is the only
            ' timing choice, and the value is forced to it.
            MessageTiming.ListItems.Add(New ListItem("D", "Display", 8549))
            MessageTiming.Value = "D"
            'En de juiste Action voor maint screen opties toevoegen
            Action.ListItems.Clear()
            Action.ListItems.Add(New ListItem("M", "Message", 1778))
            If Settings.OrbisIntegrationEnabled(env) Then
                Action.ListItems.Add(New ListItem("O", "BPA Platform (Orbis)"))
            End If
            Action.ListItems.Add(New ListItem("S", "Stored Procedure"))
            Action.ListItems.Add(New ListItem("T", "Tabel uitvoeren"))
            ' This branch offers both "T" and "A", but not the W or N integrations.
            Action.ListItems.Add(New ListItem("A", "Access denied.", 10008))
            ' Table execution is offered here, so a "T" rule keeps its tables.
            If Action.Value <> "T" Then ClearExecuteTable()
        End If

        ' Runs after the lists above are rebuilt and after the copy logic, so InitUI sees the
        ' final Action value and any values reset by the branches above.
        InitUI()

        ' Altijd terug naar 0 in het scherm
        MakeCopy.Value = 0
    End Sub

    ''' <summary>
    ''' Blanks all five table selectors, the hidden ExecuteTable field and the bc property, so a
    ''' rule whose action can no longer run tables does not keep a table list.
    ''' </summary>
    Private Sub ClearExecuteTable()
        ExecuteTables.Value = ""
        ExecuteTables2.Value = ""
        ExecuteTables3.Value = ""
        ExecuteTables4.Value = ""
        ExecuteTables5.Value = ""
        ExecuteTable.Value = ""
        bc.Prop("ExecuteTable").Value = ""
    End Sub

    ''' <summary>
    ''' Sets the header and buttons, then, only when the page is editable, loads the property
    ''' drop-downs and builds the inputs for the current Action. The action-specific branches read
    ''' the stored ActionData XML and the cached catalogues in Session.
    ''' </summary>
    Private Sub InitUI()
        'bepaled titel
        hdr.Caption = "Easy Verify - " & term.String(8940, "Verification")
        hdr.CaptionID = 0
        'bepaal titel suffix
        If bc.StartAction <> BCDataSourceAction.None Then
            PageID.Enabled = False
            btnCopy.Visible = True
            ' Client-side copy trigger: it sets the BCAction and MakeCopy hidden fields and posts
            ' back, and Page_Load then performs the copy.
            btnCopy.OnClick = "SysSet('BCAction', '7'); SysSet('MakeCopy', '1'); SysSubmit(1);"
        Else
            hdr.CaptionSuffix = ":New"
            hdr.CaptionSuffixID = 1355
            PageID.StartFocus = True
            'Alleen kopieren als een record geselecteerd is
            btnCopy.Visible = False
            MakeCopy.Value = 0
        End If

        'Execute Table
        cfExecuteTable.Visible = Action.Value = "T"

        ' In read-only mode the whole Else block is skipped, so no property drop-downs, catalogues
        ' or parameter cards are built; only the close link and the license check below still run.
        If Me.ReadOnly Then
            btnSave.Visible = False
            btnDelete.Visible = False
            btnCopy.Visible = False
            cmbPropsCriteria.Visible = False
            btnPropsCriteria.Visible = False
            cmbPropsMessage.Visible = False
            btnPropsMessage.Visible = False
        Else
            Dim canShowChanges As Boolean
            Dim canShowOldVal As Boolean
            Dim canShowSessionID As Boolean

            ' Define options:
            canShowChanges = False
            canShowOldVal = False
            canShowSessionID = False ' Used for Verification => Stored Procedure, as SessionID does not exist when the page is not loaded.

            ' The changed-properties and previous-value entries are offered only for a maintenance
            ' screen with timing "S"; every other combination leaves them off.
            If CBool(bc.Prop("PageIsMaintScreen").Value) AndAlso MessageTiming.Value = "S" Then
                canShowChanges = True ' Display the Changes properties
                canShowOldVal = True  ' Display the "Previous Value" properties
            End If

            ' Only table execution ("T") gets the session-id property in the criteria drop-down.
            If Action.Value = "T" Then
                canShowSessionID = True 'Execute Table krijgt Sessie ID als invoer
            End If

            ' Both drop-downs need PageID to hold a GUID string; Guid.Parse throws a
            ' FormatException otherwise.
            UIHelpers.LoadBusinessComponentPropertiesIntoDropDown(New UIHelpers.LoadPropertiesCommand With {
                                                      .env = Me.env,
                                                      .cmb = Me.cmbPropsCriteria,
                                                      .PageID = Guid.Parse(Me.PageID.Value.ToString()),
                                                      .ShowChangedProperties = canShowChanges,
                                                      .ShowPreviousValueProperties = canShowOldVal,
                                                      .ShowSessionID = canShowSessionID
                                                      })

            ' The message drop-down never offers changed properties or the session id, but it does
            ' follow the previous-value flag.
            UIHelpers.LoadBusinessComponentPropertiesIntoDropDown(New UIHelpers.LoadPropertiesCommand With {
                                                       .env = Me.env,
                                                       .cmb = Me.cmbPropsMessage,
                                                       .PageID = Guid.Parse(Me.PageID.Value.ToString()),
                                                       .ShowChangedProperties = False,
                                                       .ShowPreviousValueProperties = canShowOldVal,
                                                       .ShowSessionID = False
                                                       })

            ' If the stored action belongs to an integration that is now disabled, its option is
            ' missing from the list, so the action falls back to "M" and the message layout below
            ' is used.
            If (Action.Value = "O" AndAlso Not Settings.OrbisIntegrationEnabled(env)) OrElse (Action.Value = "W" AndAlso Not Settings.EasyWordMergeIntegrationEnabled(env)) OrElse (Action.Value = "N" AndAlso Not Settings.N8nIntegrationEnabled(env)) Then
                Action.Value = "M"
                cfAction.Visible = True 'Need to add here to make sure text is corectly translated
            End If

            ' Show configured parameters.
            cfN8nConnection.Visible = False
            cfN8nPath.Visible = False
            cfN8nBody.Visible = False
            ' "M" and "A" share one layout; "A" only hides the message text, format and type, and
            ' both relabel the timing field as display options.
            If Action.Value = "M" OrElse Action.Value = "A" Then
                cfMessage.Visible = Action.Value = "M"
                cfActionDetails.Visible = False
                cfMessageFormat.Visible = Action.Value = "M"
                cfMessageType.Visible = Action.Value = "M"
                cfMessageTiming.Caption = "Display options"
                cfMessageTiming.CaptionID = 34348
            ElseIf Action.Value = "O" Then
                cfMessage.Visible = False
                cfActionDetails.Visible = True
                cfActionDetails.Caption = "BPA Platform (Orbis) Task"
                cfActionDetails.CaptionID = 0
                cfMessageFormat.Visible = False
                cfMessageType.Visible = False
                cfMessageTiming.Caption = "Perform"
                cfMessageTiming.CaptionID = 8468

                ' lookupSucceed turns false only when the remote fetch throws. A list taken from
                ' Session leaves it true.
                Dim lookupSucceed As Boolean = True
                Dim orbisTasks As List(Of Orbis.Models.Folder) = Nothing
                ' The cached list is reused only on postbacks, so every first view of the page
                ' fetches the tasks again.
                If IsPostBack AndAlso Session("QuavaVanOrbisTasks") IsNot Nothing Then
                    orbisTasks = TryCast(Session("QuavaVanOrbisTasks"), List(Of Orbis.Models.Folder))
                End If
                If orbisTasks Is Nothing Then
                    InitOrbisConnection()
                    Using Helper As New Orbis.OrbisHelper(orbisConnection)
                        Try
                            orbisTasks = Helper.GetTasks()
                        Catch ex As Exception
                            Dim msg As String = "Error retreiving available Tasks: " & ex.Message & ". " & If(ex.InnerException?.Message, "")
                            env.LogError(System.Web.HttpContext.Current, msg)
                            errMsg.Errors.Add(msg)
                            lookupSucceed = False
                        End Try
                    End Using
                    ' Session.Add replaces any earlier entry under this name. A failed fetch
                    ' stores Nothing, so the next request tries again.
                    Session.Add("QuavaVanOrbisTasks", orbisTasks)
                End If
                Dim ActionDataObject As ActionData = Nothing
                ' Stored ActionData is read only for Edit or Copy; a new record starts with no
                ' stored selection or parameter values.
                If bc.Action = BCDataSourceAction.Edit OrElse bc.Action = BCDataSourceAction.Copy Then
                    If bc.Prop("ActionData").Value IsNot Nothing Then
                        ActionDataObject = New ActionData
                        Dim xml As New System.Xml.Serialization.XmlSerializer(ActionDataObject.GetType)
                        Dim sr = New System.IO.StringReader(bc.Prop("ActionData").Value)
                        ' This is the reverse of the XmlSerializer call at the end of
                        ' bc_BeforeValidate; both use the ActionData type, so the XML shape must
                        ' stay compatible.
                        ActionDataObject = xml.Deserialize(sr)
                        sr.Close()
                    End If
                End If

                ' The stored task ID is used only when the control has no value yet, so a choice
                ' the user has just posted takes precedence.
                If ActionDataObject IsNot Nothing AndAlso
                    ActionDetails.Value Is Nothing Then
                    ActionDetails.Value = ActionDataObject.ID
                End If

                If orbisTasks IsNot Nothing Then
                    ' When the control has no value, the raw posted ActionDetails field is used
                    ' instead, converted by ValidateInt32.
                    If ActionDetails.Value Is Nothing AndAlso
                        Not String.IsNullOrWhiteSpace(Request.Form("ActionDetails")) Then
                        ActionDetails.Value = Exact.Core.Tools.ValidateInt32(Request.Form("ActionDetails"))
                    End If

                    Dim selectedTaskID As Integer? = Nothing

                    ' An empty value leaves selectedTaskID as Nothing, so no parameter card is
                    ' built for any task.
                    If ActionDetails.Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(ActionDetails.Value.ToString()) Then
                        selectedTaskID = Exact.Core.Tools.ValidateInt32(ActionDetails.Value)
                    End If

                    ' The tree is drawn only when the list was loaded without error;
                    ' ShowOrbisTasks adds headers, task items and the parameters of the selected
                    ' task.
                    If lookupSucceed Then
                        For Each t As Orbis.Models.Folder In orbisTasks
                            ShowOrbisTasks(t, "", selectedTaskID, ActionDataObject)
                        Next
                    End If

                    ' Written back even when no task in the tree matched, so the save-time check
                    ' in bc_BeforeValidate still sees the user's choice.
                    ActionDetails.Value = selectedTaskID 'ook al is geen goede task gevonden, dit veld wel weer goed vullen voor validatie bij opslaan
                Else
                    errMsg.Errors.Add($"No BPA Platform (Orbis) Tasks found.")
                End If
            ElseIf Action.Value = "S" OrElse Action.Value = "T" Then
                cfMessage.Visible = False
                cfActionDetails.Caption = "Stored Procedure"
                cfActionDetails.CaptionID = 0
                cfMessageFormat.Visible = False
                cfMessageType.Visible = False
                cfMessageTiming.Caption = "Perform"
                cfMessageTiming.CaptionID = 8468

                ' Same cache pattern as the task folders: reuse on postback, otherwise fetch and
                ' store. Here a failed fetch only adds an error and stores Nothing.
                Dim lsps As List(Of StoredProcedure) = Nothing
                If IsPostBack AndAlso Session("QuavaVanStoredProcedures") IsNot Nothing Then
                    lsps = TryCast(Session("QuavaVanStoredProcedures"), List(Of StoredProcedure))
                End If
                If lsps Is Nothing Then
                    Using spQ As New StoredProcedureQueries(env)
                        Try
                            lsps = spQ.GetAllStoredProcedures()
                        Catch ex As Exception
                            Dim msg As String = "Error retreiving available Stored Procedures: " & ex.Message & ". " & If(ex.InnerException?.Message, "")
                            env.LogError(System.Web.HttpContext.Current, msg)
                            errMsg.Errors.Add(msg)
                        End Try
                    End Using
                    Session.Add("QuavaVanStoredProcedures", lsps)
                End If
                Dim ActionDataObject As ActionData = Nothing
                If bc.Action = BCDataSourceAction.Edit OrElse bc.Action = BCDataSourceAction.Copy Then
                    If bc.Prop("ActionData").Value IsNot Nothing Then
                        ActionDataObject = New ActionData
                        Dim xml As New System.Xml.Serialization.XmlSerializer(ActionDataObject.GetType)
                        Dim sr = New System.IO.StringReader(bc.Prop("ActionData").Value)
                        ActionDataObject = xml.Deserialize(sr)
                        sr.Close()
                    End If
                End If

                ' A stored procedure ID from saved ActionData is used only when nothing has been
                ' posted for ActionDetails.
                If ActionDataObject IsNot Nothing AndAlso
                ActionDetails.Value Is Nothing Then
                    ActionDetails.Value = ActionDataObject.ID
                End If

                If Not lsps Is Nothing Then
                    If ActionDetails.Value Is Nothing AndAlso
                        Not String.IsNullOrWhiteSpace(Request.Form("ActionDetails")) Then
                        ActionDetails.Value = Exact.Core.Tools.ValidateInt32(Request.Form("ActionDetails"))
                    End If

                    Dim selectedSpID As Integer? = Nothing

                    If ActionDetails.Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(ActionDetails.Value.ToString()) Then
                        selectedSpID = Exact.Core.Tools.ValidateInt32(ActionDetails.Value)
                    End If
                    ' Each procedure is added as a flat list item; parameter cards are built only
                    ' for the one whose ID equals selectedSpID, and they depend on
                    ' cmbPropsCriteria, which was filled earlier in InitUI.
                    For Each sp As StoredProcedure In lsps
                        ActionDetails.ListItems.Add(New ListItem(sp.ID.ToString(), sp.DisplayName))
                        If selectedSpID.HasValue AndAlso selectedSpID.Value = sp.ID Then
                            ShowStoredProcedureParameters(sp, ActionDataObject)
                        End If
                    Next

                    ' Written back even when no procedure matched, for the same reason as with
                    ' tasks: the save-time lookup needs the value.
                    ActionDetails.Value = selectedSpID 'ook al is geen goede sp gevonden, dit veld wel weer goed vullen voor validatie bij opslaan
                Else
                    errMsg.Errors.Add($"No Stored Procedures found.")
                End If

                If Action.Value = "T" Then
                    'Tabel uitvoeren doet aan de hand van de stored procedure, wel het veld ExecuteTable vullen
                    Dim tables As New TablesQueries(env)
                    ' All five selectors get the same table list from the same query, so any of
                    ' them can hold any table.
                    ExecuteTables.ListValues = tables.GetTablesSQL()
                    ExecuteTables2.ListValues = tables.GetTablesSQL()
                    ExecuteTables3.ListValues = tables.GetTablesSQL()
                    ExecuteTables4.ListValues = tables.GetTablesSQL()
                    ExecuteTables5.ListValues = tables.GetTablesSQL()
                    ' Stored tables are spread over the selectors only when the first selector is
                    ' still empty, which keeps posted choices. Entries are placed in stored order
                    ' and any beyond the fifth are ignored: stored ["A","B"] gives ExecuteTables=A
                    ' and ExecuteTables2=B, and leaves 3 to 5 unchanged.
                    If ExecuteTables.Value Is Nothing AndAlso
                        Not String.IsNullOrWhiteSpace(bc.Prop("ExecuteTable").Value) Then
                        Dim tbles As List(Of String) = GarlaTor.General.Serializers.Xml2Object(Of List(Of String))(bc.Prop("ExecuteTable").Value)
                        Dim i As Integer = 0
                        For Each t As String In tbles
                            i = i + 1
                            If i = 1 Then
                                ExecuteTables.Value = t
                            ElseIf i = 2 Then
                                ExecuteTables2.Value = t
                            ElseIf i = 3 Then
                                ExecuteTables3.Value = t
                            ElseIf i = 4 Then
                                ExecuteTables4.Value = t
                            ElseIf i = 5 Then
                                ExecuteTables5.Value = t
                            End If
                        Next
                    End If
                End If
            ElseIf Action.Value = "W" Then
                cfMessage.Visible = False
                cfActionDetails.Visible = True
                cfActionDetails.Caption = "Easy WordMerge"
                cfActionDetails.CaptionID = 0
                cfMessageFormat.Visible = False
                cfMessageType.Visible = False
                cfMessageTiming.Caption = "Perform"
                cfMessageTiming.CaptionID = 8468
                ' Get merge configurations
                Dim merges As List(Of EasyWordMergeGroups) = Nothing
                ' The merge groups are cached like the other catalogues, but the fetch is not
                ' wrapped in a Try, so an exception from GetAvailableMerges is not caught here.
                If IsPostBack AndAlso Session("QuavaVanWordMerges") IsNot Nothing Then
                    merges = TryCast(Session("QuavaVanWordMerges"), List(Of EasyWordMergeGroups))
                End If
                If merges Is Nothing Then
                    merges = EasyWordMergeHelper.GetAvailableMerges(env)
                    Session.Add("QuavaVanWordMerges", merges)
                End If

                ' Get current param list
                Dim ActionDataObject As ActionData = Nothing
                If bc.Action = BCDataSourceAction.Edit OrElse bc.Action = BCDataSourceAction.Copy Then
                    If bc.Prop("ActionData").Value IsNot Nothing Then
                        ActionDataObject = New ActionData
                        Dim xml As New System.Xml.Serialization.XmlSerializer(ActionDataObject.GetType)
                        Dim sr = New System.IO.StringReader(bc.Prop("ActionData").Value)
                        ActionDataObject = xml.Deserialize(sr)
                        sr.Close()
                    End If
                End If

                If ActionDataObject IsNot Nothing AndAlso
                ActionDetails.Value Is Nothing Then
                    ActionDetails.Value = ActionDataObject.ID
                End If

                If merges IsNot Nothing Then
                    If ActionDetails.Value Is Nothing AndAlso
                        Not String.IsNullOrWhiteSpace(Request.Form("ActionDetails")) Then
                        ' Merge definitions are identified by GUID rather than an integer, so the
                        ' posted value goes through ValidateGuid.
                        ActionDetails.Value = Exact.Core.Tools.ValidateGuid(Request.Form("ActionDetails"))
                    End If

                    ' Empty string means no definition is selected; ShowEasyWordMergeDefinitions
                    ' then builds no parameter cards.
                    Dim selectedDefID As String = ""

                    If ActionDetails.Value IsNot Nothing Then
                        selectedDefID = Exact.Core.Tools.ValidateGuid(ActionDetails.Value)
                    End If

                    For Each merge As EasyWordMergeGroups In merges
                        ShowEasyWordMergeDefinitions(merge, selectedDefID, ActionDataObject)
                    Next

                    ' Written back even when no definition matched, so validation on save sees the
                    ' choice.
                    ActionDetails.Value = selectedDefID 'ook al is geen goede definitie gevonden, dit veld wel weer goed vullen voor validatie bij opslaan
                Else
                    errMsg.Errors.Add($"No Easy WordMerge Definitions found.")
                End If
            ElseIf Action.Value = "N" Then
                ' "N" uses its own three fields instead of ActionDetails and the parameter cards,
                ' and it leaves the timing caption as it was.
                cfMessage.Visible = False
                cfActionDetails.Visible = False
                cfMessageFormat.Visible = False
                cfMessageType.Visible = False
                cfN8nConnection.Visible = True
                cfN8nPath.Visible = True
                cfN8nBody.Visible = True

                ' The n8n property drop-down always offers the session id, and offers changed and
                ' previous values only under the same maintenance-screen and timing "S" condition
                ' as the criteria list.
                UIHelpers.LoadBusinessComponentPropertiesIntoDropDown(New UIHelpers.LoadPropertiesCommand With {
                                                      .env = Me.env,
                                                      .cmb = Me.cmbPropsN8n,
                                                      .PageID = Guid.Parse(Me.PageID.Value.ToString()),
                                                      .ShowChangedProperties = canShowChanges,
                                                      .ShowPreviousValueProperties = canShowOldVal,
                                                      .ShowSessionID = True
                                                      })

                ' Connection names are used as both value and display text, and bc_BeforeValidate
                ' looks the connection up again by that name.
                For Each conn As QuavaVan.General.Models.N8nConnection In QuavaVan.General.N8nConnectionHelper.GetN8nConnections(env)
                    N8nConnection.ListItems.Add(New ListItem(conn.Name, conn.Name))
                Next

                'Provide a warning if no N8n connection information is present
                If N8nConnection.ListItems.Count = 0 Then
                    ' Only a warning: the rest of the page still renders, but saving fails in
                    ' bc_BeforeValidate because no connection can be chosen.
                    errMsg.Errors.Add($"{term.ConstructTerm(20005, "Missing", 0, ":n8n")}. Leg eerst een n8n-verbinding vast bij de instellingen.")
                End If
                'Vul alle gegevens
                Dim ActionDataObject As ActionData = Nothing
                If bc.Action = BCDataSourceAction.Edit OrElse bc.Action = BCDataSourceAction.Copy Then
                    If bc.Prop("ActionData").Value IsNot Nothing Then
                        ActionDataObject = New ActionData
                        Dim xml As New System.Xml.Serialization.XmlSerializer(ActionDataObject.GetType)
                        Dim sr = New System.IO.StringReader(bc.Prop("ActionData").Value)
                        ActionDataObject = xml.Deserialize(sr)
                        sr.Close()
                    End If
                End If

                ' Stored connection, path and body are copied only into empty controls, so posted
                ' edits are kept.
                If ActionDataObject IsNot Nothing Then
                    If N8nConnection.Value Is Nothing Then
                        N8nConnection.Value = ActionDataObject.ConnectionName
                    End If

                    If N8nPath.Value Is Nothing Then
                        N8nPath.Value = ActionDataObject.Path
                    End If

                    If N8nBody.Value Is Nothing Then
                        N8nBody.Value = ActionDataObject.Body
                    End If
                End If
            Else
                ' Any Action code other than M, A, O, S, T, W or N ends the request with this
                ' exception; it is reached only on editable pages.
                Throw New NotImplementedException("Action value: " & Action.Value)
            End If
        End If

        ' Runs whether or not the page is read-only.
        btnClose.navigateURL = CreateURL("QuavaVanVerifications.aspx")

        ' License problems are reported through errMsg only; the page is still shown.
        LicenseHelper.HasValidLicense(env, errMsg)
    End Sub

    ''' <summary>
    ''' Loads the connection settings once per page instance. When server, username or password is
    ''' blank, it only adds a message; callers still build the helper with whatever was loaded.
    ''' </summary>
    Private Sub InitOrbisConnection()
        ' Get Orbis Connection Info.

        If orbisConnection Is Nothing Then
            orbisConnection = QuavaVan.General.Settings.GetOrbisConnectionInfo(env)
        End If
        If orbisConnection Is Nothing OrElse
            String.IsNullOrWhiteSpace(orbisConnection.Server) OrElse
            String.IsNullOrWhiteSpace(orbisConnection.Username) OrElse
        String.IsNullOrWhiteSpace(orbisConnection.Password) Then
            errMsg.Errors.Add("BPA Platform (Orbis) connection is not configured correctly.")
        End If
    End Sub

    ''' <summary>
    ''' Walks one folder and its subfolders recursively. Each folder becomes a header item labelled
    ''' with its full path, built as parent + " / " + name: a root "Sales" with child "Invoices"
    ''' gives headers "Sales" and "Sales / Invoices". Tasks become sub items, and parameter cards
    ''' are built only for the selected task.
    ''' </summary>
    Private Sub ShowOrbisTasks(ByRef orbisTasks As Orbis.Models.Folder, parent As String, selectedTaskID As Integer?, ByRef ActionDataObject As ActionData)
        If orbisTasks IsNot Nothing Then

            ' Start of new tasks collection
            Dim folderName As String
            If parent.Length = 0 Then
                folderName = orbisTasks.Name
            Else
                folderName = $"{parent} / {orbisTasks.Name}"
            End If

            ' Header rows carry the value "0", so they are visual group labels rather than task
            ' IDs.
            ActionDetails.ListItems.Add(UIHelpers.AddListItem("0", 0, folderName, 0, "", ListItemStyles.Header))

            If orbisTasks.Tasks IsNot Nothing Then
                For Each t As Orbis.Models.Task In orbisTasks.Tasks
                    Dim taskName As String = t.Name
                    ' Disabled tasks stay selectable but are labelled; bc_BeforeValidate rejects
                    ' them on save.
                    If t.Disabled Then
                        taskName = $"{taskName} ({term.String(9076, "Disabled")} !)"
                    End If
                    ActionDetails.ListItems.Add(UIHelpers.AddListItem(t.ID, 0, taskName, 0, "", ListItemStyles.Sub))

                    If selectedTaskID.HasValue AndAlso selectedTaskID.Value = t.ID Then
                        ' Parameters are fetched on demand, only for the selected task and only
                        ' once: ParametersRead is set on the task object, which belongs to the
                        ' list kept in Session, so a later request that reuses that list can skip
                        ' the fetch.
                        If Not t.ParametersRead Then
                            InitOrbisConnection()
                            Using Helper As New Orbis.OrbisHelper(orbisConnection)
                                Try
                                    t.Parameters = Helper.GetTaskParameters(t.ID)
                                    t.ParametersRead = True
                                Catch ex As Exception
                                    Dim msg As String = "Error retreiving Task Parameters: " & ex.Message & ". " & If(ex.InnerException?.Message, "")
                                    env.LogError(System.Web.HttpContext.Current, msg)
                                    errMsg.Errors.Add(msg)
                                End Try
                            End Using
                        End If

                        ShowOrbisParameters(t, ActionDataObject)
                    End If
                Next
            End If
            If orbisTasks.ChildFolders IsNot Nothing Then
                For Each cf As Orbis.Models.Folder In orbisTasks.ChildFolders
                    ShowOrbisTasks(cf, folderName, selectedTaskID, ActionDataObject)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Numbers only the parameters that are not Receive or Answer, starting at 1, and skipped ones
    ''' do not use a number. For [A send, B Receive, C send] the inputs are Param1=A and Param2=C,
    ''' which matches the counter in GetParameters(Task), so the posted values map back to the right
    ''' names.
    ''' </summary>
    Private Sub ShowOrbisParameters(ByRef t As Orbis.Models.Task, ByRef ActionDataObject As ActionData)
        If t.Parameters Is Nothing OrElse t.Parameters.Count = 0 Then
            Return
        End If
        Dim Counter As Integer = 1 'controls are using ids to present, so when showing ignore 0/A/R params.
        For Each p As Orbis.Models.TaskParameter In t.Parameters
            If p.Direction <> Orbis.Models.TaskParameter.Directions.Receive AndAlso
               p.Direction <> Orbis.Models.TaskParameter.Directions.Answer Then
                'welke waarde is geselecteerd?
                Dim selectedVal As String = ""
                If bc.Action = BCDataSourceAction.Edit OrElse bc.Action = BCDataSourceAction.Copy Then
                    ' Saved values are matched by parameter name and only for Edit or Copy; a
                    ' parameter with no saved match shows empty.
                    If ActionDataObject?.Parameters?.Count > 0 Then
                        For Each param As ActionDataParam In ActionDataObject.Parameters
                            If param.Name = p.Name Then
                                selectedVal = param.Value
                                Exit For
                            End If
                        Next
                    End If
                End If
                AddParameter(Counter.ToString(), p.Name, selectedVal)

                Counter = Counter + 1
            End If
        Next
        ' The parameter section is shown only once at least one card has been added; otherwise it
        ' keeps its markup visibility.
        If csParameters.Controls.Count > 0 Then
            csParameters.Visible = True
        End If
    End Sub

    Private Function ParamMightBeSessionID(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then
            Return False
        End If
        s = s.Trim().ToLower()
        Return s.EndsWith("sessionid") OrElse s.EndsWith("session_id") OrElse s.EndsWith("session")
    End Function

    ''' <summary>
    ''' Builds one card with an input whose id is "Param" + IDsuffix; that id is the form key the
    ''' GetParameters overloads read, so both must use the same suffix. The insert icon calls the
    ''' client function ShowInsert with the input id and appears only when the page is editable.
    ''' </summary>
    Private Sub AddParameter(IDsuffix As String, Name As String, Value As Object)
        Dim cf As Exact.Web.UI.Controls.CardField = New Exact.Web.UI.Controls.CardField With {
            .ID = "cfParam" & IDsuffix.ToString()
        }
        cf.Caption = Name
        Dim paramField As Exact.Web.UI.Controls.InputField = New Exact.Web.UI.Controls.InputField With {
            .ID = "Param" & IDsuffix.ToString(),
            .InputSize = 50,
            .MaxLength = 255,
            .Value = Value
        }
        paramField.ReadOnly = Me.ReadOnly
        cf.Controls.Add(paramField)
        If Not Me.ReadOnly Then
            Dim imgAdd As New Exact.Web.UI.Controls.Image With {
                .ID = "imgParam" & IDsuffix.ToString(),
                .ImageSource = "insert.png",
                .ToolTip = term.ConstructTerm(8343, "Add", 30161, ":Property"),
                .ToolTipID = 0,
                .OnClick = "ShowInsert('" & paramField.ID & "');"
            }
            cf.Controls.Add(imgAdd)
        End If
        csParameters.Controls.Add(cf)
    End Sub

    Private Sub ShowStoredProcedureParameters(ByRef t As StoredProcedure, ByRef ActionDataObject As ActionData)
        If t.Parameters Is Nothing OrElse t.Parameters.Count = 0 Then
            Return
        End If
        Dim addedAsSessionID As Boolean = False
        For Each p As StoredProcedureParameter In t.Parameters
            Dim selectedVal As String = ""
            If bc.Action = BCDataSourceAction.Edit OrElse bc.Action = BCDataSourceAction.Copy Then
                If ActionDataObject?.Parameters?.Count > 0 Then
                    For Each param As ActionDataParam In ActionDataObject.Parameters
                        If param.Name = p.Name Then
                            selectedVal = param.Value
                            Exit For
                        End If
                    Next
                End If
            End If
            ' addedAsSessionID limits the session-id default to one parameter; a second name that
            ' looks like a session id falls through to the criteria match.
            If Not addedAsSessionID AndAlso
               String.IsNullOrWhiteSpace(selectedVal) AndAlso
               ParamMightBeSessionID(p.Name) Then
                ' Niet vullen in Easy Verificaties list-page: geen snelle stored procedure aanroepen.
                selectedVal = "@_SessionID"
                addedAsSessionID = True
            ElseIf String.IsNullOrWhiteSpace(selectedVal) Then
                ' Default mapping op basis van Verification Property:
                For Each item As ListItem In cmbPropsCriteria.ListItems
                    ' Relies on cmbPropsCriteria having been loaded in InitUI before this method
                    ' runs; for example a criteria value "Status" fills a parameter named
                    ' "@status".
                    If String.Compare($"@{item.Value}", p.Name, True) = 0 Then
                        selectedVal = $"@{item.Value}"
                        Exit For
                    End If
                Next
            End If
            If String.IsNullOrWhiteSpace(selectedVal) Then
                ' Volgens specificatie hieronder
                If String.Compare(p.Name, "@RequestID", True) = 0 Then
                    selectedVal = "@ID"
                ElseIf String.Compare(p.Name, "@CustomerID", True) = 0 Then
                    If bc.Prop("PageCaption").Value = "Request" Then
                        selectedVal = "@CustomerID"
                    ElseIf bc.Prop("PageCaption").Value = "Document" Then
                        selectedVal = "@Associate"
                    Else
                        selectedVal = "@ID"
                    End If
                ElseIf String.Compare(p.Name, "@Project", True) = 0 OrElse String.Compare(p.Name, "@ProjectNr", True) = 0 OrElse String.Compare(p.Name, "@ProjectNumber", True) = 0 Then
                    If bc.Prop("PageCaption").Value = "Request" Then
                        selectedVal = "@ProjectNumber"
                    ElseIf bc.Prop("PageCaption").Value = "Document" OrElse
                               bc.Prop("PageCaption").Value = "Project" Then
                        selectedVal = "@ProjectNr"
                    End If
                End If
            End If

            AddParameter(p.Position.ToString(), p.Name, selectedVal)
        Next
        If csParameters.Controls.Count > 0 Then
            csParameters.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' A group with no definitions adds nothing, not even its header. The selected definition is
    ''' matched by ID ignoring case, and only its parameters get cards.
    ''' </summary>
    Private Sub ShowEasyWordMergeDefinitions(ByRef wordmergeGroup As EasyWordMergeGroups, selectedDefID As String, ByRef ActionDataObject As ActionData)
        If wordmergeGroup IsNot Nothing AndAlso
           wordmergeGroup.Definitions IsNot Nothing AndAlso
            wordmergeGroup.Definitions.Count > 0 Then
            'Start of new tasks collection
            ActionDetails.ListItems.Add(UIHelpers.AddListItem("0", 0, wordmergeGroup.DisplayName, 0, "", ListItemStyles.Header))

            For Each d As EasyWordMerge In wordmergeGroup.Definitions
                ActionDetails.ListItems.Add(UIHelpers.AddListItem(d.ID, 0, d.DisplayName, 0, "", ListItemStyles.Sub))

                If Not String.IsNullOrWhiteSpace(selectedDefID) AndAlso
                   String.Compare(selectedDefID, d.ID, True) = 0 Then
                    ShowEasyWordMergeDefinitionParameters(d, ActionDataObject)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Merge parameters use their ID both as the input suffix and as the stored name, and show a
    ''' translated caption; saved values are matched on that ID.
    ''' </summary>
    Private Sub ShowEasyWordMergeDefinitionParameters(ByRef t As EasyWordMerge, ByRef ActionDataObject As ActionData)
        If t.Parameters Is Nothing OrElse t.Parameters.Count = 0 Then
            Return
        End If
        For Each p As EasyWordMergeParameter In t.Parameters
            'welke waarde is geselecteerd?
            Dim selectedVal As String = ""
            If bc.Action = BCDataSourceAction.Edit OrElse bc.Action = BCDataSourceAction.Copy Then
                If ActionDataObject?.Parameters?.Count > 0 Then
                    For Each param As ActionDataParam In ActionDataObject.Parameters
                        If param.Name = p.ID Then
                            selectedVal = param.Value
                            Exit For
                        End If
                    Next
                End If
            End If
            AddParameter(p.ID, term.String(p.TermId, p.Caption), selectedVal)
        Next
        If csParameters.Controls.Count > 0 Then
            csParameters.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' With a non-empty ID the URL opens that record (BCAction=1 plus ID); with the default empty
    ''' ID it is a plain link to the page.
    ''' </summary>
    Private Function CreateURL(ByVal url As String, Optional ByVal ID As String = "") As String
        Dim Res As New Exact.Core.UrlCreator(env)

        Res.Ref = url
        If ID.Length > 0 Then
            Res.Add("BCAction", 1)
            Res.Add("ID", ID)
        End If
        Return Res.ToString
    End Function
    ''' <summary>
    ''' Runs only for Insert, Update or Copy. The branch for the current Action validates the
    ''' inputs, adding every problem to bc.Errors, and builds a new ActionData only when the
    ''' selection resolves. "M" and "A" have no branch, so their ActionData is left untouched; when
    ''' validation fails, the previous XML in bc stays as it was.
    ''' </summary>
    Private Sub bc_BeforeValidate()
        If bc.Action = BCDataSourceAction.Insert OrElse
           bc.Action = BCDataSourceAction.Update OrElse
           bc.Action = BCDataSourceAction.Copy Then
            Dim ActionDataHasChanged As Boolean = False
            Dim ActionDataObject As ActionData = Nothing
            Dim ExecuteTableHasChanged As Boolean = False
            Dim tblToExecute As List(Of String) = Nothing
            ' The task ID comes from the control or, failing that, from the raw posted field, the
            ' same fallback InitUI uses.
            If Action.Value = "O" Then
                If ActionDetails.Value Is Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(Request.Form("ActionDetails")) Then
                    ActionDetails.Value = Exact.Core.Tools.ValidateInt32(Request.Form("ActionDetails"))
                End If

                If ActionDetails.Value Is Nothing Then
                    bc.Errors.Add($"{term.ConstructTerm(1795, "Mandatory", 0, ":BPA Platform (Orbis) Task")}")
                Else
                    ' Haal task op uit cache
                    Dim Tasks As List(Of Orbis.Models.Folder) = Nothing
                    ' The selection is checked against the Session copy loaded by InitUI, not
                    ' against a fresh fetch; if that copy is gone, the save fails with a "Missing"
                    ' error.
                    If Session("QuavaVanOrbisTasks") IsNot Nothing Then
                        Tasks = TryCast(Session("QuavaVanOrbisTasks"), List(Of Orbis.Models.Folder))
                    End If
                    If Tasks Is Nothing Then
                        ' Cache leeg, dit kan gebeuren wanneer iemand de pagina lang open heeft laten staan en
                        ' de cache is verlopen.
                        bc.Errors.Add($"{term.ConstructTerm(20005, "Missing", 0, ":BPA Platform (Orbis) Tasks")}")
                    Else
                        ' Zoek opgegeven task op
                        Dim t As Orbis.Models.Task = Nothing
                        ' Searches each top-level folder depth-first and stops at the first folder
                        ' tree that contains the ID.
                        For Each f As Orbis.Models.Folder In Tasks
                            t = GetSelectedOrbisTask(f, ActionDetails.Value)
                            If t IsNot Nothing Then
                                Exit For
                            End If
                        Next
                        If t Is Nothing Then
                            bc.Errors.Add($"{term.ConstructTerm(1795, "Mandatory", 0, ":BPA Platform (Orbis) Task")}")
                        ElseIf t.Disabled Then
                            bc.Errors.Add($"{term.String(0, "BPA Platform (Orbis) Task is Disabled!")}")
                        Else
                            ' Parameter values are read back from the posted "Param" inputs in the
                            ' order ShowOrbisParameters numbered them.
                            ActionDataObject = New ActionData With {
                                .ID = t.ID,
                                .Name = t.Name,
                                .Parameters = GetParameters(t)
                            }
                            ActionDataHasChanged = True
                        End If
                    End If
                End If
            ElseIf Action.Value = "S" OrElse Action.Value = "T" Then
                If ActionDetails.Value Is Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(Request.Form("ActionDetails")) Then
                    ActionDetails.Value = Exact.Core.Tools.ValidateInt32(Request.Form("ActionDetails"))
                End If

                If ActionDetails.Value Is Nothing Then
                    bc.Errors.Add($"{term.ConstructTerm(1795, "Mandatory", 0, ":Stored Procedure")}")
                Else
                    ' Haal task op uit cache
                    Dim lsp As List(Of StoredProcedure) = Nothing
                    If Session("QuavaVanStoredProcedures") IsNot Nothing Then
                        lsp = TryCast(Session("QuavaVanStoredProcedures"), List(Of StoredProcedure))
                    End If
                    If lsp Is Nothing Then
                        ' Cache leeg, dit kan gebeuren wanneer iemand de pagina lang open heeft laten staan en
                        ' de cache is verlopen.
                        bc.Errors.Add($"{term.ConstructTerm(20005, "Missing", 0, ":Stored Procedures")}")
                    Else
                        ' Zoek opgegeven Stored Procedure
                        Dim sp As StoredProcedure = GetSelectedStoredProcedure(lsp, CInt(ActionDetails.Value))
                        If sp Is Nothing Then
                            bc.Errors.Add($"{term.ConstructTerm(1795, "Mandatory", 0, ":Stored Procedure")}")
                        Else
                            ActionDataObject = New ActionData With {
                                .ID = sp.ID,
                                .Name = sp.DisplayName,
                                .Parameters = GetParameters(sp)
                            }
                            ActionDataHasChanged = True
                        End If
                    End If
                End If
                ' "T" also needs a stored procedure (checked above) and at least one table. Blank
                ' selectors are skipped and the rest keep their order: blank, "X", blank, "Y" is
                ' stored as ["X","Y"] and reloads into the first two selectors.
                If Action.Value = "T" Then 'tabellen
                    'kijk of er een tabel is opgegeven
                    If String.IsNullOrWhiteSpace(ExecuteTables.Value) AndAlso
                                String.IsNullOrWhiteSpace(ExecuteTables2.Value) AndAlso
                                String.IsNullOrWhiteSpace(ExecuteTables3.Value) AndAlso
                                String.IsNullOrWhiteSpace(ExecuteTables4.Value) AndAlso
                                String.IsNullOrWhiteSpace(ExecuteTables5.Value) Then
                        bc.Errors.Add($"{term.ConstructTerm(1795, "Mandatory", 0, ":Tabel uitvoeren")}")
                    Else
                        tblToExecute = New List(Of String)
                        'nee, voeg alles bij elkaar.
                        If Not String.IsNullOrWhiteSpace(ExecuteTables.Value) Then
                            tblToExecute.Add(ExecuteTables.Value)
                        End If
                        If Not String.IsNullOrWhiteSpace(ExecuteTables2.Value) Then
                            tblToExecute.Add(ExecuteTables2.Value)
                        End If
                        If Not String.IsNullOrWhiteSpace(ExecuteTables3.Value) Then
                            tblToExecute.Add(ExecuteTables3.Value)
                        End If
                        If Not String.IsNullOrWhiteSpace(ExecuteTables4.Value) Then
                            tblToExecute.Add(ExecuteTables4.Value)
                        End If
                        If Not String.IsNullOrWhiteSpace(ExecuteTables5.Value) Then
                            tblToExecute.Add(ExecuteTables5.Value)
                        End If
                        ExecuteTableHasChanged = True
                    End If
                End If
            ElseIf Action.Value = "N" Then
                ' Connection and path are trimmed but the body is kept as typed; all three checks
                ' run, so every error is reported in one save.
                Dim connectionName As String = ""
                Dim path As String = ""
                Dim body As String = ""
                If N8nConnection.Value IsNot Nothing Then
                    connectionName = Trim(N8nConnection.Value.ToString())
                End If

                If N8nPath.Value IsNot Nothing Then
                    path = Trim(N8nPath.Value.ToString())
                End If

                If N8nBody.Value IsNot Nothing Then
                    body = N8nBody.Value.ToString()
                End If

                Dim isValid As Boolean = True

                If connectionName.Length = 0 Then
                    bc.Errors.Add($"{term.ConstructTerm(1795, "Mandatory", 0, ":n8n", 27055, "-Connection")}")
                    isValid = False
                Else
                    ' The name must still resolve to a configured connection, not merely be
                    ' non-empty.
                    If QuavaVan.General.N8nConnectionHelper.GetN8nConnection(env, connectionName) Is Nothing Then
                        bc.Errors.Add($"{term.ConstructTerm(20006, "Invalid", 0, ":n8n", 27055, "-Connection")}")
                        isValid = False
                    End If
                End If

                If path.Length = 0 Then
                    bc.Errors.Add($"{term.ConstructTerm(1795, "Mandatory", 0, ":Pad")}")
                    isValid = False
                End If

                ' An empty body is allowed; a non-empty body must pass IsValidJsonBody.
                If body.Length > 0 AndAlso Not IsValidJsonBody(body) Then
                    bc.Errors.Add($"{term.ConstructTerm(20006, "Invalid", 0, ":JSON")}")
                    isValid = False
                End If

                If isValid Then
                    ' The n8n ActionData carries only connection, path and body, with no ID, Name
                    ' or parameter list.
                    ActionDataObject = New ActionData With {
                        .ConnectionName = connectionName,
                        .Path = path,
                        .Body = body
                    }
                    ActionDataHasChanged = True
                End If
            ElseIf Action.Value = "W" Then
                ' Same pattern as the other actions, with a GUID key and the merge groups cached
                ' in Session.
                If ActionDetails.Value Is Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(Request.Form("ActionDetails")) Then
                    ActionDetails.Value = Exact.Core.Tools.ValidateGuid(Request.Form("ActionDetails"))
                End If

                If ActionDetails.Value Is Nothing Then
                    bc.Errors.Add($"{term.ConstructTerm(1795, "Mandatory", 421000, ":Easy WordMerge", 421008, "-Definition")}")
                Else
                    ' Haal actions op uit cache
                    Dim WordMerges As List(Of EasyWordMergeGroups) = Nothing
                    If Session("QuavaVanWordMerges") IsNot Nothing Then
                        WordMerges = TryCast(Session("QuavaVanWordMerges"), List(Of EasyWordMergeGroups))
                    End If
                    If WordMerges Is Nothing Then
                        ' Cache leeg, dit kan gebeuren wanneer iemand de pagina lang open heeft laten staan en
                        ' de cache is verlopen.
                        bc.Errors.Add($"{term.ConstructTerm(20005, "Missing", 421000, ":Easy WordMerge", 421004, "-Definitions")}")
                    Else
                        ' Zoek opgegeven actie op
                        Dim merge As EasyWordMerge = GetSelectedEasyWordmerge(WordMerges, ActionDetails.Value)
                        If merge Is Nothing Then
                            bc.Errors.Add($"{term.ConstructTerm(1795, "Mandatory", 421000, ":Easy WordMerge", 421008, "-Definition")}")
                        Else
                            ActionDataObject = New ActionData With {
                                .ID = merge.ID,
                                .Name = merge.DisplayName,
                                .Parameters = GetParameters(merge)
                            }
                            ActionDataHasChanged = True
                        End If
                    End If
                End If
            End If
            ' The same XML goes to the bc property and to the hidden ActionData control, so the
            ' control matches what will be stored.
            If ActionDataHasChanged Then
                Using sw As StringWriter = New StringWriter
                    Dim serializer As New System.Xml.Serialization.XmlSerializer(ActionDataObject.GetType)
                    serializer.Serialize(sw, ActionDataObject)
                    Dim res As String = sw.ToString()
                    sw.Close()
                    bc.Prop("ActionData").Value = res
                    ActionData.Value = res
                End Using
            End If
            ' The table list is stored as XML, which InitUI turns back into a string list with
            ' Xml2Object.
            If ExecuteTableHasChanged Then
                Dim res As String = GarlaTor.General.Serializers.Object2Xml(Of List(Of String))(tblToExecute, True)
                bc.Prop("ExecuteTable").Value = res
                ExecuteTable.Value = res
            End If
        End If
    End Sub

    Private Function IsValidJsonBody(body As String) As Boolean
        Try
            Dim json As String = Regex.Replace(body, "@[A-Za-z0-9_]+", "null")
            json = json.Replace("""null""", "null")
            Dim serializer As New JavaScriptSerializer()
            serializer.DeserializeObject(json)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the folder's own tasks first, then recurses into subfolders in order, and returns the
    ''' first task with the ID, or Nothing when there is none.
    ''' </summary>
    Private Function GetSelectedOrbisTask(ByRef root As Orbis.Models.Folder, id As Integer) As Orbis.Models.Task
        ' Check taken onder huidige folder
        If root.Tasks IsNot Nothing Then
            For Each o As Orbis.Models.Task In root.Tasks
                If o.ID = id Then
                    Return o
                End If
            Next
        End If

        ' Ga dieper op zoek
        If root.ChildFolders IsNot Nothing Then
            For Each cf As QuavaVan.Orbis.Models.Folder In root.ChildFolders
                Dim t As Orbis.Models.Task = GetSelectedOrbisTask(cf, id)
                If t IsNot Nothing Then
                    Return t
                End If
            Next
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Any followed by SingleOrDefault returns the single match; if two cached procedures share the
    ''' ID, SingleOrDefault throws InvalidOperationException.
    ''' </summary>
    Private Function GetSelectedStoredProcedure(ByRef root As List(Of StoredProcedure), id As Integer) As StoredProcedure

        If root.Any(Function(x) x.ID = id) Then
            Return root.SingleOrDefault(Function(x) x.ID = id)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the definition from the first group that contains the ID, ignoring case; duplicate
    ''' IDs within that group make SingleOrDefault throw.
    ''' </summary>
    Private Function GetSelectedEasyWordmerge(ByRef root As List(Of EasyWordMergeGroups), id As String) As EasyWordMerge
        For Each m As EasyWordMergeGroups In root
            If m.Definitions IsNot Nothing Then
                If m.Definitions.Any(Function(x) String.Compare(x.ID, id, True) = 0) Then
                    Return m.Definitions.SingleOrDefault(Function(x) String.Compare(x.ID, id, True) = 0)
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the task has no parameter list, and an empty list when all parameters
    ''' are Receive or Answer. The counter skips the same directions as ShowOrbisParameters so each
    ''' name pairs with its "ParamN" input, and a missing form key gives Nothing as the value.
    ''' </summary>
    Private Function GetParameters(ByRef t As Orbis.Models.Task) As List(Of ActionDataParam)
        Dim res As List(Of ActionDataParam) = Nothing
        If t.Parameters IsNot Nothing Then
            res = New List(Of ActionDataParam)
            Dim cntr As Integer = 1
            For Each p As Orbis.Models.TaskParameter In t.Parameters
                If p.Direction <> Orbis.Models.TaskParameter.Directions.Receive AndAlso
                    p.Direction <> Orbis.Models.TaskParameter.Directions.Answer Then
                    'welke waarde is geselecteerd?
                    Dim selectedVal As String = Request.Form("Param" & cntr.ToString())
                    res.Add(New ActionDataParam() With {.Name = p.Name, .Value = selectedVal})
                    cntr = cntr + 1
                End If
            Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Reads each value from "Param" + Position, the suffix ShowStoredProcedureParameters gave the
    ''' input.
    ''' </summary>
    Private Function GetParameters(ByRef t As StoredProcedure) As List(Of ActionDataParam)
        Dim res As List(Of ActionDataParam) = Nothing
        If t.Parameters IsNot Nothing Then
            res = New List(Of ActionDataParam)
            For Each p As StoredProcedureParameter In t.Parameters
                Dim selectedVal As String = Request.Form("Param" & p.Position.ToString())
                res.Add(New ActionDataParam() With {.Name = p.Name, .Value = selectedVal})
            Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Both the form key and the stored Name use the parameter ID, matching
    ''' ShowEasyWordMergeDefinitionParameters.
    ''' </summary>
    Private Function GetParameters(ByRef t As EasyWordMerge) As List(Of ActionDataParam)
        Dim res As List(Of ActionDataParam) = Nothing
        If t.Parameters IsNot Nothing Then
            res = New List(Of ActionDataParam)
            For Each p As EasyWordMergeParameter In t.Parameters
                Dim selectedVal As String = Request.Form("Param" & p.ID.ToString())
                res.Add(New ActionDataParam() With {.Name = p.ID, .Value = selectedVal})
            Next
        End If
        Return res
    End Function
End Class
