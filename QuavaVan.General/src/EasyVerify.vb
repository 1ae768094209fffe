' Runs configurable verification rules against a page's business component record. Each active
' rule may carry a SQL criteria with @Property placeholders; when the criteria matches, the rule
' shows a message, denies access, or queues an external action (stored procedure, table execution,
' Orbis task, Easy WordMerge merge or n8n call). Verify is the entry point: it loads the rules,
' builds the placeholder list with GetProperties, checks each rule through ExecuteValidation, then
' runs the queued actions and reports the messages last. ReplaceValues is the shared placeholder
' engine and formats each value for SQL, display text, JSON or raw parameter use depending on its
' mode. GetProperties must run before ReplaceValues because it fills the dirty-property map that
' ReplaceValues reads.
Imports System.Text.RegularExpressions
Imports Exact.Core
Imports Exact.Core.ErrorMessages
Imports Exact.Core.Tools
Imports Exact.Data
Imports Exact.Repository
Imports Exact.Repository.Ext
Imports Exact.Web.UI.Controls
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports QuavaVan.General.Queries
Imports GarlaTor.General
Imports Exact.Common

''' <summary>
''' One instance serves one verification run: the SessionID and the dirty-property map live on the
''' instance, so every placeholder and every table execution within a run shares them.
''' </summary>
Public Class EasyVerify
    Private ReadOnly env As Exact.Core.Environment
    Private ReadOnly conn As EDLConnection
    Private ReadOnly page As Exact.Web.UI.Page.Base
    ''' <summary>
    ''' Filled by GetProperties from the caller's dirty-property dictionary and keyed by the
    ''' converted names. ReplaceValues reads it for placeholders that start with _ and end with
    ''' _Changed; it stays Nothing when no dirty properties were passed.
    ''' </summary>
    Private DirtyPropsNamed As Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Set again at the start of each Verify call. When True, only the first rule that passes the
    ''' filters is processed and at most one action runs.
    ''' </summary>
    Private InDemoMode As Boolean = False
    ''' <summary>
    ''' Switched on only around the ReplaceValues call for HTML-formatted messages, so values
    ''' inserted into HTML text are encoded while criteria, JSON and parameter replacements are not.
    ''' </summary>
    Private HtmlEncodeValues As Boolean = False

    ''' <summary>
    ''' Created once per instance. It is substituted for the _SessionID placeholder and also passed
    ''' to ExecuteTableHelper, so a stored procedure and the tables run by the same ExecuteTable
    ''' action see one shared value.
    ''' </summary>
    Private SessionID As Guid

    ''' <summary>
    ''' page may be Nothing, as with the one-argument overload; an AccessDenied rule is then skipped
    ''' instead of ending the run.
    ''' </summary>
    Public Sub New(ByRef env As Exact.Core.Environment, ByRef page As Exact.Web.UI.Page.Base)
        Me.env = env
        conn = env.Connection
        Me.page = page
        Me.SessionID = Guid.NewGuid
    End Sub

    Public Sub New(ByRef env As Exact.Core.Environment)
        Me.New(env, Nothing)
    End Sub

    ''' <summary>
    ''' Display runs when a page is shown and reports by adding controls; Repository runs on save
    ''' and reports by throwing. afterwrite has the same value as Repository, so every check treats
    ''' the two alike.
    ''' </summary>
    Public Enum Modes
        Display
        Repository
        afterwrite = Repository
    End Enum

    ''' <summary>
    ''' Selects how ReplaceValues turns a property value into text. Message gives readable display
    ''' text, Criteria gives SQL literals and Json gives JSON tokens. Orbis, StoredProcedure and
    ''' EasyWordMerge return a raw parameter value without any text substitution.
    ''' </summary>
    Public Enum ReplaceModes
        Message
        Criteria
        Orbis
        StoredProcedure
        EasyWordMerge
        Json
    End Enum

    ''' <summary>
    ''' Input for Verify. When bc is set, its BusinessComponent is used as loaded by the page;
    ''' otherwise the BC named in PageInfo is created and opened with KeyValue. RepositoryIsNew must
    ''' be True or False in Repository mode, and UseDefault means unset.
    ''' </summary>
    Public Class VerifySettings
        Public Property AppName As String
        Public Property PageInfo As Models.PageInfo
        Public Property Card As CardControl
        Public Property Page As Exact.Web.UI.Page.Base
        Public Property ErrMsg As BCErrorMessages
        Public Property KeyValue As Object
        Public Property bc As BCDataSource
        Public Property DirtyProps As Dictionary(Of String, Boolean)
        ''' <summary>
        ''' Values for Prev_ placeholders, looked up by the full placeholder name including the
        ''' Prev_ prefix.
        ''' </summary>
        Public Property PreviousValuesProps As Dictionary(Of String, Object)
        Public Property VerifyMode As Modes
        Public Property RepositoryIsNew As TriState = TriState.UseDefault
    End Class

    ''' <summary>
    ''' One entry to report, built either from a matching Message rule or from the exception of a
    ''' failed action.
    ''' </summary>
    Private Class MessageToDisplay
        Public Property Text As String
        Public Property Format As Models.Verification.Formats
        Public Property Type As Models.Verification.Types
    End Class

    ''' <summary>
    ''' The order matters. All rules are evaluated first, non-message actions are queued and run
    ''' afterwards, and messages are reported last, so a failing action can still add its error to
    ''' the same report.
    ''' </summary>
    Public Sub Verify(ByRef settings As VerifySettings)
        'Check license (demo mode)
        InDemoMode = General.Settings.CheckLicense_InDemoMode(env)

        ' Repository mode needs an explicit new-or-existing flag because the _Action placeholder
        ' falls back to it when no BCDataSource is supplied. Leaving it at UseDefault throws
        ' before any rule is read.
        If settings.VerifyMode = Modes.Repository AndAlso settings.RepositoryIsNew = TriState.UseDefault Then
            Throw New ArgumentNullException("RepositoryModeIsNew")
        End If

        'Any verifications for this page?
        Dim oQuery As New VerifyQueriesCommand With {
            .Active = TriState.True,
            .PageID = settings.PageInfo.ID
        }
        Dim verifications As List(Of Models.Verification) = (New VerifyQueries(env)).GetVerifications(oQuery)
        ' Without active rules for the page, the method returns before any BC is created or
        ' opened.
        If verifications Is Nothing OrElse verifications.Count = 0 Then Exit Sub 'No verifications

        'Get BC and open record (if in repsository mode)
        Dim bc As BusinessComponent = Nothing
        Dim bcdiInRepositoryMode As Boolean
        ' Without a data source from the page, the BC is created from the page's business
        ' component name and opened by key below. With a data source, the page's own BC and its
        ' current, possibly unsaved, values are used.
        If settings.bc Is Nothing Then
            bc = New BusinessComponent(env, settings.PageInfo.BusinessComponent)
            bcdiInRepositoryMode = True
        Else
            bc = settings.bc.BusinessComponent
            bcdiInRepositoryMode = False
        End If
        ' Builds the placeholder list before the record is opened; this call also sets
        ' DirtyPropsNamed, which every later ReplaceValues call relies on.
        Dim props As List(Of String) = GetProperties(bc, settings.DirtyProps, settings.VerifyMode) 'Get a list of properties (sorted by length)
        If bcdiInRepositoryMode Then
            ' Without a key no record can be opened, so the run stops after logging and no rule is
            ' evaluated.
            If settings.KeyValue Is Nothing Then
                LogError($"Supposed to check for page {settings.PageInfo.ASPXPage} but no key value.")
                Exit Sub
            Else
                ' Loads the stored record with the WriteNoWait lock mode, so the placeholders read
                ' the saved values rather than page input.
                bc.Edit(settings.KeyValue, ERLockMode.WriteNoWait, EREditOptions.None)
            End If
        End If

        'Check all verifications
        Dim messages As New List(Of MessageToDisplay)
        ' Despite its name, this collects every non-message action (Orbis, stored procedure,
        ' execute table, Easy WordMerge and n8n) in rule order. These actions run only after all
        ' rules have been evaluated.
        Dim orbisActions As New List(Of Models.ActionData)
        ' Holds criteria errors, collected for admins only, which are later appended as
        ' information messages.
        Dim useractions As New List(Of String)

        Dim IsAdmin = env.IsAdmin
        Dim OrbisIntegrationEnabled = General.Settings.OrbisIntegrationEnabled(env)
        Dim EasyWordMergeIntegrationEnabled = General.Settings.EasyWordMergeIntegrationEnabled(env)
        Dim N8nIntegrationEnabled = General.Settings.N8nIntegrationEnabled(env)
        ' Set when a matching Message rule with AfterSave timing is found in Repository mode;
        ' every queued action is then dropped.
        Dim aborted As Boolean = False

        ' Rules are handled in the order GetVerifications returns them. Each rule must pass the
        ' timing filter and the integration filter, and then its criteria, before it produces a
        ' message or queues an action.
        For Each verification In verifications
            'Verification mode?
            If settings.VerifyMode = Modes.Repository AndAlso verification.MessageTiming = Models.Verification.Timings.Display Then Continue For
            If settings.VerifyMode = Modes.Display AndAlso verification.MessageTiming = Models.Verification.Timings.AfterSave Then Continue For

            'Right type of action?
            If verification.Action = Models.Verification.Actions.Orbis AndAlso Not OrbisIntegrationEnabled Then
                ' A rule whose integration is switched off in the settings is ignored completely,
                ' including its criteria.
                Continue For
            ElseIf verification.Action = Models.Verification.Actions.EasyWordMerge AndAlso Not EasyWordMergeIntegrationEnabled Then
                Continue For
            ElseIf verification.Action = Models.Verification.Actions.N8n AndAlso Not N8nIntegrationEnabled Then
                Continue For
            End If

            'Execute Validation SQL
            Dim CriteriaError As String = Nothing
            ' ExecuteValidation also returns True when the criteria query itself fails. The
            ' failure text then arrives in CriteriaError and is kept only when the current user is
            ' an admin.
            If ExecuteValidation(bc, settings, verification, props, CriteriaError) Then
                If IsAdmin AndAlso Not String.IsNullOrWhiteSpace(CriteriaError) Then useractions.Add(CriteriaError)
                'Criteria met
                If verification.Action = Models.Verification.Actions.Message Then '--------------------------------------------------------------------
                    'Display message
                    'turn prop values into texts
                    Dim replaced As Object
                    ' For HTML messages the inserted values are encoded. The Finally resets the
                    ' flag even if replacement throws, so later criteria and JSON replacements are
                    ' never encoded.
                    HtmlEncodeValues = (verification.MessageFormat = Models.Verification.Formats.Html)
                    Try
                        replaced = ReplaceValues(bc, settings, verification.Message, props, ReplaceModes.Message)
                    Finally
                        HtmlEncodeValues = False
                    End Try

                    Dim message As New MessageToDisplay With {
                        .Text = replaced,
                        .Format = verification.MessageFormat,
                        .Type = verification.MessageType
                    }
                    'For demo purpose
                    If InDemoMode Then message.Text = "Easy Verify Demo Mode - " & message.Text
                    messages.Add(message)

                    ' A matching AfterSave message during a save marks the run as aborted, so no
                    ' queued action executes. The message itself is still thrown at the end with
                    ' the others.
                    If settings.VerifyMode = Modes.Repository AndAlso verification.MessageTiming = Models.Verification.Timings.AfterSave Then
                        aborted = True
                    End If
                Else
                    'Action
                    If verification.Action = Models.Verification.Actions.AccessDenied AndAlso page IsNot Nothing Then '----------------------------------------------
                        ' Access denial ends the run at once: messages collected so far are not
                        ' shown and queued actions do not run. Without a page, this branch is
                        ' skipped and the rule has no effect.
                        page.AccessDenied()
                        Exit Sub
                    ElseIf verification.Action = Models.Verification.Actions.Orbis OrElse
                            verification.Action = Models.Verification.Actions.StoredProcedure OrElse
                            verification.Action = Models.Verification.Actions.ExecuteTable OrElse
                            verification.Action = Models.Verification.Actions.EasyWordMerge OrElse
                            verification.Action = Models.Verification.Actions.N8n Then
                        ' Queues the action's data object, which carries its own Action value; the
                        ' execution loop below switches on that value.
                        orbisActions.Add(verification.ActionDataObject)
                    End If
                End If
            End If

            'For demo purpose
            If InDemoMode Then Exit For
        Next

        'For demo purpose
        If aborted Then
            ' An aborting message takes precedence over every queued action, whatever the demo
            ' mode.
            orbisActions.Clear()
        ElseIf InDemoMode AndAlso orbisActions.Count > 1 Then
            ' Demo mode keeps only the first queued action; three queued actions, for example,
            ' become one.
            orbisActions.RemoveRange(1, orbisActions.Count - 1)
        End If

        'Execute actions
        If orbisActions.Count > 0 Then
            Dim orbisHelper As QuavaVan.Orbis.OrbisHelper = Nothing
            ' The Orbis connection is built once, and only when a queued action needs it. If
            ' building fails, the error is logged and the helper stays Nothing; each Orbis task
            ' then fails inside ExecuteOrbisTask and is only logged there.
            If OrbisIntegrationEnabled AndAlso orbisActions.Any(Function(x) x.Action = Models.Verification.Actions.Orbis) Then
                Try
                    Dim info = General.Settings.GetOrbisConnectionInfo(env)
                    orbisHelper = New QuavaVan.Orbis.OrbisHelper(info)
                Catch ex As Exception
                    Dim s = $"Error connecting with Orbis: {ex.Message}"
                    If ex.InnerException IsNot Nothing Then s &= $". {ex.InnerException.Message}"
                    LogError(s)
                End Try
            End If
            ' Actions run in queue order. Orbis failures are only logged, while failures of the
            ' other kinds become error messages. In Repository mode those messages end up in the
            ' thrown exception.
            For Each action In orbisActions
                If action.Action = Models.Verification.Actions.Orbis Then
                    ExecuteOrbisTask(action, orbisHelper, bc, settings, props)
                ElseIf action.Action = Models.Verification.Actions.StoredProcedure Then
                    Try
                        ExecuteStoredProcedure(action, bc, settings, props)
                    Catch ex As Exception
                        Dim message = New MessageToDisplay With {
                            .Text = ex.Message,
                            .Format = Models.Verification.Formats.Text,
                            .Type = Models.Verification.Types.Error
                        }
                        messages.Add(message)
                        If settings.VerifyMode = Modes.Repository Then aborted = True
                    End Try
                ElseIf action.Action = Models.Verification.Actions.ExecuteTable Then
                    Try
                        ' An ExecuteTable action first runs its stored procedure and then its
                        ' tables. If the procedure throws, no table runs.
                        ExecuteStoredProcedure(action, bc, settings, props)
                        ExecuteTable(action, bc, settings, props)
                    Catch ex As Exception
                        Dim message = New MessageToDisplay With {
                            .Text = ex.Message,
                            .Format = Models.Verification.Formats.Text,
                            .Type = Models.Verification.Types.Error
                        }
                        messages.Add(message)
                        If settings.VerifyMode = Modes.Repository Then aborted = True
                    End Try
                ElseIf action.Action = Models.Verification.Actions.N8n Then
                    Try
                        ExecuteN8nTask(action, bc, settings, props)
                    Catch ex As Exception
                        Dim message = New MessageToDisplay With {
                            .Text = ex.Message,
                            .Format = Models.Verification.Formats.Text,
                            .Type = Models.Verification.Types.Error
                        }
                        messages.Add(message)
                        If settings.VerifyMode = Modes.Repository Then aborted = True
                    End Try
                ElseIf action.Action = Models.Verification.Actions.EasyWordMerge Then
                    Try
                        ExecuteEasyWordMergeTask(action, bc, settings, props)
                    Catch ex As Exception
                        Dim message = New MessageToDisplay With {
                            .Text = ex.Message,
                            .Format = Models.Verification.Formats.Text,
                            .Type = Models.Verification.Types.Error
                        }
                        messages.Add(message)
                        If settings.VerifyMode = Modes.Repository Then aborted = True
                    End Try
                End If
            Next
        End If

        'Append userActions
        If useractions.Count > 0 AndAlso (settings.VerifyMode = Modes.Display OrElse messages.Count > 0) Then
            For Each msg In useractions
                messages.Add(New MessageToDisplay With {
                    .Text = $"Easy Verify: {msg}",
                    .Format = Models.Verification.Formats.Text,
                    .Type = Models.Verification.Types.Information
                })
            Next
        End If

        'Display messages
        If messages.Count > 0 Then
            ' Repository mode reports by throwing from RaiseError; Display mode adds controls and
            ' scripts to the page.
            If settings.VerifyMode = Modes.Repository Then
                RaiseError(messages)
            Else
                AddErrorControls(settings, messages)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins all message texts into one exception message, separated by CrLf. Plain-text messages
    ''' are HTML-encoded and HTML messages are kept as they are, so the combined text can be
    ''' rendered as HTML. The method always throws.
    ''' </summary>
    Private Sub RaiseError(ByRef messages As List(Of MessageToDisplay))

        Dim allErrors As String = ""
        For Each message In messages
            If allErrors.Length > 0 Then allErrors += vbCrLf
            If message.Format = Models.Verification.Formats.Html Then
                allErrors += message.Text
            Else
                allErrors += HttpUtility.HtmlEncode(message.Text)
            End If
        Next

        Throw New Exception(allErrors)
    End Sub

    ''' <summary>
    ''' Splits the messages into popup texts and in-page message controls. The in-page controls are
    ''' first placed inside a hidden div; a jQuery startup script then moves each one in front of a
    ''' page-specific anchor element.
    ''' </summary>
    Private Sub AddErrorControls(ByRef settings As VerifySettings, ByRef messages As List(Of MessageToDisplay))
        Dim pageErrmsgId As Integer = 0
        Dim bcerr As New List(Of BCErrorMessages)

        Dim popupMsg As New List(Of String)

        For Each message In messages
            If message.Type = Models.Verification.Types.PopUp Then
                popupMsg.Add(message.Text)
            Else
                ' IDs count up from 1 (errmsgEasyVerify1, errmsgEasyVerify2 and so on) and use
                ' static client IDs, so the '#id' selectors in the startup script find the
                ' rendered elements.
                pageErrmsgId += 1
                Dim errmsg As New BCErrorMessages With {
                    .ID = "errmsgEasyVerify" & pageErrmsgId.ToString,
                    .ClientIDMode = System.Web.UI.ClientIDMode.Static
                }
                ' Message types other than Error and Information keep the control's default mode.
                If message.Type = Models.Verification.Types.Error Then
                    errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Page
                ElseIf message.Type = Models.Verification.Types.Information Then
                    errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Information
                End If
                errmsg.Errors.Add(message.Text, message.Format = Models.Verification.Formats.Html)
                bcerr.Add(errmsg)
            End If
        Next

        If bcerr.Count > 0 Then
            Dim startupScript As New System.Text.StringBuilder
            Dim hidden As New HtmlGenericControl("div")
            hidden.Style.Add("display", "none")
            'Add errormessages on page
            If String.Compare(settings.PageInfo.ASPXPage.ToLower, "wflrequest.aspx", True) = 0 Then
                ' This branch walks the list backwards. Each insertBefore puts its element
                ' directly before the table, so with messages 1 and 2, message 2 is inserted first
                ' and message 1 lands after it, giving the order 2, 1.
                For i As Integer = bcerr.Count - 1 To 0 Step -1
                    Dim item = bcerr.Item(i)
                    hidden.Controls.Add(item)
                    startupScript.AppendFormat("$('#{0}').insertBefore($('table.WorkflowBlock'));", item.ID)
                Next
            ElseIf String.Compare(settings.PageInfo.ASPXPage.ToLower, "hrmresourcecard.aspx", True) = 0 Then
                For Each item In bcerr
                    hidden.Controls.Add(item)
                    startupScript.AppendFormat("$('#{0}').insertBefore($('#csPicture'));", item.ID)
                Next
            ElseIf String.Compare(settings.PageInfo.ASPXPage.ToLower, "docview.aspx", True) = 0 Then
                For Each item In bcerr
                    hidden.Controls.Add(item)
                    startupScript.AppendFormat("$('#{0}').insertBefore($('#divMainContent'));", item.ID)
                Next
            ElseIf String.Compare(settings.PageInfo.ASPXPage.ToLower, "docdocumentedit.aspx", True) = 0 Then
                For Each item In bcerr
                    hidden.Controls.Add(item)
                    startupScript.AppendFormat("$('#{0}').insertBefore($('#tbMain'));", item.ID)
                Next
            Else
                For Each item In bcerr
                    hidden.Controls.Add(item)
                    startupScript.AppendFormat("$('#{0}').insertBefore($('div.ScrollableContent'));", item.ID)
                Next
            End If
            ' The page's own control collection is tried first, and the form is used if that
            ' fails. If both fail, the error is logged but the startup script is still appended,
            ' and its selectors then find nothing.
            Try
                settings.Page.Controls.Add(hidden)
            Catch ex As Exception
                Try
                    settings.Page.Form.Controls.Add(hidden)
                Catch ex2 As Exception
                    Dim s As String = "Error adding controls on page " & settings.PageInfo.ASPXPage & ": " & ex.Message
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message <> ex.Message Then s &= ". " & ex.InnerException.Message
                    LogError(s)
                End Try
            End Try

            'JavaScript om record te verplaatsen
            settings.Page.AppendStartUpScript(startupScript.ToString)
        End If

        ' Popup texts are joined with a blank line between them, JavaScript-encoded, and shown
        ' through a single SysAlert call. Without a page they are dropped.
        If popupMsg.Count > 0 AndAlso settings.Page IsNot Nothing Then
            Dim fullText As String = ""
            For Each msg In popupMsg
                If fullText.Length > 0 Then fullText &= vbCrLf & vbCrLf
                fullText &= msg
            Next
            fullText = JavaScriptEncode(fullText)
            Dim bntuResume = String.Format("SysAlert(0, '{0}');", fullText)
            settings.Page.AppendStartUpScript(bntuResume)
        End If
    End Sub

    '-----------------------------------------------------------------------------------------------------------------
    ' ExecuteOrbisTask
    '-----------------------------------------------------------------------------------------------------------------
    Private Sub ExecuteOrbisTask(
        ByRef actionData As Models.ActionData,
        ByRef orbisHelper As QuavaVan.Orbis.OrbisHelper,
        ByRef ebc As BusinessComponent,
        ByRef settings As VerifySettings,
        ByRef props As List(Of String))

        ' Parameter values that contain @ are resolved in Orbis mode. The whole value then becomes
        ' the raw value of the first matching property, or blank for empty, blob and picture
        ' values; with no match, or without @, the configured text passes through unchanged.
        Try
            Dim input = New Dictionary(Of String, Object)
            If actionData.Parameters IsNot Nothing Then
                For Each p In actionData.Parameters
                    Dim v As String = p.Value
                    If Not String.IsNullOrWhiteSpace(p.Value) AndAlso p.Value.IndexOf("@") > -1 Then
                        v = ReplaceValues(ebc, settings, p.Value, props, ReplaceModes.Orbis)
                    End If
                    input.Add(p.Name, v)
                Next
            End If
            ' Any exception, including the one caused by a Nothing helper, is caught below and
            ' only logged. An Orbis task therefore never stops the run or adds a message.
            orbisHelper.CallTask(actionData.ID, QuavaVan.Orbis.OrbisHelper.CallTypes.Other, input)
        Catch ex As Exception
            Dim s = $"Error executing Orbis Task {actionData.ID} - {actionData.Name}: {ex.Message}"
            If ex.InnerException IsNot Nothing Then s &= $". {ex.InnerException.Message}"
            LogError(s)
        End Try
    End Sub

    ''' <summary>
    ''' Execute a stored procedure
    ''' </summary>
    ''' <param name="actionData">All data to execute</param>
    ''' <param name="ebc">Business component</param>
    ''' <param name="settings">EasyVerify settings</param>
    ''' <param name="props">List of properties (to replace in the parameters; like @PROP)</param>
    ''' <remarks>If error occures an error will be raised</remarks>
    Private Sub ExecuteStoredProcedure(
        ByRef actionData As Models.ActionData,
        ByRef ebc As BusinessComponent,
        ByRef settings As VerifySettings,
        ByRef props As List(Of String))

        ' Placeholder values are resolved in StoredProcedure mode, which returns the matched
        ' property's typed value, or Nothing for empty, blob and picture values. Values without @
        ' are passed as their configured strings.
        Try
            Dim input = New Dictionary(Of String, Object)
            If actionData.Parameters IsNot Nothing Then
                For Each p In actionData.Parameters
                    Dim v As Object
                    If Not String.IsNullOrWhiteSpace(p.Value) AndAlso p.Value.IndexOf("@") > -1 Then
                        v = ReplaceValues(ebc, settings, p.Value, props, ReplaceModes.StoredProcedure)
                    Else
                        v = p.Value
                    End If
                    input.Add(p.Name, v)
                Next
            End If

            Dim params As New List(Of Object)
            ' Builds a named-argument exec statement with positional parameters. Procedure p with
            ' parameters A and B becomes 'exec p A=@P1,  B=@P2', where @P1 and @P2 are bound in
            ' that order. The number comes from params.Count right after each add, and the
            ' configured names are used verbatim.
            Dim sql As String = "exec " & actionData.Name
            ' With no parameters, the statement is just exec followed by the procedure name.
            If actionData.Parameters IsNot Nothing AndAlso actionData.Parameters.Count > 0 Then
                Dim first As Boolean = True
                For Each p In input
                    If p.Value Is Nothing Then
                        params.Add(Nothing)
                    Else
                        params.Add(p.Value)
                    End If
                    If Not first Then sql &= ", "
                    sql &= $" {p.Key}=@P{params.Count}"
                    first = False
                Next
            End If

            ' Runs on the environment's own connection, not on a rule-specific one, with a timeout
            ' argument of 300.
            conn.QueryUnsecure(sql, params.ToArray, EDLQueryOptions.None, Nothing, 300)
        Catch ex As Exception
            Dim s = $"Error executing Stored Procedure {actionData.Name}: {ex.Message}"
            If ex.InnerException IsNot Nothing Then s &= $". {ex.InnerException.Message}"
            LogError(s)
            ' Logged and then rethrown, so Verify turns the failure into an error message.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Execute table
    ''' </summary>
    ''' <param name="actionData">All data to execute</param>
    ''' <param name="ebc">Business component</param>
    ''' <param name="settings">EasyVerify settings</param>
    ''' <param name="props">List of properties</param>
    ''' <remarks>If error occures an error will be raised</remarks>
    Private Sub ExecuteTable(
        ByRef actionData As Models.ActionData,
        ByRef ebc As BusinessComponent,
        ByRef settings As VerifySettings,
        ByRef props As List(Of String))

        ' Tracks the current table so the log names the one that failed. Tables run in list order
        ' with this instance's SessionID, and the loop stops at the first failure.
        Dim currentTable As String = ""
        Try
            Dim executeTableHelper As New ExecuteTableHelper(env)
            For Each table In actionData.ExecuteTable
                currentTable = table
                executeTableHelper.ExecuteTable(table, SessionID)
            Next
        Catch ex As Exception
            Dim s = $"Error executing table {currentTable}: {ex.Message}"
            If ex.InnerException IsNot Nothing Then s &= $". {ex.InnerException.Message}"
            LogError(s)
            Throw
        End Try
    End Sub

    Private Sub ExecuteEasyWordMergeTask(
        ByRef actionData As Models.ActionData,
        ByRef ebc As BusinessComponent,
        ByRef settings As VerifySettings,
        ByRef props As List(Of String))

        Try
            ' Parameters are resolved the same way as for Orbis tasks, but in EasyWordMerge mode,
            ' where empty, blob and picture values become Nothing.
            Dim input = New Dictionary(Of String, Object)
            If actionData.Parameters IsNot Nothing Then
                For Each p In actionData.Parameters
                    Dim v As String = p.Value
                    If Not String.IsNullOrWhiteSpace(p.Value) AndAlso p.Value.IndexOf("@") > -1 Then
                        v = ReplaceValues(ebc, settings, p.Value, props, ReplaceModes.EasyWordMerge)
                    End If
                    input.Add(p.Name, v)
                Next
            End If
            Dim result As Models.ExecuteTask.Result = EasyWordMergeHelper.ExecuteWordMerge(env, actionData.ID, input)
            ' A returned ErrorResult becomes an exception whose text is its errors joined by CrLf.
            ' The catch logs it with the merge name and rethrows it unchanged, so the user sees
            ' only the joined errors.
            If TypeOf result Is Models.ExecuteTask.ErrorResult Then
                Throw New Exception(Join(CType(result, Models.ExecuteTask.ErrorResult).Errors.ToArray, vbCrLf))
            End If
        Catch ex As Exception
            Dim s = $"Error executing Easy WordMerge {actionData.Name}: {ex.Message}"
            If ex.InnerException IsNot Nothing Then s &= $". {ex.InnerException.Message}"
            LogError(s)
            Throw ex
        End Try
    End Sub

    Public Function ReplaceValues(
        ByRef ebc As BusinessComponent,
        ByRef settings As VerifySettings,
        ByVal val As String,
        ByRef props As List(Of String),
        ReplaceMode As ReplaceModes) As Object

        Dim replaced = val

        'No @ sign, nothing to replace
        If replaced.IndexOf("@") < 0 Then Return replaced

        For Each prop In props
            If ContainsExactProp(replaced, prop) Then
                'Replace
                Dim propValue As Object
                ' _Action yields a record-state code. With no BCDataSource it is '0' for new, '1'
                ' for existing and '-1' when unset; with one it is '0' for New, '1' for Edit, '3'
                ' for Copy and '1' for any other start action.
                If prop = "_Action" Then
                    'Session variable
                    If settings.bc Is Nothing Then
                        If settings.RepositoryIsNew = TriState.True Then
                            propValue = "0"
                        ElseIf settings.RepositoryIsNew = TriState.False Then
                            propValue = "1"
                        Else
                            propValue = "-1"
                        End If
                    Else
                        If settings.bc.StartAction = BCDataSourceAction.New Then
                            propValue = "0"
                        ElseIf settings.bc.StartAction = BCDataSourceAction.Edit Then
                            propValue = "1"
                        ElseIf settings.bc.StartAction = BCDataSourceAction.Copy Then
                            propValue = "3"
                        Else
                            propValue = "1"
                        End If
                    End If
                ElseIf prop = "_CurrentUser" Then
                    'Session variable
                    propValue = env.ResourceID
                ElseIf prop = "_SessionID" Then
                    'Session variable
                    If ReplaceMode = ReplaceModes.Json Then
                        'JSON token contains a full string literal
                        propValue = """" & SessionID.ToString & """"
                    ElseIf ReplaceMode = ReplaceModes.Criteria Then
                        ' Criteria mode needs a SQL literal, which the connection produces.
                        propValue = conn.Literal(SessionID, 0)
                    Else
                        ' The Json mode needs the quoted form and the Criteria mode a SQL
                        ' literal; the other modes get the Guid itself.
                        propValue = SessionID
                    End If
                ElseIf prop.StartsWith("_") AndAlso prop.EndsWith("_Changed") Then
                    ' Gives '1' for a property marked dirty and '0' for one passed as clean. A
                    ' property that was not passed gives the text 'null'. These strings are
                    ' inserted or returned as they are in every mode.
                    If DirtyPropsNamed IsNot Nothing AndAlso DirtyPropsNamed.ContainsKey(prop) Then
                        propValue = If(DirtyPropsNamed(prop), "1", "0")
                    Else
                        propValue = "null"
                    End If
                ElseIf prop.StartsWith("Prev_") Then
                    'A previous value of a property (the property must have been stored by the caller)
                    If settings.PreviousValuesProps IsNot Nothing AndAlso settings.PreviousValuesProps.ContainsKey(prop) Then
                        ' Prev_ values come from the caller's dictionary, and a missing entry
                        ' counts as no value. Type-based formatting uses the BC property that has
                        ' the same Prev_ name.
                        propValue = settings.PreviousValuesProps(prop)
                    Else
                        propValue = Nothing
                    End If
                    'Transform to a criteria value
                    If ReplaceMode = ReplaceModes.Criteria Then
                        If propValue Is Nothing OrElse ebc.Prop(prop).BasicType = ERBasicType.Blob OrElse
                        ebc.Prop(prop).BasicType = ERBasicType.Picture Then
                            propValue = "null"
                        Else
                            propValue = conn.Literal(propValue, 0)
                        End If
                    ElseIf ReplaceMode = ReplaceModes.Json Then
                        ' ebc.Prop is read only when a value exists; a Nothing value becomes JSON
                        ' null without any type lookup.
                        propValue = FormatJsonToken(propValue, If(propValue Is Nothing, Nothing, ebc.Prop(prop)))
                    ElseIf ReplaceMode = ReplaceModes.Orbis Then
                        If propValue IsNot Nothing AndAlso ebc.Prop(prop).BasicType <> ERBasicType.Blob AndAlso
                        ebc.Prop(prop).BasicType <> ERBasicType.Picture Then
                            'Keep the value as it is
                        Else
                            propValue = ""
                        End If
                    Else
                        ' Message mode: an empty value becomes an empty string, and other values
                        ' are formatted for display the same way as current values further below.
                        If propValue Is Nothing Then
                            propValue = ""
                        Else
                            Select Case ebc.Prop(prop).BasicType
                                Case ERBasicType.Blob
                                    propValue = "[binary data]"
                                Case ERBasicType.Boolean
                                    propValue = If(CBool(propValue), env.Term.String(1014, "Yes"), env.Term.String(1015, "No"))
                                Case ERBasicType.DateTime
                                    ' The midnight test comes first, so a value with hour and
                                    ' minute 0 shows as a date only, even in year 1899. Otherwise
                                    ' year 1899 marks a time-only value.
                                    If propValue.Hour = 0 AndAlso propValue.Minute = 0 Then
                                        'No  time available
                                        propValue = env.FormatDateTime(propValue, DateTimeFormat.Date)
                                    ElseIf propValue.Year = 1899 Then
                                        'No date available
                                        propValue = env.FormatDateTime(propValue, DateTimeFormat.Time)
                                    Else
                                        propValue = env.FormatDateTime(propValue, DateTimeFormat.DateTime)
                                    End If
                                Case ERBasicType.Guid
                                    propValue = Guid.Parse(propValue.ToString).ToString("B")
                                Case ERBasicType.HID
                                    propValue = FormatHumanID(propValue)
                                Case ERBasicType.Number
                                    propValue = env.FormatNumber(propValue, ebc.Prop(prop).PropScale, True, False, Nothing)
                                Case ERBasicType.Money
                                    propValue = env.FormatNumber(propValue, 2, True, False, Nothing)
                                Case ERBasicType.Picture
                                    propValue = "[binary picture data]"
                                Case Else
                                    'String and Integer
                                    propValue = propValue
                            End Select
                        End If
                    End If
                Else
                    ' Current property values, read from the open BC, follow the same per-mode
                    ' rules as the Prev_ values above.
                    If ReplaceMode = ReplaceModes.Criteria Then
                        If ebc.Prop(prop).Value Is Nothing OrElse ebc.Prop(prop).BasicType = ERBasicType.Blob OrElse
                        ebc.Prop(prop).BasicType = ERBasicType.Picture Then
                            propValue = "null"
                        Else
                            ' Criteria mode turns empty, blob and picture values into SQL null and
                            ' the rest into a literal from the connection. A criteria such as
                            ' @Amount > 100 therefore compares the record's stored value.
                            propValue = conn.Literal(ebc.Prop(prop).Value, 0)
                        End If
                    ElseIf ReplaceMode = ReplaceModes.Json Then
                        'Get the value; this will be wrapped in quotes for certain basic types
                        propValue = FormatJsonToken(ebc.Prop(prop).Value, ebc.Prop(prop))
                    ElseIf ReplaceMode = ReplaceModes.Orbis Then
                        If ebc.Prop(prop).Value Is Nothing OrElse ebc.Prop(prop).BasicType = ERBasicType.Blob OrElse
                         ebc.Prop(prop).BasicType = ERBasicType.Picture Then
                            propValue = ""
                        Else
                            propValue = ebc.Prop(prop).Value
                        End If
                    ElseIf ReplaceMode = ReplaceModes.StoredProcedure Then
                        If ebc.Prop(prop).Value Is Nothing OrElse ebc.Prop(prop).BasicType = ERBasicType.Blob OrElse
                         ebc.Prop(prop).BasicType = ERBasicType.Picture Then
                            propValue = Nothing
                        Else
                            ' Returns the typed value immediately and skips text substitution
                            ' entirely; the EasyWordMerge branch below does the same.
                            Return ebc.Prop(prop).Value
                        End If
                    ElseIf ReplaceMode = ReplaceModes.EasyWordMerge Then
                        If ebc.Prop(prop).Value Is Nothing OrElse ebc.Prop(prop).BasicType = ERBasicType.Blob OrElse
                         ebc.Prop(prop).BasicType = ERBasicType.Picture Then
                            propValue = Nothing
                        Else
                            Return ebc.Prop(prop).Value
                        End If
                    Else
                        If ebc.Prop(prop).Value Is Nothing Then
                            propValue = ""
                        Else
                            Select Case ebc.Prop(prop).BasicType
                                Case ERBasicType.Blob
                                    propValue = "[binary data]"
                                Case ERBasicType.Boolean
                                    propValue = If(CBool(ebc.Prop(prop).Value), env.Term.String(1014, "Yes"), env.Term.String(1015, "No"))
                                Case ERBasicType.DateTime
                                    ' Display formatting: midnight values show as date only,
                                    ' year-1899 values as time only, and others as date and time.
                                    ' Booleans use the localized Yes/No terms, Guids the braced B
                                    ' format, Money two decimals, and Number the property's scale.
                                    If ebc.Prop(prop).Value.Hour = 0 AndAlso ebc.Prop(prop).Value.Minute = 0 Then
                                        'No  time available
                                        propValue = env.FormatDateTime(ebc.Prop(prop).Value, DateTimeFormat.Date)
                                    ElseIf ebc.Prop(prop).Value.Year = 1899 Then
                                        'No date available
                                        propValue = env.FormatDateTime(ebc.Prop(prop).Value, DateTimeFormat.Time)
                                    Else
                                        propValue = env.FormatDateTime(ebc.Prop(prop).Value, DateTimeFormat.DateTime)
                                    End If
                                Case ERBasicType.Guid
                                    propValue = Guid.Parse(ebc.Prop(prop).Value.ToString).ToString("B")
                                Case ERBasicType.HID
                                    propValue = FormatHumanID(ebc.Prop(prop).Value)
                                Case ERBasicType.Number
                                    propValue = env.FormatNumber(ebc.Prop(prop).Value, ebc.Prop(prop).PropScale, True, False, Nothing)
                                Case ERBasicType.Money
                                    propValue = env.FormatNumber(ebc.Prop(prop).Value, 2, True, False, Nothing)
                                Case ERBasicType.Picture
                                    propValue = "[binary picture data]"
                                Case ERBasicType.Integer
                                    propValue = ebc.Prop(prop).Value
                                Case Else
                                    'String
                                    propValue = ebc.Prop(prop).Value
                            End Select
                        End If
                    End If
                End If


                ' Parameter modes stop at the first matched placeholder and return its value
                ' untouched, including session variables and the _Changed strings.
                If ReplaceMode = ReplaceModes.Orbis OrElse ReplaceMode = ReplaceModes.StoredProcedure OrElse
            ReplaceMode = ReplaceModes.EasyWordMerge Then
                    'These modes treat values as parameter values. No replace
                    Return propValue
                End If

                Try
                    ' Any failure in conversion or replacement is swallowed by the catch below,
                    ' which leaves the text unchanged for this property.
                    Dim value As String = propValue.ToString
                    If ReplaceMode = ReplaceModes.Message AndAlso HtmlEncodeValues Then value = HttpUtility.HtmlEncode(value)
                    If ReplaceMode = ReplaceModes.Json Then
                        'Replace depending on the context (inside a quoted string or not)
                        Dim input As String = replaced
                        ' Json mode decides for each occurrence whether it is a key, a bare value
                        ' or part of a string. input keeps the text being scanned, so the match
                        ' indices used in JsonReplacement refer to it.
                        replaced = Regex.Replace(replaced, JsonPlaceholderPattern(prop), New MatchEvaluator(Function(m) JsonReplacement(m, input, value)), RegexOptions.IgnoreCase)
                    Else
                        ' A MatchEvaluator's result is inserted literally, so $ signs or
                        ' backslashes in property values are not read as substitution syntax.
                        replaced = Regex.Replace(replaced, PropPlaceholderPattern(prop), New MatchEvaluator(Function(m) value), RegexOptions.IgnoreCase)
                    End If
                Catch ex As Exception
                    'Invalid expression, so forget it.
                End Try
                ' Stops early once no @ remains. A value that itself contains @ keeps the loop
                ' going, and later properties may then match inside that inserted value.
                If replaced.IndexOf("@") < 0 Then
                    'All @-values replaced; done
                    Exit For
                End If
            End If
        Next
        Return replaced
    End Function

    Private Function PropPlaceholderPattern(ByVal propName As String) As String
        ' Matches @Name only when a non-word character or the end of the text follows, so @Name
        ' does not match inside @NameFull. The name is regex-escaped, so symbols in it are taken
        ' literally.
        Return "@" & Regex.Escape(propName) & "(?=\W|$)"
    End Function


    ''' <summary>
    ''' Gets the text that represents the value in a JSON token.
    ''' </summary>
    ''' <param name="value">The value of the property.</param>
    ''' <returns>The text replacement to use for the @Prop token.</returns>
    Private Function FormatJsonToken(ByVal value As Object, ByVal prop As ERProperty) As String
        ' Returns one complete JSON token: null, true or false, a number, or a quoted string.
        If value Is Nothing Then
            'No value; JSON null.
            Return "null"
        End If

        Dim basicType As ERBasicType = Nothing
        If prop IsNot Nothing Then basicType = prop.BasicType
        Try
            Select Case basicType
                Case ERBasicType.Blob, ERBasicType.Picture
                    Return "null"

                Case ERBasicType.Boolean
                    Return If(CBool(value), "true", "false")

                Case ERBasicType.DateTime
                    ' Dates become a quoted timestamp with seconds and without an offset or
                    ' fraction.
                    Return """" & CDate(value).ToString("yyyy-MM-ddTHH:mm:ss") & """"

                Case ERBasicType.Guid
                    'Don't use quotes with brackets. Use standard dash format.
                    Return """" & Guid.Parse(value.ToString).ToString("D") & """"

                Case ERBasicType.HID, ERBasicType.Money, ERBasicType.Number, ERBasicType.Integer
                    'Force decimal separator to a period for JSON
                    Return Convert.ToDecimal(value).ToString(System.Globalization.CultureInfo.InvariantCulture)

                Case Else
                    'String
                    Exit Select
            End Select
        Catch ex As Exception
            'Invalid data for type; treat as string
        End Try
        ' Strings, types not listed above, and values that fail conversion, such as non-numeric
        ' text in a Number property, all end up as an escaped, quoted string.
        Return """" & JsonEscape(value.ToString) & """"
    End Function

    Private Function JsonPlaceholderPattern(ByVal propName As String) As String
        ' Follows the same whole-name rule as PropPlaceholderPattern but also captures an optional
        ' double quote just before (q1) and just after (q2). A quoted placeholder can then be
        ' replaced together with its quotes.
        Return "(?<q1>""?)@" & Regex.Escape(propName) & "(?=\W|$)(?<q2>""?)"
    End Function

    ''' <summary>
    ''' Gets the replacement for a JSON placeholder.
    ''' </summary>
    ''' <param name="m">The regex match for the placeholer.</param>
    ''' <param name="input">The original input text that was matched.</param>
    ''' <param name="token">The value to replace for the @Prop text.</param>
    ''' <returns>The text to replace @Prop as a single JSON token.</returns>
    Private Function JsonReplacement(ByVal m As System.Text.RegularExpressions.Match, ByVal input As String, ByVal token As String) As String
        Dim replacement As String

        Dim q1 As String = m.Groups("q1").Value
        Dim q2 As String = m.Groups("q2").Value
        ' Example with Name = Bob and Qty = 5, whose tokens are "Bob" and 5. In {"@Name": 1} a
        ' colon follows the match, so the key becomes "Bob". In {"a": "@Qty"} two quotes come
        ' before the match and both sides are captured, so the whole "@Qty" becomes a bare 5. In
        ' {"a": "Hi @Name!"} three quotes precede the match, so only the plain text Bob is
        ' inserted.
        If NextNonSpaceChar(input, m.Index + m.Length) = ":"c Then
            'This is a key name of a property; wrap it in quotes
            replacement = """" & JsonTokenText(token) & """"
        ElseIf QuotesBefore(input, m.Index) Mod 2 = 0 AndAlso q1.Length = q2.Length Then
            'Substring is outside quotes; use the formatted token as it is.
            'Note how numbers can be unquoted in JSON, and null, true, false should be unquoted.
            replacement = token
        Else
            'Substring is inside a quoted string; use the plain text of the token between the matched quotes.
            replacement = q1 & JsonTokenText(token) & q2
        End If
        Return replacement
    End Function

    ''' <summary>
    ''' Counts the double-quote characters before an index, skipping backslash-escaped characters.
    ''' </summary>
    ''' <returns>The number of quotes before the index.</returns>
    Private Function QuotesBefore(ByVal input As String, ByVal index As Integer) As Integer
        ' A backslash skips itself and the next character, so the escaped quote in "a\"b" does not
        ' change the count. An even count means the index is outside any string.
        Dim count As Integer = 0
        Dim i As Integer = 0
        While i < index AndAlso i < input.Length
            If input(i) = "\"c Then
                'Backslash-escaped character; skip
                i += 2
                Continue While
            End If

            If input(i) = """"c Then
                'Double-quote character
                count += 1
            End If
            i += 1
        End While
        Return count
    End Function

    ''' <summary>
    ''' Gets the plain text of a token: null becomes empty and surrounding double quotes are removed.
    ''' </summary>
    ''' <param name="token">The token replacement text to convert into plain text.</param>
    ''' <returns>The processed token text.</returns>
    Private Function JsonTokenText(ByVal token As String) As String
        ' Strips the outer quotes of a string token but keeps its JSON escapes, which stay valid
        ' inside the surrounding string. null becomes empty text.
        If token = "null" Then
            'Make sure it becomes an empty string instead of the text "null"
            Return ""
        ElseIf token.Length >= 2 AndAlso token.StartsWith("""") AndAlso token.EndsWith("""") Then
            'Unquote value
            Return token.Substring(1, token.Length - 2)
        Else
            Return token
        End If
    End Function

    ''' <summary>
    ''' Returns Chr(0) when only whitespace or nothing follows, so the colon test then fails.
    ''' </summary>
    Private Function NextNonSpaceChar(ByVal input As String, ByVal index As Integer) As Char
        While index < input.Length
            If Not Char.IsWhiteSpace(input(index)) Then
                Return input(index)
            End If
            index += 1
        End While
        Return Chr(0)
    End Function

    Private Function JsonEscape(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length + 8)
        For Each ch In value
            Select Case ch
                Case """"c
                    sb.Append("\""")
                Case "\"c
                    sb.Append("\\")
                Case ControlChars.Cr
                    sb.Append("\r")
                Case ControlChars.Lf
                    sb.Append("\n")
                Case ControlChars.Tab
                    sb.Append("\t")
                Case ControlChars.Back
                    sb.Append("\b")
                Case ControlChars.FormFeed
                    sb.Append("\f")
                Case Else
                    If AscW(ch) < 32 Then
                        sb.Append("\u" & AscW(ch).ToString("x4"))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString
    End Function

    Private Sub ExecuteN8nTask(
        ByRef actionData As Models.ActionData,
        ByRef ebc As BusinessComponent,
        ByRef settings As VerifySettings,
        ByRef props As List(Of String))

        ' An unknown connection name stops the action. The message is logged and an exception is
        ' thrown, which Verify turns into an error message.
        Dim connection = N8nConnectionHelper.GetN8nConnection(env, actionData.ConnectionName)
        If connection Is Nothing Then
            Dim logMessage = $"Unknown n8n connection {actionData.ConnectionName}."
            LogError(logMessage)
            Throw New Exception(N8nErrorForUser(logMessage))
        End If

        Dim body = ""
        ' Without a body, an empty string is posted; otherwise its placeholders are resolved in
        ' Json mode.
        If Not String.IsNullOrWhiteSpace(actionData.Body) Then
            'Resolve placeholders
            body = ReplaceValues(ebc, settings, actionData.Body, props, ReplaceModes.Json)
        End If

        Try
            N8nHelper.PostToN8n(env, connection, actionData.Path, body)
        Catch ex As Exception
            ' The log receives the full URL and exception text, while the thrown message goes
            ' through N8nErrorForUser.
            Dim logMessage = $"Error calling n8n {N8nConnectionHelper.CombineN8nUrl(connection.Url, actionData.Path)}: {ex.Message}"
            If ex.InnerException IsNot Nothing Then logMessage &= $". {ex.InnerException.Message}"
            LogError(logMessage)
            Throw New Exception(N8nErrorForUser(logMessage))
        End Try
    End Sub

    ''' <summary>
    ''' Technical messages are too revealing (system topology, paths, URLs, internal exception text, configuration names)
    ''' to show to end users. Admins get the full message; others get a generic one. The full message still goes to the log.
    ''' </summary>
    Private Function N8nErrorForUser(ByVal technicalMessage As String) As String
        If env.IsAdmin Then
            Return technicalMessage
        End If

        Return "De n8n-taak kon niet uitgevoerd worden. Neem contact op met uw Exact-beheerder."
    End Function

    ''' <summary>
    ''' Uses the same pattern as the replacement, so a property counts as present exactly when a
    ''' replacement would find it.
    ''' </summary>
    Private Function ContainsExactProp(ByVal searchIn As String, ByVal propName As String) As Boolean
        Dim pattern As String = PropPlaceholderPattern(propName)
        If Regex.Match(searchIn, pattern, RegexOptions.IgnoreCase).Success Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function ExecuteValidation(
        ByRef ebc As BusinessComponent,
        ByRef settings As VerifySettings,
        ByRef v As Models.Verification,
        ByRef props As List(Of String),
        ByRef CriteriaError As String
        ) As Boolean
        CriteriaError = Nothing
        ' An empty criteria counts as always met, so the rule's message or action always applies.
        If String.IsNullOrWhiteSpace(v.Criteria) Then Return True 'No criteria to match; executing... (with no criteria)

        'Replace all actual values
        Dim replaced As Object = ReplaceValues(ebc, settings, v.Criteria, props, ReplaceModes.Criteria)

        'Execute
        Dim q As New ConnectionStringHelper
        ' The criteria runs on the connection named by the rule, which may differ from the
        ' environment's own connection.
        Dim connStr As GarlaTor.General.Models.ConnectionString = q.GetConnectionStringByName(env, v.Connection)
        ' The criteria becomes a WHERE clause, and any returned row means the rule matches. For
        ' example, @Amount > 100 with Amount 150 gives select 1 where 150 > 100 when the literal
        ' is the plain number.
        Dim query As New ConnectionStringHelper.ExecuteQueryCommand With {
            .Connection = connStr,
            .Sql = $"select 1 where {replaced}",
            .CommitTransaction = False,
            .UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.None
        }

        ' Replaces the None set just above, so the query runs with SqlQueryTransaction while
        ' CommitTransaction stays False.
        query.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction
        Try
            Dim ds As DataSet = q.GetDataSet(env, query)
            ' No dataset, no table or no row means the criteria is not met.
            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                Return False
            End If
        Catch ex As Exception
            Dim s = $"Error executing validation criteria for validation {v.Description}: {ex.Message}"
            If ex.InnerException IsNot Nothing Then s &= $". {ex.InnerException.Message}"
            LogError(s)
            ' On failure the error is logged and handed back through CriteriaError. The method
            ' then falls through to True, so a failing criteria is handled like a met one.
            CriteriaError = s
        End Try

        'Validation passed
        Return True
    End Function

    ''' <summary>
    ''' Builds the placeholder names for a BC: every non-blob, non-picture property, the session
    ''' variables _Action, _CurrentUser and _SessionID, and one converted name per dirty property.
    ''' The list is sorted by descending length and cached in the session per mode and BC name. When
    ''' dirty properties are passed, it is always rebuilt and the rebuilt list overwrites the cache.
    ''' </summary>
    Public Function GetProperties(ByRef ebc As BusinessComponent, ByRef DirtyProps As Dictionary(Of String, Boolean), mode As Modes) As List(Of String)
        Dim session As System.Web.SessionState.HttpSessionState = Nothing
        If System.Web.HttpContext.Current IsNot Nothing Then session = System.Web.HttpContext.Current.Session

        'May not be logged in
        Dim key As String = ""
        If mode = Modes.Display Then
            key = $"QuavaVan_Props_display_{ebc.Name}"
        ElseIf mode = Modes.Repository Then
            key = $"QuavaVan_Props_repo_{ebc.Name}"
        Else
            ' Only Display and Repository have keys; afterwrite shares Repository's value and so
            ' uses the same key.
            Throw New NotImplementedException($"Missing implementation for mode {mode}")
        End If
        If DirtyProps IsNot Nothing AndAlso DirtyProps.Count > 0 Then
            'Prepare new notation
            DirtyPropsNamed = New Dictionary(Of String, Boolean)
            For Each kvp In DirtyProps
                DirtyPropsNamed.Add(UIHelpers.PropertyToChangedDisplay(kvp.Key), kvp.Value)
            Next
        End If
        Dim props As List(Of String)
        ' Rebuilds the list when there is no session, nothing is cached under the key, or dirty
        ' properties are passed.
        If session Is Nothing OrElse session.Item(key) Is Nothing OrElse session Is Nothing OrElse (DirtyProps IsNot Nothing AndAlso DirtyProps.Count > 0) Then
            'Get properties of BC
            props = New List(Of String)
            For Each prop As ERProperty In ebc.Props.Values
                If prop.BasicType <> ERBasicType.Blob AndAlso prop.BasicType <> ERBasicType.Picture Then props.Add(prop.Name)
            Next

            'Add some extra options
            props.Add("_Action")
            props.Add("_CurrentUser")
            props.Add("_SessionID")
            If DirtyProps IsNot Nothing AndAlso DirtyProps.Count > 0 Then
                'Add dirty extension
                For Each kvp In DirtyProps
                    props.Add(UIHelpers.PropertyToChangedDisplay(kvp.Key))
                Next
            End If

            'Sort in length
            Dim sortedProps As List(Of String) = props.OrderByDescending(Function(s) s.Length).ToList

            ' Longest names come first, so ReplaceValues tries a longer name before a shorter one.
            ' The sorted list replaces any cached one for this key.
            If session IsNot Nothing Then session(key) = sortedProps 'Store in session
            Return sortedProps
        ElseIf session Is Nothing Then
            'Not logged in
            Return props
        Else
            ' Returns the cached list from an earlier call with the same mode and BC name.
            Return CType(session(key), List(Of String)) 'Get out of session
        End If
    End Function

    Private Sub LogError(s As String)
        ' Errors go to PendingLog for this environment instead of being thrown.
        PendingLog.Add(env, s)
    End Sub

End Class
