' Test helper: a SelmeRo page's own code run behind its licence check, outside the host: the page
' gets the environment and new controls for the fields that its designer declares, and its private
' steps are called by name.
Imports System.Reflection
Imports System.Web.UI

Public Class PageCode
    Private Const Inside = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    Public Shared Function Open(Of T As {Exact.Web.UI.Page.Base, New})(env As Exact.Core.Environment) As T
        Dim page As New T()
        GetType(Exact.Web.UI.Page.Base).GetField("env", Inside).SetValue(page, env)
        GetType(Exact.Web.UI.Page.Base).GetField("conn", Inside).SetValue(page, env.Connection)
        GetType(Exact.Web.UI.Page.Base).GetField("term", Inside).SetValue(page, env.Term)
        For Each p In GetType(T).GetProperties(Inside Or BindingFlags.DeclaredOnly).Where(Function(x) GetType(Control).IsAssignableFrom(x.PropertyType) AndAlso x.CanWrite)
            Dim c = CType(Activator.CreateInstance(p.PropertyType), Control)
            c.ID = p.Name
            p.SetValue(page, c)
        Next
        Return page
    End Function

    ''' <summary>A control, field or property of the page by name.</summary>
    Public Shared Function [Get](target As Object, name As String) As Object
        Dim p = target.GetType().GetProperty(name, Inside)
        If p IsNot Nothing Then Return p.GetValue(target)
        Return target.GetType().GetField(name, Inside).GetValue(target)
    End Function

    Public Shared Sub [Set](target As Object, name As String, value As Object)
        Dim p = target.GetType().GetProperty(name, Inside)
        If p IsNot Nothing Then p.SetValue(target, value) Else target.GetType().GetField(name, Inside).SetValue(target, value)
    End Sub

    Public Shared Function [Call](target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, Inside).Invoke(target, args)
    End Function

    Public Shared Function Messages(page As Object) As List(Of String)
        Return CType([Get](page, "ErrorMsg"), Exact.Web.UI.Controls.BCErrorMessages).Errors.ToList()
    End Function

    ''' <summary>The rows that a list got, as the list renders them.</summary>
    Public Shared Function Render(list As Control) As String
        Using w As New IO.StringWriter(), h As New HtmlTextWriter(w)
            list.RenderControl(h)
            Return w.ToString()
        End Using
    End Function
End Class
