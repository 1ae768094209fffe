' Stand-in for the parts of the host ERP's web SDK that GarlaLix's pages and extension call: the
' extension events around a host page's Init and PreRender, a text literal, a tab page, lists that
' fill themselves from SQL, and opening a data source's record before the page applies it.
Imports System.Web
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

    ''' <summary>A caption (or a value) as plain text.</summary>
    Partial Public Class Literal
        Inherits ExactControl

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<span id=""" & ClientID & """ class=""Literal"">" & Enc(If(Value, FullCaption())) & "</span>")
        End Sub
    End Class

    Partial Public Class TabPage
        Inherits ContainerControl
    End Class

    Partial Public Class ComboBox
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

Namespace Exact.Web.Standard

    ''' <summary>The host's standard records that a list links to.</summary>
    Public Enum StandardRef
        Absence = 3
        ActAbsence = 4
        ActiveFocusFields = 5
        Employee = 6
        sfrDossier = 7
        MoneyOrder = 8
        Request = 9
        SelvoRio = 10
    End Enum

End Namespace

Namespace Exact.Web.UI.Controls

    Partial Public Class ListItem
    End Class

    Partial Public Class DateField
        Public Property ValidationLowerRange As Object
        Public Property ValidationUpperRange As Object
    End Class

    Partial Public Class ListView
        ''' <summary>Shows the list's buttons.</summary>
        Public Property ShowButton As Boolean = True

    End Class

End Namespace
