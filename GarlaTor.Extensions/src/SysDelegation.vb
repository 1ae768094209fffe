' Handles the first, non-postback load of the delegation page. It reads _ID and Action from the
' query string. For a positive ID with action 3, it queues a startup script that sets the _ID
' field and calls AssumeResourceHandler on it. Other requests leave the page unchanged.
Imports Exact.Web.UI.Page

Public Class SysDelegation
    Inherits ApplicationExtensionBase

    Public Overrides Sub AfterLoad()
        MyBase.AfterLoad()

        SubmitForm()

    End Sub

    Private Function SubmitForm() As Boolean

        If page.IsPostBack Then
            Return False
        End If

        Dim gid As String = page.Request.QueryString("_ID")
        Dim actionValue As String = page.Request.QueryString("Action")

        If String.IsNullOrWhiteSpace(gid) OrElse String.IsNullOrWhiteSpace(actionValue) Then
            Return False
        End If

        Dim id As Integer = env.ParseNumber(gid)
        Dim action As Integer = env.ParseNumber(actionValue)

        If id < 1 Then
            Return False
        End If

        ' only action 3 (impersonate) is supported for now
        If action <> 3 Then
            Return False
        End If

        ' The parsed integer, not the raw query text, is written into the script.
        page.AppendStartUpScript($"SysSet('_ID', '{id}'); AssumeResourceHandler('_ID');")

        Return True

    End Function

End Class
