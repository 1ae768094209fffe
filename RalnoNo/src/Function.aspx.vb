' Serves an edit page for a definition's function security entry. Page_Init fixes the page
' settings, and Page_Load then checks access, switches to read-only without edit rights, remaps
' the requested bc action, applies it and sets the header caption. After an error-free save or
' delete it also sets DoClose.
Imports RalnoNo.General
Imports Exact.Web.UI.Controls

Public Class RalnoNoDefinitionFunction
    Inherits Exact.Web.UI.Page.Base

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.Helix
        AppSecurityLevel = 10
        IgnoreCallStack = True
        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.OFF
    End Sub


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not RalnoNo.General.Security.HasPageAccess(env) Then AccessDenied()
        If Not RalnoNo.General.Security.HasDefinitionEditRights(env) Then [ReadOnly] = True
        ' An editor may insert only when the query string carries DefID; without it the request is
        ' refused.
        If Not [ReadOnly] AndAlso bc.Action = BCDataSourceAction.Insert AndAlso Request.QueryString("DefID") Is Nothing Then AccessDenied()

        If Not [ReadOnly] Then
            ' Clear and RestoreClear become Delete, and UndoDelete becomes Save, before bc.Apply
            ' runs, so only the remapped action is applied; read-only users keep the original
            ' action.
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
                ' DoClose is set only when the applied action was Save or Delete and bc reported
                ' no errors.
                If bc.Errors.Count = 0 Then DoClose.Value = 1
            End If
        End If

        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.OFF
    End Sub


    Private Sub InitControls()
        ' Only Browse shows the DefIDTitle value; every other action, Save included, gets the
        ' ":New" suffix.
        Select Case bc.Action
            Case BCDataSourceAction.Browse
                hdr.Caption = term.ConstructTerm(421010, "Definition Security: Function", , CStr(bc.Prop("DefIDTitle").Value)) 'Definition Security: Function %s
            Case Else
                hdr.Caption = term.ConstructTerm(421010, "Definition Security: Function", 1355, ":New")                          'Definition Security: Function:New
        End Select
    End Sub
End Class
