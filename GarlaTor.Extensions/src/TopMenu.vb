Imports System.Web.UI.HtmlControls
Imports Exact.Web.UI.Page

''' <summary>
''' Application extension for Top Menu that shows an important message in the topmenu
''' </summary>
Public Class TopMenu
    Inherits ApplicationExtensionBase

    Public Overrides Sub AfterLoad()
        MyBase.AfterLoad()

        ' Get the 'Body' element from the page
        Dim body As HtmlGenericControl = TryCast(page.FindControl("BodyTopMenu"), HtmlGenericControl)
        If body IsNot Nothing Then
            Dim message As String = GetMessage()
            If Not String.IsNullOrWhiteSpace(message) Then
                ' Encodeerd message to avoid issues with special characters in JavaScript
                Dim base64 As String = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(message))
                ' compatible with ApplicationExtensions which allow multiple instances
                Dim existing As String = If(body.Attributes("onload"), "")
                ' Base64 keeps quotes and line breaks in the message from breaking the
                ' JavaScript string; the decoded text is set as innerHTML, so stored markup
                ' renders.
                Dim js As String = $"(function(){{ var el=document.querySelector('.menuToolbarColMessage'); if(el){{ el.innerHTML=atob('{base64}'); ResizeColumnLayout(); }} }})();"
                ' Appending keeps onload handlers that other extensions already added.
                body.Attributes("onload") = existing & " " & js
            End If
        End If

    End Sub

    Private Function GetMessage() As String

        ' With several active messages in their window, the lowest ID wins; a null date leaves
        ' that side open.
        Dim sql As String =
"select top 1 Message
from GarlaTorMessages
where Active = 1 
	and (StartDate is null or StartDate < getdate())
	and (EndDate is null or EndDate > getdate())
order by ID"

        Dim result = conn.QueryUnsecure(sql)

        ' An empty or blank result gives an empty string, so no script is added.
        If String.IsNullOrWhiteSpace(result) Then
            Return ""
        Else
            Return result
        End If

    End Function

End Class
