' Shows and edits the add-on's global settings on a page whose mode (view, edit or save) is
' carried between postbacks in the Action field. Page_Load reads that mode and forces view mode
' for non-administrators. It then either loads the stored values, or validates and saves the
' posted ones, before InitUI sets the buttons. Scalar options are kept as global environment
' settings, and the two document type selections are kept as flag columns on the
' RalnoNoDocumentType table.
Imports GarlaTor.General.UIHelpers
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports RalnoNo.Actions

Public Class RalnoNoSettings
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Set from the administrator flag on every load, this value controls editing, saving,
    ''' validation and button visibility.
    ''' </summary>
    Private AllowEditSettings As Boolean = False
    Private Enum PageModes
        View
        Edit
        Save
    End Enum

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = Exact.Common.UserLicenseType.Enduser
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        AllowEditSettings = env.IsAdmin
        If Not AllowEditSettings Then
            ' Replacing the posted mode here means a non-administrator who posts Edit or Save
            ' still gets only the read-only view.
            Action.Value = PageModes.View
        End If

        hdrProps.InnerHTML = $"<b>{term.String(3823, "Version")}</b>: {General.Consts.GetVersion()}"

        General.Security.HasWordMergeAccess(env, ErrorMsg)

        Select Case Action.Value
            Case PageModes.View
                LoadSettings()
                [ReadOnly] = True
            Case PageModes.Edit
                LoadSettings()
                SetReadOnly(False)
            ' On success the page returns to view mode. On failure it stays in edit mode, and
            ' because LoadSettings is not called, the user's posted values stay on screen next to
            ' the errors.
            Case PageModes.Save
                If ValidateSettings() Then
                    SaveSettings()
                    Action.Value = PageModes.View
                    SetReadOnly()
                Else
                    Action.Value = PageModes.Edit
                    SetReadOnly(False)
                End If
        End Select
        InitUI()
    End Sub

    Private Sub InitUI()
        PopulateRoleComboBox()
        If AllowEditSettings Then
            ' Set visibility of buttons on ButtonBar
            Dim buttonControls As System.Web.UI.ControlCollection = Me.Buttons.Controls
            Select Case Action.Value
                Case PageModes.View, PageModes.Save
                    btnEdit.Visible = True
                    btnSave.Visible = False
                Case PageModes.Edit
                    btnEdit.Visible = False
                    btnSave.Visible = True
            End Select
        End If
        If Not AllowEditSettings Then
            btnEdit.Visible = False
            btnSave.Visible = False
        End If
    End Sub

    Private Sub LoadSettings()
        With env
            ' General settings
            RoleMaintenance.Value = .Setting(Exact.Core.SettingType.Global, "RalnoNoMaintDefs")
            ' These general settings are read without a default. The three merge settings below
            ' supply one (1 for removing unused fields, 0 for the other two), which applies when
            ' the setting was never stored.
            cbShowEditLink.Value = .Setting(Exact.Core.SettingType.Global, "RalnoNoOpenWordLink")
            cbOpenSingle.Value = .Setting(Exact.Core.SettingType.Global, "RalnoNoOpenSingle")
            cbSkipPreview.Value = .Setting(Exact.Core.SettingType.Global, "RalnoNoSkipPreview")
            cbSkipResult.Value = .Setting(Exact.Core.SettingType.Global, "RalnoNoSkipResult")
            ' Merge settings
            cbRemoveUnusedFields.Value = .Setting(Exact.Core.SettingType.Global, "RalnoNoRemoveUnusedFields", 1) 'Defaults to TRUE
            cbUseNonMergefields.Value = .Setting(Exact.Core.SettingType.Global, "RalnoNoUseNonMergefields", 0) 'Defaults to FALSE
            cbDisableStandardWordMerge.Value = .Setting(Exact.Core.SettingType.Global, "RalnoNoDisableStdWM", 0) 'Defaults to FALSE
        End With
        ' The document type selections come from the database rather than from settings, so they
        ' are read again on each view or edit.
        LoadDocumentTypes()
    End Sub

    Private Sub SaveSettings()
        With env
            If AllowEditSettings Then
                ' General settings
                .Setting(Exact.Core.SettingType.Global, "RalnoNoMaintDefs") = RoleMaintenance.Value
                .Setting(Exact.Core.SettingType.Global, "RalnoNoOpenWordLink") = cbShowEditLink.Value
                .Setting(Exact.Core.SettingType.Global, "RalnoNoOpenSingle") = cbOpenSingle.Value
                .Setting(Exact.Core.SettingType.Global, "RalnoNoSkipPreview") = cbSkipPreview.Value
                .Setting(Exact.Core.SettingType.Global, "RalnoNoSkipResult") = cbSkipResult.Value
                ' Merge settings
                .Setting(Exact.Core.SettingType.Global, "RalnoNoRemoveUnusedFields") = cbRemoveUnusedFields.Value
                .Setting(Exact.Core.SettingType.Global, "RalnoNoUseNonMergefields") = cbUseNonMergefields.Value
                .Setting(Exact.Core.SettingType.Global, "RalnoNoDisableStdWM", 0) = cbDisableStandardWordMerge.Value
            End If
        End With
        ' This runs outside the administrator check, but only administrators reach Save mode,
        ' because Page_Load forces view mode for everyone else.
        SaveDocumentTypes()
        ' Clear the ASP session to force reload of application settings
        Try
            ' Clearing the session makes later requests read the changed settings again. Any
            ' exception is ignored so that it does not interrupt the switch back to view mode.
            Session.Clear()
        Catch ex As Exception
            ' Swallow possible exception
        End Try
    End Sub

    Private Sub SetReadOnly(Optional bReadOnly As Boolean = True)
        If Not AllowEditSettings Then
            ' Without edit rights the page stays read-only, whatever the caller passes.
            bReadOnly = True
        End If
        [ReadOnly] = bReadOnly
    End Sub

    Private Function ValidateSettings() As Boolean
        ' Messages already shown (such as the licence's) are no validation errors.
        Dim initialErrorsCount As Integer = ErrorMsg.Errors.Count
        If AllowEditSettings Then
            ' Check the role maintenance as a mandatory property
            If RoleMaintenance.Value Is Nothing Then
                RoleMaintenance.ValidationError = term.ConstructTerm(0, "Mandatory:",
                    cfRoleMaintenance.CaptionID,
                    cfRoleMaintenance.Caption,
                    cfRoleMaintenance.CaptionSuffixID,
                    cfRoleMaintenance.CaptionSuffix)
                RoleMaintenance.Valid = False
                ErrorMsg.Errors.Add(RoleMaintenance.ValidationError)
            End If

            ' Check DocumentTypes as a mandatory property
            If DocumentTypes.Value Is Nothing Then
                DocumentTypes.ValidationError = term.ConstructTerm(0, "Mandatory:",
                    cfDocumentTypes.CaptionID,
                    cfDocumentTypes.Caption,
                    cfDocumentTypes.CaptionSuffixID,
                    cfDocumentTypes.CaptionSuffix)
                DocumentTypes.Valid = False
                ErrorMsg.Errors.Add(DocumentTypes.ValidationError)
            End If

            ' The result is valid only if no new errors were added: one earlier message before and
            ' after gives True, while a missing role raises the count to two and gives False. Base
            ' template types are not checked, which matches how they are allowed to be empty when
            ' saved.
            Return (ErrorMsg.Errors.Count = initialErrorsCount)
        End If

        ' Non-administrators never pass validation, so Save cannot write anything for them.
        Return False
    End Function

    Private Sub LoadDocumentTypes()
        LoadDocumentTypes(DocumentTypes, "ContainsTemplates")
        LoadDocumentTypes(BaseTemplateDocumentTypes, "ContainsBaseTemplates")
    End Sub

    Private Sub LoadDocumentTypes(ByRef browseField As BrowseField, columnName As String)
        ' The query returns the LINKID of each row whose flag column is 1. When it yields Nothing,
        ' the browse field keeps its current value.
        Dim selection = conn.QueryUnsecure($"select LINKID from RalnoNoDocumentType where {columnName} = 1", Nothing, CType(2048, Exact.Data.EDLQueryOptions), Nothing, -1)
        If Not selection Is Nothing Then browseField.Value = selection
    End Sub

    Private Sub SaveDocumentTypes()
        SaveDocumentTypes(DocumentTypes, "ContainsTemplates", False)
        SaveDocumentTypes(BaseTemplateDocumentTypes, "ContainsBaseTemplates", True)
    End Sub

    Private Sub SaveDocumentTypes(ByRef browseField As BrowseField, columnName As String, allowEmpty As Boolean)
        ' An empty template selection leaves the table untouched, since validation already rejects
        ' it. An empty base template selection clears the flag on every row.
        If browseField.Value Is Nothing Then
            If allowEmpty Then
                conn.ExecUnsecure($"update RalnoNoDocumentType set {columnName} = 0 where {columnName} = 1", Nothing, CType(0, Exact.Data.EDLQueryOptions), Nothing, -1)
            End If
            Exit Sub
        End If

        Dim DocTypes As New List(Of Integer)
        ' The field holds an array when several types are chosen and a single value when only one
        ' is, so both shapes become integers.
        If IsArray(browseField.Value) Then
            For Each Item In browseField.Value
                DocTypes.Add(CInt(Item))
            Next
        Else
            DocTypes.Add(CInt(browseField.Value))
        End If

        Dim InList As String = ""
        For Each item In DocTypes
            InList &= $"{item}, "
        Next

        ' This drops the trailing separator: selections 3 and 7 build "3, 7, " and end as "3, 7".
        If InList.Length > 0 Then
            InList = InList.Substring(0, InList.Length - 2)
        End If

        ' The first statement sets the flag on the selected rows and the second clears it on all
        ' other rows. The condition on the current value limits each update to rows whose flag
        ' actually changes.
        conn.ExecUnsecure($"update RalnoNoDocumentType set {columnName} = 1 where LINKID in ({InList}) and {columnName} = 0", Nothing, CType(0, Exact.Data.EDLQueryOptions), Nothing, -1)
        conn.ExecUnsecure($"update RalnoNoDocumentType set {columnName} = 0 where LINKID not in ({InList}) and {columnName} = 1", Nothing, CType(0, Exact.Data.EDLQueryOptions), Nothing, -1)
    End Sub

    Private Sub PopulateRoleComboBox()
        Dim ComboBoxes As New List(Of ComboBox)
        ComboBoxes.Add(RoleMaintenance)
        GarlaTor.General.UIHelpers.PopulateRoleComboBox(env, ComboBoxes)
    End Sub
End Class
