' Stand-in for the parts of the host ERP's SDK that SelmeRo's pages (006) and its extension of the
' request page (007) call: roles, licence types, term codes, standard links, and the controls and
' list cells they use. Plain behaviour only.
Imports System.Web
Imports System.Web.UI
Imports Exact.Core

Namespace Exact.Common

    Public Enum LicensedRole
        AdviceUser
        EasySelmeRo
        HRSelmeRoManager
        WebAppSelmeRo
        w121_Action_to_sign_integration__AD_2_4
        Integration
        LoA_Controls_access_for_all_employees
    End Enum

    Public Enum AlreTorAppTypes
        SelmeRo = 10
    End Enum

    Partial Public Class AccessLevels
        Public Enum ActionAllowed
            priv_view = 1
            priv_create = 3
        End Enum
    End Class

    Public Module LicensedRoles
        Public Const licRole_Synera As Integer = 93
    End Module

    ''' <summary>Host term numbers; their texts are in the host's Terms table.</summary>
    Partial Public Class TermCodes
        Public Const TC_ACTION_NOT_ALLOWED As Integer = 20004
        Public Const TC_MISSING As Integer = 20005
        Public Const TC_Setting As Integer = 8799
    End Class

End Namespace

Namespace Exact.Core

    Partial Public Class Term
        ''' <summary>Joins the texts of three host terms (from the Terms table, in the user's language).</summary>
        Public Function ConstructTerm(id1 As Integer, id2 As Integer, id3 As Integer) As String
            Dim text = Function(id As Integer) CStr(env.Connection.QueryUnsecure("select Description from Terms where ID = @P1 and LanguageCode = @P2", New Object() {id, Language}, Exact.Data.EDLQueryOptions.SingleValue))
            Return Join(Join(text(id1), text(id2)), text(id3))
        End Function
    End Class

End Namespace

Namespace Exact.Web.UI.Page

    Partial Public Class Base
        Public ReadOnly Property UserLicenseType_10 As Exact.Common.UserLicenseType
            Get
                Return CType(10, Exact.Common.UserLicenseType)
            End Get
        End Property

    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    Public Enum ListScrollbar
        None
        Auto
        Disabled
    End Enum

    Partial Public MustInherit Class BaseValidatedControl
        Public Property ValidationAs As ValidationAs
        Public Property ValidationLowerRange As Object
        Public Property ValidationUpperRange As Object
        Public Property InputSize As Integer
        Public Property MaxLength As Integer
        Public Property DataSource As String
    End Class

    Partial Public Class TimeField
        Inherits BaseValidatedControl

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<input type=""time""" & InputAttributes() & " value=""" & Enc(Value) & """/>")
        End Sub
    End Class

    Partial Public Class Search
        Inherits ContainerControl
    End Class

    Partial Public Class SearchFields
        Inherits ContainerControl
    End Class

    Partial Public Class SearchField
        Inherits ContainerControl
    End Class

    Partial Public Class SearchButtons
        Inherits ButtonBar
    End Class

    Partial Public Class ListView
        Public Property ScrollBar As ListScrollbar
        ''' <summary>A link to the host's card of the record: a request's page, or else the document's.</summary>
        Public Sub RowCellStandardRef(text As Object, ref As Exact.Web.Standard.StandardRef, id As Object, Optional attributes As String = "", Optional target As String = "")
            Dim url = If(ref = Exact.Web.Standard.StandardRef.MoneyOrder, "DocView.aspx?DocumentID=", "WflRequest.aspx?BCAction=1&ID=")
            RowCellRef(text, url & HttpUtility.UrlEncode(CStr(id)), target, attributes)
        End Sub

        ''' <summary>
        ''' An image of the host's images folder that links to url. The parts call it with the link's attributes (onClick, title)
        ''' in the third, fourth or fifth place; a value without '=' is the link's target.
        ''' </summary>
        Public Sub RowCellImageRef(image As String, url As String, Optional a3 As String = "", Optional a4 As String = "", Optional a5 As String = "")
            Dim extra = String.Join(" ", {a3, a4, a5}.Where(Function(a) Not String.IsNullOrEmpty(a)).Select(Function(a) If(a.Contains("="), a, "target=""" & a & """")))
            html.Append("<td><a href=""" & Enc(url) & """ " & extra & "><img src=""images/" & Enc(image) & """ alt=""" & Enc(IO.Path.GetFileNameWithoutExtension(image)) & """/></a></td>")
        End Sub
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    ''' <summary>The base of the inputs that offer a list of items.</summary>
    Partial Public MustInherit Class BaseValidatedListControl
        Inherits BaseValidatedControl

        <PersistenceMode(PersistenceMode.InnerDefaultProperty)>
        Public ReadOnly Property ListItems As New List(Of ListItem)
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    Partial Public Class ListView
        ''' <summary>
        ''' The name of a public page method that adds the rows: the VB pages' handlers that take no
        ''' arguments, which markup compiled as C# cannot wire as events, are called by name.
        ''' </summary>
        Public Property GetDataMethod As String

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If String.IsNullOrEmpty(GetDataMethod) Then Return
            AddHandler GetData, Sub(sender, args) Page.GetType().GetMethod(GetDataMethod).Invoke(Page, Nothing)
        End Sub
    End Class

End Namespace
