' Stand-in for the host ERP's Exact.Web.UI.Page: the base of every page (environment, connection,
' terms, security settings) and the base of the extensions that the host runs on its own pages.
Imports System.Web.UI
Imports Exact.Core
Imports Exact.Data

Namespace Exact.Web.UI.Page

    Partial Public Class Base
        Inherits System.Web.UI.Page

        Public Enum BCActions
            bcaNew = 0
            bcaView = 1
            Edit = 1
        End Enum

        Public Enum Checkmark
            Transparent
            X
            Standard
            Green
            QuestionMark
            Check
            Checkmark
            rcChecked
            Custom
            Checked
            [True]
        End Enum

        Protected env As Environment
        Protected conn As EDLConnection
        Protected term As Term
        Private startupScripts As Integer

        Public Property MultiBrowserSupport As Boolean
        Public Property AppSecurityLevel As Integer
        Public Property AppUserLicenseType As Exact.Common.UserLicenseType
        Public Property IgnoreCallStack As Boolean
        Public Property [ReadOnly] As Boolean
        Public Property IsModal As Boolean

        Public ReadOnly Property Environment As Environment
            Get
                Return env
            End Get
        End Property

        Protected Overrides Sub OnPreInit(e As EventArgs)
            env = New Environment()
            conn = env.Connection
            term = env.Term
            IsModal = Request.QueryString("Modal") = "1"
            MyBase.OnPreInit(e)
        End Sub

        Private extensions As List(Of ApplicationExtensionBase)

        ''' <summary>The extensions registered for this page.</summary>
        Private ReadOnly Property PageExtensions As List(Of ApplicationExtensionBase)
            Get
                If extensions Is Nothing Then
                    extensions = New List(Of ApplicationExtensionBase)
                    For Each t In Registrations.Find("extension", IO.Path.GetFileNameWithoutExtension(Request.Path))
                        Dim ext = CType(Activator.CreateInstance(t), ApplicationExtensionBase)
                        ext.Attach(Me)
                        extensions.Add(ext)
                    Next
                End If
                Return extensions
            End Get
        End Property

        ''' <summary>The host runs the extensions of this page before and after its Init.</summary>
        Protected Overrides Sub OnInit(e As EventArgs)
            ' The host's client library (jQuery, then sys.js) comes before any script that a page or extension registers.
            ClientScript.RegisterClientScriptInclude(GetType(Base), "jquery", ResolveUrl("~/Scripts/jquery-1.10.2.min.js"))
            ClientScript.RegisterClientScriptInclude(GetType(Base), "sys", ResolveUrl("~/sys.js"))
            PageExtensions.ForEach(Sub(x) x.BeforeInit())
            MyBase.OnInit(e)
            PageExtensions.ForEach(Sub(x) x.AfterInit())
        End Sub

        ''' <summary>After the page's own Load, the host runs the extensions registered for this page.</summary>
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            PageExtensions.ForEach(Sub(x) x.AfterLoad())
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            PageExtensions.ForEach(Sub(x) x.BeforePreRender())
            MyBase.OnPreRender(e)
        End Sub

        Protected Overrides Sub OnUnload(e As EventArgs)
            MyBase.OnUnload(e)
            If conn IsNot Nothing Then conn.Close()
        End Sub

        Public Sub AccessDenied()
            Response.Clear()
            Response.StatusCode = 403
            Response.Write("<html><body><h1>Access denied</h1></body></html>")
            Response.End()
        End Sub

        Public Sub AppendStartUpScript(script As String)
            startupScripts += 1
            ClientScript.RegisterStartupScript(GetType(Base), "startup" & startupScripts, script, True)
        End Sub
    End Class

    ''' <summary>Extends a host page: the host calls AfterLoad after the page's own Load.</summary>
    Partial Public Class ApplicationExtensionBase
        Protected page As Base
        Protected env As Environment
        Protected conn As EDLConnection
        Protected term As Term

        Friend Sub Attach(p As Base)
            page = p
            env = p.Environment
            conn = env.Connection
            term = env.Term
        End Sub

        Public Overridable Sub AfterLoad()
        End Sub
    End Class

End Namespace
