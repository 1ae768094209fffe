' Serves an edit page for a definition's role security entry, in the same order as the function
' page. Page_Init fixes the page settings. Page_Load checks access and edit rights, remaps the bc
' action and applies it, then builds the header and fills the role combo box. After an error-free
' save or delete it sets DoClose.
Imports System.Collections.Generic
Imports Exact.Web.UI.Controls

Public Class RalnoNoDefinitionRole
    Inherits Exact.Web.UI.Page.Base

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.Helix
        AppSecurityLevel = 10
        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.OFF
        IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not RalnoNo.General.Security.HasPageAccess(env) Then AccessDenied()
        If Not RalnoNo.General.Security.HasDefinitionEditRights(env) Then [ReadOnly] = True
        ' With edit rights, an Insert without a DefID query parameter is refused.
        If Not [ReadOnly] AndAlso bc.Action = BCDataSourceAction.Insert AndAlso Request.QueryString("DefID") Is Nothing Then AccessDenied()

        If Not [ReadOnly] Then
            ' Remapping comes before bc.Apply: Clear or RestoreClear is applied as Delete and
            ' UndoDelete as Save.
            If (bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Clear OrElse bc.Action = BCDataSourceAction.RestoreClear) Then
                bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Delete
            End If

            If bc.Action = BCDataSourceAction.UndoDelete Then
                bc.Action = BCDataSourceAction.Save
            End If
        End If

        bc.Apply()

        InitControls()

        If Not [ReadOnly] Then
            If bc.Action = BCDataSourceAction.Save OrElse bc.Action = BCDataSourceAction.Delete Then
                ' Checked after Apply, so any errors from the applied save or delete leave DoClose
                ' unset.
                If bc.Errors.Count = 0 Then DoClose.Value = 1
            End If
        End If

        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.OFF
    End Sub
    Private Sub InitControls()

        ' Only Insert and NewRecord get ":New" here; Browse, Save and all other actions show the
        ' DefIDTitle value.
        Select Case bc.Action
            Case BCDataSourceAction.Insert, BCDataSourceAction.NewRecord
                hdr.Caption = term.ConstructTerm(421009, "Definition Security: Role", 1355, ":New")
            Case Else
                hdr.Caption = term.ConstructTerm(421009, "Definition Security: Role", , CStr(bc.Prop("DefIDTitle").Value))
        End Select
        ' The role list is filled on every load, after the caption, whatever the action.
        PopulateRoleComboBox()
    End Sub

    Private Sub PopulateRoleComboBox()
        ' RoleID is wrapped in a one-item list because the helper takes a list of combo boxes.
        Dim comboBoxFields As New List(Of ComboBox) From {RoleID}
        GarlaTor.General.UIHelpers.PopulateRoleComboBox(env, comboBoxFields)
    End Sub
End Class
