' Reads the resource ID from the card's "ID" input field after the page loads. When that ID is
' present and not negative, it decides whether to add a delegation button to the card's button
' bar. The button opens SysDelegation.aspx with Action=3 and this resource's ID, and it is
' disabled unless the resource's blocked value in humres is 0. ResourceID is shared state, so
' AfterLoad must set it before AddImpersonateEmployeeButton runs.
Imports Exact.Common
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page

Public Class HRMResourceCard
    Inherits ApplicationExtensionBase

    ''' <summary>
    ''' -1 means no resource was read. AfterLoad replaces it only with a value of 0 or more.
    ''' </summary>
    Private ResourceID As Integer = -1

    Public Overrides Sub AfterLoad()
        MyBase.AfterLoad()

        Dim fld = TryCast(page.FindControl("ID"), InputField)

        If fld Is Nothing OrElse fld.Value Is Nothing OrElse fld.Value < 0 Then
            Return
        End If

        ResourceID = fld.Value

        AddImpersonateEmployeeButton()

    End Sub

    Private Sub AddImpersonateEmployeeButton()

        ' only add the button when the HRM resource card is opened in a real session
        ' and not when it opened in a delegate/impersonate session

        If General.Consts.DelegationEnabledPersonalCard(env) = False Then
            Return
        End If

        If env.Delegated Then
            Return
        End If

        ' Skips when the session acts as a different resource, so the button only appears under
        ' the user's own identity.
        If env.RealResourceID <> env.ResourceID Then
            Return
        End If

        ' No button is shown on the user's own card.
        If env.ResourceID = ResourceID Then
            Return
        End If

        If Not env.CheckFunction(180) Then
            Return
        End If

        Dim blocked = conn.QueryUnsecure("select blocked from humres where res_id = @P1", ResourceID)

        Dim bb = TryCast(page.FindControl("Buttonbar1"), ButtonBar)

        If bb IsNot Nothing Then
            ' add a button to the buttonbar
            Dim btn As New Button()
            btn.ID = "btnGarlaTorImpersonateEmployee"
            btn.Caption = "Delegation"
            btn.CaptionID = 328
            btn.CaptionSuffix = ":Impersonate"
            btn.CaptionSuffixID = 40561
            btn.navigateURL = "SysDelegation.aspx?Action=3&_ID=" & ResourceID
            ' Blocked 0 gives an active button. Any other value, such as 1, shows the button
            ' greyed out.
            btn.Enabled = blocked = 0
            btn.ToolTip = term.ConstructTerm(40561, "Impersonate", 0, "Easy by SymeNix") ' Impersonate
            btn.ToolTipID = 0
            ' add button
            bb.Buttons.Add(btn)
        End If

    End Sub

End Class
