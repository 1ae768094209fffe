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

    Partial Public Class UrlCreator
        Public Sub New(ref As String, env As Environment)
            Me.Ref = ref
        End Sub
    End Class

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

        Public Sub RedirectClient(url As String, Optional endResponse As Boolean = True)
            Response.Redirect(url, endResponse)
        End Sub
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    Public Enum ListScrollbar
        None
        Auto
    End Enum

    Public Enum ValidationAs
        [Text] = 0
        Number = 2
        Numeric = 2
        [Date] = 7
        [Boolean] = 10
    End Enum

    Partial Public MustInherit Class BaseValidatedControl
        Public Property ValidationAs As ValidationAs
        Public Property ValidationLowerRange As Object
        Public Property ValidationUpperRange As Object
        Public Property [ReadOnly] As Boolean
        Public Property AllowEmpty As Boolean = True
        Public Property InputSize As Integer
        Public Property MaxLength As Integer
        Public Property DataSource As String
    End Class

    Partial Public Class Button
        ''' <summary>The client script that a click runs.</summary>
        Public Property OnClick As String
            Get
                Return Script
            End Get
            Set(value As String)
                Script = value
            End Set
        End Property
    End Class

    Partial Public Class ComboBox
        ''' <summary>An SQL query whose rows (value, caption) are the items.</summary>
        Public Property ListValues As String

        ''' <summary>An empty combo shows its ValidationDefault.</summary>
        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If Value Is Nothing Then Value = ValidationDefault
            If String.IsNullOrEmpty(ListValues) OrElse ListItems.Count > 0 Then Return
            Dim rows = CType(Page, Exact.Web.UI.Page.Base).Environment.Connection.QueryUnsecure(ListValues, Nothing, Exact.Data.EDLQueryOptions.Rows)
            If rows Is Nothing Then Return
            For i = 0 To UBound(rows)
                ListItems.Add(New ListItem(rows(i, 0), CStr(rows(i, 1))))
            Next
        End Sub
    End Class

    ''' <summary>A field that picks a record; BrowserWhereClause limits the records offered.</summary>
    Partial Public Class BrowseField
        Inherits InputField

        Public Property BrowserWhereClause As String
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
        Inherits ContainerControl
    End Class

    ''' <summary>Where the next page of a list starts: the sort value of the last row shown.</summary>
    Partial Public Class ListViewPaging
        Public Property Value As Object
        Public Property ValidationAs As ValidationAs
    End Class

    Partial Public Class ListView
        Public Property ShowPageSize As Boolean
        Public Property ScrollBar As ListScrollbar
        Public Property EnableSetting As Boolean
        ''' <summary>Rows per page; 0 shows all.</summary>
        Public Property PageSize As Integer
        Public ReadOnly Property Paging As New ListViewPaging

        Public ReadOnly Property ColSpan As Integer
            Get
                Return Columns.Count()
            End Get
        End Property

        Public Sub RowCellSpace(Optional count As Integer = 1, Optional attributes As String = "")
            For i = 1 To count
                html.Append("<td " & attributes & "></td>")
            Next
        End Sub

        Public Sub RowCellNumber(value As Object, Optional decimals As Integer = 0, Optional attributes As String = "")
            Dim text = If(value Is Nothing, "", CDbl(value).ToString("F" & decimals, System.Globalization.CultureInfo.InvariantCulture))
            html.Append("<td " & attributes & ">" & text & "</td>")
        End Sub

        ''' <summary>A term and a suffix term: ":x" follows as ": x".</summary>
        Public Sub RowCellTerm(termID As Integer, text As String, suffixID As Integer, suffix As String)
            RowCellTerm(termID, text & If(String.IsNullOrEmpty(suffix), "", If(suffix.StartsWith(":"), ": " & suffix.Substring(1), " " & suffix)), "")
        End Sub

        ''' <summary>A link to the host's card of the record: a request's page, or else the document's.</summary>
        Public Sub RowCellStandardRef(text As Object, ref As Exact.Web.Standard.StandardRef, id As Object, Optional attributes As String = "", Optional target As String = "")
            Dim url = If(ref = Exact.Web.Standard.StandardRef.MoneyOrder, "BCDocument.aspx?ID=", "WflRequest.aspx?BCAction=1&ID=")
            RowCellRef(text, url & HttpUtility.UrlEncode(CStr(id)), target, attributes)
        End Sub

        ''' <summary>
        ''' An image that links to url. The parts call it with the link's attributes (onClick, title)
        ''' in the third, fourth or fifth place; a value without '=' is the link's target.
        ''' </summary>
        Public Sub RowCellImageRef(image As String, url As String, Optional a3 As String = "", Optional a4 As String = "", Optional a5 As String = "")
            Dim extra = String.Join(" ", {a3, a4, a5}.Where(Function(a) Not String.IsNullOrEmpty(a)).Select(Function(a) If(a.Contains("="), a, "target=""" & a & """")))
            html.Append("<td><a href=""" & Enc(url) & """ " & extra & "><img src=""" & Enc(image) & """ alt=""" & Enc(IO.Path.GetFileNameWithoutExtension(image)) & """/></a></td>")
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
