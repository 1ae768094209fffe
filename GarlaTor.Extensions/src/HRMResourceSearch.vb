' Adds per-row delegation links and a tooltip script to the people search list. AfterLoad binds
' List to the page's "List" control, which hooks its TranslateData event. When delegation is
' enabled for people search, it also registers a script that gives every untitled
' SysDelegation.aspx link the localized tooltip. On TranslateData, ShowDelegationLinks decides
' whether AddLinks runs, and AddLinks appends one link to each unblocked result row.
Imports System.Web.UI
Imports Exact.Common
Imports Exact.SearchList.BaseProvider
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page

Public Class HRMResourceSearch
    Inherits ApplicationExtensionBase

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on List_TranslateData attaches once AfterLoad
    ''' assigns the control.
    ''' </summary>
    Private WithEvents List As SearchListView

    Public Overrides Sub AfterLoad()
        MyBase.AfterLoad()

        List = TryCast(page.FindControl("List"), SearchListView)

        If General.Consts.DelegationEnabledPeopleSearch(env) Then
            Dim msg As String = term.ConstructTerm(40561, "Impersonate", 0, "Easy by SymeNix") ' Impersonate

            Dim script As String = $"$(function() {{
    $(""a[href^='SysDelegation.aspx']"").each(function() {{
        if (!$(this).attr(""title"")) {{
            $(this).attr(""title"", ""{msg}"");
        }}
    }});
}});"

            ' ASP.NET ignores a second registration with the same type and key, so the script is
            ' emitted once per page.
            page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "GarlaTor_HRMResourceSearch_Delegation_Tooltip", script, True)

        End If

    End Sub

    Private Function ShowDelegationLinks() As Boolean

        If Not General.Consts.DelegationEnabledPeopleSearch(env) Then
            Return False
        End If

        ' The inactive view never gets links.
        If List.ViewMode = ListViewMode.InactiveView Then
            Return False
        End If

        If List.ResultSet Is Nothing OrElse List.ResultSet.Count = 0 Then
            Return False
        End If

        If env.Delegated OrElse env.RealResourceID <> env.ResourceID Then
            Return False
        End If

        If Not env.CheckFunction(180) Then
            Return False
        End If

        Return True

    End Function

    Private Sub List_TranslateData(sender As Object, e As EventArgs) Handles List.TranslateData

        If ShowDelegationLinks() Then
            AddLinks()
        End If

    End Sub

    Private Sub AddLinks()

        Dim str As String = term.ConstructTerm(328, "Delegation", 40561, ":Impersonate")

        ' Each key is a resource ID, used both in the blocked query and as the link's _ID.
        For Each pair As KeyValuePair(Of String, EntityResultRow) In List.ResultSet

            ' Rows without a Links collection are skipped rather than given one.
            If pair.Value.Links Is Nothing Then
                Continue For
            End If

            ' Runs one query per row. Only rows whose blocked value is 0 receive a link.
            If conn.QueryUnsecure("select blocked from humres where res_id = @P1", pair.Key) = 0 Then
                Dim link As New LinkDetails
                link.Name = str
                link.Href = $"SysDelegation.aspx?Action=3&_ID={pair.Key}"
                pair.Value.Links.Add(link)
            End If

        Next

    End Sub
End Class
