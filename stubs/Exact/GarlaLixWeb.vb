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

Namespace Exact.Web.Standard

    ''' <summary>The host's standard records that a list links to.</summary>
    Public Enum StandardRef
        Absence
        MoneyOrder
    End Enum

End Namespace

Namespace Exact.Web.UI.Controls

    Partial Public Class ListItem
        ''' <summary>A caption with a suffix: one starting with ':' follows as ": x", one with '-' as " - x".</summary>
        Public Sub New(value As Object, caption As String, captionID As Integer, suffix As String, Optional suffixID As Integer = 0)
            Me.New(value, caption, captionID)
            If String.IsNullOrEmpty(suffix) Then Return
            If suffix.StartsWith(":") Then
                Me.Caption = caption & ": " & suffix.Substring(1)
            ElseIf suffix.StartsWith("-") Then
                Me.Caption = caption & " - " & suffix.Substring(1)
            Else
                Me.Caption = caption & " " & suffix
            End If
        End Sub
    End Class

    Partial Public Class DateField
        Public Property ValidationLowerRange As Object
        Public Property ValidationUpperRange As Object
    End Class

    Partial Public Class ListView
        ''' <summary>Shows the list's new button.</summary>
        Public Property ShowButton As Boolean

        Public Sub RowCellTerm(termID As Object, text As Object, reserved As Integer, attributes As String)
            RowCellTerm(termID, text, attributes)
        End Sub

        Public Sub RowCellSpace(Optional columns As Integer = 1, Optional attributes As String = "")
            html.Append("<td colspan=""" & columns & """ " & attributes & "></td>")
        End Sub

        Public Sub RowCellImageRef(image As String, url As String, Optional target As String = "", Optional toolTip As String = "", Optional attributes As String = "")
            html.Append("<td><a href=""" & Enc(url) & """ title=""" & Enc(toolTip) & """ " & attributes & "><img src=""images/" & Enc(image) & """ alt=""" & Enc(image) & """/></a></td>")
        End Sub

        ''' <summary>A link to the host's page of a standard record.</summary>
        Public Sub RowCellStandardRef(text As Object, reference As Exact.Web.Standard.StandardRef, id As Object, Optional attributes As String = "")
            Dim page = If(reference = Exact.Web.Standard.StandardRef.Absence, "WflRequest.aspx", "BCDocument.aspx")
            RowCellRef(text, page & "?ID=" & HttpUtility.UrlEncode(CStr(id)), "", attributes)
        End Sub
    End Class

End Namespace
