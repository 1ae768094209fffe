' Stand-in for the parts of the host ERP's SDK that SelvoRio (010, 011) calls: the user's division
' and roles, numbers and human IDs, new terms, parameterised builders, lists with paging, check-box
' columns and default sorting, browse fields, lists of choices read from SQL, web parts (dashboard
' widgets) and their stored properties, callback lists and multi-language labels. Plain behaviour.
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports Exact.Core
Imports Exact.Data
Imports Mono.Data.Sqlite

Namespace Exact.Core

    Partial Public Class Environment
        ''' <summary>The user's security level: every user has the highest.</summary>
        Public Property SecurityLevel As Integer = 100

        Public ReadOnly Property Division As String
            Get
                Return CStr(Connection.QueryUnsecure("select min(bedrnr) from bedryf", Nothing, EDLQueryOptions.SingleValue))
            End Get
        End Property

        Public ReadOnly Property DivisionName As String
            Get
                Return CStr(Connection.QueryUnsecure("select bedrnm from bedryf where bedrnr = @P1", Division, EDLQueryOptions.SingleValue))
            End Get
        End Property

        Public ReadOnly Property DivisionGroup As String = ""
        Public ReadOnly Property CostCenter As String = ""

        Public ReadOnly Property UserName As String
            Get
                Return CStr(Connection.QueryUnsecure("select fullname from humres where res_id = @P1", ResourceID, EDLQueryOptions.SingleValue))
            End Get
        End Property

        Public Function ParseDateTime(value As Object) As Object
            Dim d As Date
            If value IsNot Nothing AndAlso Date.TryParse(value.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return Nothing
        End Function
    End Class


    Partial Public Class UrlCreator
        Public Sub New(reference As String, env As Environment)
            Ref = reference
        End Sub
    End Class

    ''' <summary>Terms that the add-ons create: the next free number of a range, stored in Terms.</summary>
    Partial Public Class DynamicTerm
        Public Enum TermIDRange
            CALENDAR = 900000
        End Enum

        Private ReadOnly env As Environment
        Private ReadOnly range As TermIDRange

        Public Sub New(env As Environment, range As TermIDRange)
            Me.env = env
            Me.range = range
        End Sub

        Public Function GenerateNextTermID() As Integer
            Dim max = env.Connection.QueryUnsecure("select max(ID) from Terms where ID >= @P1", CInt(range), EDLQueryOptions.SingleValue)
            Return If(max Is Nothing, CInt(range), CInt(max) + 1)
        End Function

        Public Sub InsertNewTerm(termID As Integer, category As String, text As String)
            env.Connection.ExecUnsecure("insert into Terms (ID, LanguageCode, Description) values (@P1, @P2, @P3)", New Object() {termID, env.Term.Language, text})
        End Sub
    End Class

End Namespace

Namespace Exact.Common

    Public Enum SecurityLevel
        None = 0
        SecReadWrite = 10
    End Enum

    Public Enum BCAction
        [New] = 0
        Modify = 1
        Edit = 1
    End Enum

End Namespace

