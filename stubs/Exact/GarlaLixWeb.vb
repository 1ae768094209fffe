' Stand-in for the parts of the host ERP's web SDK that GarlaLix's pages and extension call: the
' extension events around a host page's Init and PreRender, a text literal, a tab page, lists that
' fill themselves from SQL, and opening a data source's record before the page applies it.
Imports System.Web.UI
Imports Exact.Core
Imports Exact.Repository

Namespace Exact.Web.UI.Page

    Partial Public Class ApplicationExtensionBase
        Public Sub New()
        End Sub

        ''' <summary>Before the host page's Init.</summary>
        Public Overridable Sub BeforeInit()
        End Sub

        ''' <summary>After the host page's Init: its controls and data source exist.</summary>
        Public Overridable Sub AfterInit()
        End Sub

        ''' <summary>Before the host page renders.</summary>
        Public Overridable Sub BeforePreRender()
        End Sub
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    Partial Public MustInherit Class ExactControl
        ''' <summary>The ID of the data source whose prop the control shows.</summary>
        Public Property DataSource As String
        ''' <summary>The page is posted as soon as the value changes.</summary>
        Public Property AutoPostBack As Boolean
    End Class

    ''' <summary>A caption as plain text.</summary>
    Partial Public Class Literal
        Inherits ExactControl

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<span id=""" & ClientID & """ class=""Literal"">" & Enc(FullCaption()) & "</span>")
        End Sub
    End Class

    Partial Public Class TabPage
        Inherits ContainerControl
    End Class

    Partial Public Class ComboBox
        ''' <summary>SQL whose rows (value, caption[, term]) become the items when the list is empty.</summary>
        Public Property ListValues As String
        Public Property AllowEmpty As Boolean = True

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If String.IsNullOrEmpty(ListValues) OrElse ListItems.Count > 0 Then Return
            Dim env = CType(Page, Exact.Web.UI.Page.Base).Environment
            Dim rows = env.Connection.QueryUnsecure(ListValues, Nothing, Exact.Data.EDLQueryOptions.Rows)
            If rows Is Nothing Then Return
            For i = 0 To UBound(rows)
                ListItems.Add(New ListItem(rows(i, 0), CStr(rows(i, 1))))
            Next
        End Sub
    End Class

    Partial Public Class BCDataSource
        ''' <summary>Reads the record that the query string or the posted key names, so that its props can be read before Apply.</summary>
        Public Sub Open()
            component = New BusinessComponent(Env, Entity)
            Dim key = If(Page.IsPostBack, Page.Request.Form("BCKey"), Page.Request.QueryString("ID"))
            If String.IsNullOrEmpty(key) OrElse Not component.Edit(key) Then component.AddNew()
        End Sub
    End Class

End Namespace