Namespace Exact.Data

    Public Enum DataType
        [String]
        Number
    End Enum

    Public Enum QueryParameterTypes
        EQ
    End Enum

    Partial Public Class QueryBuilder
        ''' <summary>Equal to the next positional parameter; the rows come as they are asked for (no key look-up).</summary>
        Public Sub AppendWhereParameter(column As String, type As QueryParameterTypes)
            parameterCount += 1
            wheres.Add(column & " = @P" & parameterCount)
        End Sub

        Public Sub AppendWhereParameter(column As String, type As DataType)
            AppendWhereParameter(column, QueryParameterTypes.EQ)
        End Sub
    End Class

    Partial Public Class DeleteBuilder
        Public Sub AppendWhereParameter(column As String)
            AppendWhereParameter(column, If(Where, "").Split({"@P"}, StringSplitOptions.None).Length)
        End Sub
    End Class

    ''' <summary>try_cast(x as uniqueidentifier): the GUID as stored, or NULL for text that is none.</summary>
    <SqliteFunction(Name:="tsql_guid", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Partial Public Class TryCastGuidFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim g As Guid
            ' Guid.ToString() gives the GUID as lowercase hyphenated text, and Guid.TryParse also
            ' reads braced, unhyphenated and other forms; SQL Server's try_cast gives a
            ' uniqueidentifier value, which turns back into uppercase text, so comparing this
            ' result with stored GUID text can turn out otherwise than on the host.
            If args(0) IsNot Nothing AndAlso Guid.TryParse(args(0).ToString(), g) Then Return g.ToString()
            Return DBNull.Value
        End Function
    End Class

End Namespace

Namespace Exact.Repository

    Partial Public Class BusinessComponent
        ''' <summary>A new record with the given props set.</summary>
        Public Sub AddNew(names As String(), values As Object())
            AddNew(CObj(Nothing))
            If names Is Nothing Then Return
            For i = 0 To names.Length - 1
                Prop(names(i)).Value = values(i)
            Next
        End Sub

    End Class

End Namespace


Namespace Exact.Web.UI.Page

    Partial Public Class Base
        ''' <summary>The card of a host record: requests (an EasyList is one) open on the request card.</summary>
        Public Function GetStandardRef(reference As Exact.Web.Standard.StandardRef, id As Object) As String
            Return StandardRefUrl(reference, id)
        End Function

        Friend Shared Function StandardRefUrl(reference As Exact.Web.Standard.StandardRef, id As Object) As String
            Return "WflRequest.aspx?BCAction=1&ID=" & HttpUtility.UrlEncode(CStr(id))
        End Function

        ''' <summary>
        ''' A page that has turned its answer into a download (XML, JSON, a workbook) and ended it
        ''' writes no markup after it, also when its own code caught the end of the response (which
        ''' stops the page on the host but not on this runtime).
        ''' </summary>
        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If Response.ContentType.StartsWith("text/html", StringComparison.OrdinalIgnoreCase) Then MyBase.Render(writer)
        End Sub

        Public ReadOnly Property IsInModal As Boolean
            Get
                Return IsModal OrElse Request.QueryString("IsModal") = "1"
            End Get
        End Property

        ''' <summary>The page asked for its printable form (Print=1) or for an export (Export=1).</summary>
        Public ReadOnly Property Printable As Boolean
            Get
                Return Request.QueryString("Print") = "1"
            End Get
        End Property

        Public ReadOnly Property IsExporting As Boolean
            Get
                Return Request.QueryString("Export") = "1"
            End Get
        End Property
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    Public Enum BCActionType
        [New] = 0
        Edit = 1
    End Enum

    Public Enum ValidationAs
        [String] = 0
        [Text] = 0
        Number = 2
        Numeric = 2
        [Integer] = 3
        [Date] = 7
        [Boolean] = 10
        Valid = 11
        Guid = 11
        Numbers = 2
    End Enum

    Public Enum Sorting
        None
        Automatic
    End Enum

    Public Enum ListViewColumnType
        Normal
        NonDisplay
    End Enum

    Public Enum Orientation
        Horizontal
        Vertical
    End Enum

    Public Enum ShowReference
        No
        Yes
    End Enum

    Partial Public Class ContainerControl
        Public Property ShowHeader As Boolean = True
    End Class

    Partial Public Class CardRow
        Public Property NumberOfColumns As Integer = 1
    End Class

    Partial Public Class HeaderButton
        Public Property navigateURL As String
        Public Property OnClick As String
    End Class

    Partial Public Class BCErrorMessages
        Partial Public Class ErrorList
            Public Overloads Sub Add(message As String, detail As String)
                MyBase.Add(message & detail)
            End Sub
        End Class
    End Class

    Partial Public Class BCDataSource
        Public Event AfterUpdate As EventHandler

    End Class

    Partial Public Class BaseValidatedControl
        Public Property AllowEmpty As Boolean = True
        Public Property AutoPostBack As Boolean
        Public Property [ReadOnly] As Boolean
    End Class

    Partial Public Class InputField
        Public Property ValidationAs As ValidationAs
        Public Property Digits As Integer
    End Class

    ''' <summary>A field that picks a record of a host browser; its value is typed, with the reference text beside it.</summary>
    Partial Public Class BrowseField
        Inherits BaseValidatedControl

        Public Property BrowserName As String
        Public Property BrowserNewButton As Boolean
        Public Property BrowserEnableEdit As Boolean
        Public Property InputHidden As Boolean
        Public Property ShowReference As ShowReference
        Public Property RefShowKey As Boolean
        Public Property BrowserResultColumns As String
        Public Property BrowserWhereClause As String
        Public Property RefValue As String

        ''' <summary>The value as stored: the picked keys joined by commas.</summary>
        Public ReadOnly Property StorageValue As String
            Get
                If Value Is Nothing Then Return Nothing
                If TypeOf Value Is Array Then Return String.Join(",", CType(Value, Array).Cast(Of Object)())
                Return CStr(Value)
            End Get
        End Property

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<input type=""text""" & InputAttributes() & " value=""" & Enc(StorageValue) & """/>")
            If Not String.IsNullOrEmpty(RefValue) Then writer.Write(" <span class=""RefValue"">" & Enc(RefValue) & "</span>")
        End Sub
    End Class

    Partial Public MustInherit Class ListControlBase
        ''' <summary>The rows (value, caption) of a query as choices, read once the control is on its page.</summary>
        Protected Sub AddItems(sql As String)
            If String.IsNullOrEmpty(sql) Then Return
            Dim rows = CType(Page, Exact.Web.UI.Page.Base).Environment.Connection.QueryUnsecure(sql, Nothing, EDLQueryOptions.Rows)
            If rows Is Nothing Then Return
            For i = 0 To UBound(rows)
                ListItems.Add(New ListItem(rows(i, 0), CStr(If(rows(i, 1), rows(i, 0)))))
            Next
        End Sub
    End Class

    Partial Public Class CheckBoxList
        Public Property ListValues As String

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            AddItems(ListValues)
        End Sub
    End Class

    Partial Public Class RadioButtonList
        Public Property ListValues As String

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            AddItems(ListValues)
        End Sub
    End Class

    Public Interface IListViewColumn
        Property ID As String
        Property Caption As String
        Property Width As String
        Property Sorting As Sorting
        Property Type As ListViewColumnType
    End Interface

    Partial Public Class ListViewColumn
        Implements IListViewColumn

        Public Shadows Property Width As String Implements IListViewColumn.Width
        Public Property Sorting As Sorting Implements IListViewColumn.Sorting
        Public Property Type As ListViewColumnType Implements IListViewColumn.Type

        Private Property ColumnID As String Implements IListViewColumn.ID
            Get
                Return ID
            End Get
            Set(value As String)
                ID = value
            End Set
        End Property

        Private Property ColumnCaption As String Implements IListViewColumn.Caption
            Get
                Return Caption
            End Get
            Set(value As String)
                Caption = value
            End Set
        End Property
    End Class

    Partial Public Class ListViewCheckBoxColumn
        Public Property SelectAllPrefix As String
    End Class

    ''' <summary>The columns of a list, in order; a column added here becomes a child of the list.</summary>
    Partial Public Class ListViewColumnCollection
        Implements IEnumerable(Of IListViewColumn)

        Private ReadOnly list As ListView

        Public Sub New(list As ListView)
            Me.list = list
        End Sub

        ''' <summary>A column added in code: a child of the list, or kept beside them when it shares an ID with one.</summary>
        Public Sub Add(column As IListViewColumn)
            If Items().Any(Function(c) c.ID = column.ID) Then
                list.AddedColumns.Add(column)
            Else
                list.Controls.Add(CType(column, Control))
            End If
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count()
            End Get
        End Property

        Private Function Items() As IEnumerable(Of IListViewColumn)
            Return list.Controls.OfType(Of IListViewColumn)().Concat(list.AddedColumns)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of IListViewColumn) Implements IEnumerable(Of IListViewColumn).GetEnumerator
            Return Items().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class ListViewPaging
        Public Property PageNumber As Integer = 1
        Public Property ShowPageNumber As Boolean
        Public Property ValidationAs As ValidationAs
        ''' <summary>Set when rows follow this page.</summary>
        Public Property Value As Object
    End Class

    ''' <summary>A list names its columns' inputs (check boxes) after itself: List$column.</summary>
    Partial Public Class ListView
        Implements INamingContainer

        Public Property DefaultSortColumn As String
        Public Property DefaultSortDescending As Boolean
        Public Property Setting As String
        Public Property EnableSetting As Boolean
        Public Property AutoPostBack As Boolean
        Public Property HideCaption As Boolean
        Public Property HideHeader As Boolean
        Public Property PageSize As Integer = 50
        Public Property ShowPageSize As Boolean
        Public ReadOnly Property Paging As New ListViewPaging

        Public ReadOnly Property ColSpan As Integer
            Get
                Return Columns.Count
            End Get
        End Property

        Public ReadOnly Property Buttons As ControlCollection
            Get
                Return Controls
            End Get
        End Property

        Public Sub Write(text As String)
            html.Append(text)
        End Sub

        Public Sub RowCellNumber(value As Object, Optional decimals As Integer = 0, Optional attributes As String = "")
            Dim text = If(value Is Nothing OrElse TypeOf value Is DBNull, "", Convert.ToDecimal(value).ToString("F" & decimals, CultureInfo.InvariantCulture))
            html.Append("<td " & attributes & ">" & text & "</td>")
        End Sub

    End Class

    ''' <summary>The answer of a callback page: named values, written as hidden fields.</summary>
    <ParseChildren(False)>
    Partial Public Class CallBackList
        Inherits ExactControl

        Public Event GetData As EventHandler
        Private ReadOnly values As New List(Of KeyValuePair(Of String, Object))

        Public Sub WriteValue(name As String, value As Object)
            values.Add(New KeyValuePair(Of String, Object)(name, value))
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            RaiseEvent GetData(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            For Each v In values
                writer.Write("<input type=""hidden"" name=""" & Enc(v.Key) & """ value=""" & Enc(v.Value) & """/>")
            Next
        End Sub
    End Class

End Namespace

Namespace Exact.Web.UI.Controls.WebParts

    ''' <summary>A widget of the host's dashboard: a user control with a title and the environment.</summary>
    Partial Public Class BaseWebPartControl
        Inherits System.Web.UI.UserControl

        Public Enum WebPartType
            Widget
            Wide
        End Enum

        Protected env As Environment
        Protected conn As EDLConnection
        Protected term As Term

        Public Property WidgetType As WebPartType
        Public Property Title As String
        Public Property TitleIconImageUrl As String

        Protected Overrides Sub OnInit(e As EventArgs)
            env = CType(Page, Exact.Web.UI.Page.Base).Environment
            conn = env.Connection
            term = env.Term
            MyBase.OnInit(e)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div class=""WebPart"" id=""" & ClientID & """><h3>" & HttpUtility.HtmlEncode(Title) & "</h3>")
            MyBase.Render(writer)
            writer.Write("</div>")
        End Sub
    End Class

    ''' <summary>
    ''' The properties of a widget, shown as a small form: saved with its button into the user's
    ''' settings (one per widget and field), and read back from there on every other request.
    ''' </summary>
    Partial Public Class WebPartProperties
        Inherits ContainerControl

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Dim env = CType(Page, Exact.Web.UI.Page.Base).Environment
            Dim save = Page.IsPostBack AndAlso Page.Request.Form(UniqueID & "$save") = "1"
            For Each field In Fields(Me)
                Dim name = "WebPart:" & NamingContainer.ID & ":" & field.ID
                If save Then
                    env.Setting(SettingType.User, name) = If(TypeOf field Is BrowseField, CType(field, BrowseField).StorageValue, field.Value)
                Else
                    field.Value = env.Setting(SettingType.User, name)
                End If
            Next
        End Sub

        Private Shared Function Fields(root As Control) As IEnumerable(Of BaseValidatedControl)
            Return root.Controls.Cast(Of Control).SelectMany(Function(c) If(TypeOf c Is BaseValidatedControl, {CType(c, BaseValidatedControl)}, Fields(c)))
        End Function

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<details class=""WebPartProperties""><summary>Properties</summary>")
            RenderChildren(writer)
            writer.Write("<input type=""hidden"" name=""" & UniqueID & "$save"" value=""""/><button type=""button"" onclick=""SysSet('" & UniqueID & "$save','1');SysSubmit()"">Save</button></details>")
        End Sub
    End Class

    Partial Public Class WebPartProperty
        Inherits CardField
    End Class

End Namespace

Namespace Exact.Workflow.UI.Controls

    Partial Public Class LabelLanguage
        Implements IComparable(Of LabelLanguage)

        Public Sub New(code As String, text As String)
            Me.Code = code
            Me.Text = text
        End Sub

        Public Property Code As String
        Public Property Text As String

        Public Function CompareTo(other As LabelLanguage) As Integer Implements IComparable(Of LabelLanguage).CompareTo
            Return String.Compare(Code, other.Code, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>A caption in several languages, kept as &lt;langs&gt;&lt;lang code="EN"&gt;text&lt;/lang&gt;&lt;/langs&gt;.</summary>
    Partial Public Class LabelLanguages
        Public ReadOnly Property Lang As New List(Of LabelLanguage)

        Public Sub Add(label As LabelLanguage)
            If Not Lang.Any(Function(l) l.Code = label.Code) Then Lang.Add(label)
        End Sub

        Public Function Serialize(labels As LabelLanguages) As String
            Return New XElement("langs", labels.Lang.Select(Function(l) New XElement("lang", New XAttribute("code", l.Code), l.Text))).ToString(SaveOptions.DisableFormatting)
        End Function
    End Class

End Namespace
