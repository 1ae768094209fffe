' Stand-in for the host ERP's Exact.Web.UI.Controls: plain WebControls with simple HTML. Input
' controls read their posted value at Init, so a page's Load sees what the user sent. The client
' functions that the markup calls (SysSet, SysSubmit, ...) are in the host's sys.js.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Exact.Core
Imports Exact.Repository

Namespace Exact.Web.UI.Controls

    Public Enum ListItemStyles
        Normal
        Group
        Standard = Normal
        [Sub] = Normal
        Indent = Normal
        Header = Group
        Disabled = Group
        Bold = Group
        ListHeader = Group
        Item = 2
        Italic = 2
    End Enum

    Public Enum BCDataSourceAction
        ' 0 starts a new record, 1 opens one and 2 starts a new child record (the BCAction of a link);
        ' 1 is also Edit (QuavaVan's cards, the host pages' rules) and Authorize (RalnoNo's definition card), both saves when posted;
        ' a popup opened with Change (or Open) is not Edit, so it closes only after its save; View is its own.
        ' posted, or set by the page, an action's kind (save, save and new, delete) is in BCDataSource.KindOf.
        [New] = 0
        SetActive = 1
        Browse = 1
        Save = 3
        SaveNew = 4
        Delete = 5
        NoData = 0
        dsa_none = 0
        ActionNone = 0
        None = 0
        Start = 2
        NewRecord = 2
        DoNothing = 2
        Undefined = 2
        Add = 0
        DataInsert = 0
        Change = 43
        bca_Update = 1
        Open = Change
        Read = 1
        ActionEdit = 1
        View = 44
        Edit = 1
        AddNoReset = 6
        Copy = 7
        ActionCopy = 7
        SaveAsNoReset = 8
        SaveAs = 10
        Authorize = 1
        Update = Save
        bdcEdit = Save
        Insert = 14
        bdcNew = 14
        InsertNew = 15
        WizardComplete = 16
        WizardInsert = 17
        ApplyDirtyData = 18
        InsertData = 19
        RefreshData = 20
        DeleteData = 21
        ReturnData = 22
        ReallyDelete = 23
        Refresh = 24
        SaveOpen = 25
        SaveCancel = 26
        Cancel = 27
        Clear = 29
        RestoreClear = 30
        UndoDelete = 31
        [Select] = 32
        PrintPreview = 33
        Print = 34
        FilterSelect = 35
        NewCopy = 36
        Placeholder = 37
        ActionSave = 38
        AssignUpdate = 39
        AssignInsert = 40
        bca_Insert = 41
        bca_InsertFirstActionVersion = 42
    End Enum

    Public Enum ListViewMode
        ActiveView
        InactiveView
    End Enum

    Partial Public Class ListItem
        Public Sub New()
        End Sub

        Public Sub New(value As Object, caption As String, Optional captionID As Integer = 0)
            Me.Value = value
            Me.Caption = caption
            Me.CaptionID = captionID
        End Sub

        Public Property Value As Object
        Public Property Caption As String
        Public Property CaptionID As Integer
        Public Property ListItemStyle As ListItemStyles = ListItemStyles.Normal
    End Class

    ''' <summary>Caption, text and rendering helpers shared by the stand-in controls.</summary>
    <ParseChildren(False), PersistChildren(True)>
    Partial Public MustInherit Class ExactControl
        Inherits WebControl

        ''' <summary>The host's controls keep no view state: they show what the page sets on each request.</summary>
        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
            EnableViewState = False
        End Sub

        Public Property Caption As String
        Public Property CaptionID As Integer
        Public Property CaptionSuffix As String
        Public Property CaptionSuffixID As Integer

        Protected Function FullCaption() As String
            If String.IsNullOrEmpty(CaptionSuffix) Then Return If(Caption, "")
            Dim s = CaptionSuffix
            If s.StartsWith(":") Then Return Caption & ": " & s.Substring(1)
            If s.StartsWith("-") Then Return Caption & " - " & s.Substring(1)
            Return Caption & " " & s
        End Function

        Protected Shared Function Enc(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            ' An enum value is written as its number, as CStr writes it.
            If TypeOf value Is [Enum] Then Return CStr(value)
            Return HttpUtility.HtmlEncode(value.ToString())
        End Function

        Protected ReadOnly Property PageReadOnly As Boolean
            Get
                Dim p = TryCast(Page, Exact.Web.UI.Page.Base)
                Return p IsNot Nothing AndAlso p.ReadOnly
            End Get
        End Property

        Protected Function Posted(Optional suffix As String = "") As String
            If Page Is Nothing OrElse Not Page.IsPostBack Then Return Nothing
            Return Page.Request.Form(UniqueID & suffix)
        End Function
    End Class

    ''' <summary>A container that renders its children inside a div with a class and optional caption.</summary>
    Partial Public Class ContainerControl
        Inherits ExactControl

        Protected Overridable ReadOnly Property CaptionTag As String
            Get
                Return "h3"
            End Get
        End Property

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            ' The markup's own attributes (onclick, style, ...) are kept.
            writer.Write("<div id=""" & ClientID & """ class=""" & Me.GetType().Name & """")
            Attributes.Render(writer)
            writer.Write(">")
            If Not String.IsNullOrEmpty(Caption) AndAlso ShowHeader Then writer.Write("<" & CaptionTag & ">" & Enc(FullCaption()) & "</" & CaptionTag & ">")
            RenderChildren(writer)
            writer.Write("</div>")
        End Sub
    End Class

    Partial Public Class CardControl
        Inherits ContainerControl
    End Class

    Partial Public Class CardRow
        Inherits ContainerControl
    End Class

    Partial Public Class CardColumn
        Inherits ContainerControl
    End Class

    Partial Public Class CardSection
        Inherits ContainerControl
    End Class

    Partial Public Class CardListView
        Inherits ContainerControl
    End Class

    Partial Public Class Header
        Inherits ContainerControl

        Protected Overrides ReadOnly Property CaptionTag As String
            Get
                Return "h1"
            End Get
        End Property
    End Class

    Partial Public Class HeaderButton
        Inherits ExactControl

        ''' <summary>A button when it has a URL or a click script; otherwise nothing is shown.</summary>
        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim js = If(String.IsNullOrEmpty(navigateURL), OnClick, "location.href='" & HttpUtility.JavaScriptStringEncode(navigateURL) & "'")
            If Not String.IsNullOrEmpty(js) Then writer.Write("<button type=""button"" id=""" & ClientID & """ onclick=""" & HttpUtility.HtmlAttributeEncode(js) & """>" & Enc(If(Caption, ID)) & "</button> ")
        End Sub
    End Class

    Partial Public Class HeaderProperties
        Inherits ExactControl

        Public Property InnerHTML As String

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """ class=""HeaderProperties"">" & InnerHTML & "</div>")
        End Sub
    End Class

    ''' <summary>A label and the field's input controls.</summary>
    Partial Public Class CardField
        Inherits ExactControl

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """ class=""CardField""><label>" & Enc(FullCaption()) & "</label> ")
            RenderChildren(writer)
            writer.Write("</div>")
        End Sub
    End Class

    Partial Public Class ButtonBar
        Inherits ContainerControl

        Public ReadOnly Property Buttons As ControlCollection
            Get
                Return Controls
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A button: it opens navigateURL, or posts the page with a data-source action (Action="Save",
    ''' "SaveNew", "Delete"), or runs the client Script it is given, or else simply posts the page.
    ''' </summary>
    Partial Public Class Button
        Inherits ExactControl

        Public Property navigateURL As String
        Public Property ToolTip As String
        Public Property ToolTipID As Integer
        Public Property Action As String
        Public Property Script As String

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim js As String
            If Not String.IsNullOrEmpty(OnClick) Then
                js = OnClick
            ElseIf Not String.IsNullOrEmpty(navigateURL) Then
                js = "location.href='" & HttpUtility.JavaScriptStringEncode(navigateURL) & "'"
            ElseIf Not String.IsNullOrEmpty(Action) Then
                js = "SysSet('BCAction','" & Action & "');SysSubmit()"
            ElseIf Not String.IsNullOrEmpty(Script) Then
                js = Script
            Else
                js = "SysSubmit()"
            End If
            writer.Write("<button type=""button"" id=""" & ClientID & """ title=""" & Enc(ToolTip) & """" & If(Enabled, "", " disabled") & " onclick=""" & HttpUtility.HtmlAttributeEncode(js) & """>" & Enc(FullCaption()) & "</button> ")
        End Sub
    End Class

    Partial Public Class BCErrorMessages
        Inherits ExactControl

        Public Enum BCErrorMessagesMode
            [Error]
            Warning
            Alert
            Information
            Success
            NoMessages
            Errors = [Error]
            ErrorsOnly = [Error]
            wrnWarning = Warning
            InfoOnly = Information
            Informational = Information
            infInfo = Information
            BCErrorMode = [Error]
            NormalError = [Error]
            BCInformationMode = Information
            ErrorDisplay = [Error]
            Page = [Error]
            List = [Error]
            SuccessInfo = Information
            InfoBox = Information
            Info = Information
            Standard = [Error]
            Exclamation = Warning
            AlertBox = Alert
            Messages = Information
        End Enum

        Partial Public Class ErrorList
            Inherits List(Of String)

            Public Overloads Sub Add(message As String, Optional isHtml As Boolean = False)
                MyBase.Add(message)
                If isHtml Then Html.Add(message)
            End Sub

            ''' <summary>The messages given as HTML (shown as such).</summary>
            Public ReadOnly Property Html As New HashSet(Of String)
        End Class

        Public ReadOnly Property Errors As New ErrorList
        Public Property Mode As BCErrorMessagesMode = BCErrorMessagesMode.Error

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If Errors.Count = 0 Then Return
            writer.Write("<div id=""" & ClientID & """ class=""BCErrorMessages " & Mode.ToString() & """>")
            For Each e In Errors
                writer.Write("<div>" & If(Errors.Html.Contains(e), e, Enc(e)) & "</div>")
            Next
            writer.Write("</div>")
        End Sub
    End Class

    ''' <summary>An input with a value, validity and a validation message.</summary>
    Partial Public MustInherit Class BaseValidatedControl
        Inherits ExactControl

        Public Overridable Property Value As Object
        Public Property Valid As Boolean = True
        Public Property ValidationError As String
        Public Property StartFocus As Boolean
        Public Property ValidationDefault As Object

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            If Page IsNot Nothing AndAlso Page.IsPostBack Then
                ' A field that the page makes and fills while it loads keeps its value when the form did not hold it yet.
                If Value IsNot Nothing AndAlso Page.Request.Form(UniqueID) Is Nothing Then Return
                LoadPosted()
            ElseIf Page IsNot Nothing AndAlso ID IsNot Nothing AndAlso Not String.IsNullOrEmpty(Page.Request.QueryString(ID)) Then
                ' A field takes its first value from the query parameter of its name.
                Value = Page.Request.QueryString(ID)
            ElseIf ValidationDefault IsNot Nothing Then
                Value = ValidationDefault
            End If
        End Sub

        ''' <summary>A default that the page sets in its Load applies too, to a field still empty on the page's first show.</summary>
        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If Value Is Nothing AndAlso ValidationDefault IsNot Nothing AndAlso Page IsNot Nothing AndAlso Not Page.IsPostBack Then Value = ValidationDefault
        End Sub

        Protected Overridable Sub LoadPosted()
            Dim v = Posted()
            Value = If(String.IsNullOrEmpty(v), Nothing, v)
        End Sub

        Protected Function InputAttributes() As String
            Dim a = " id=""" & ClientID & """ name=""" & UniqueID & """"
            If Not Enabled OrElse PageReadOnly OrElse [ReadOnly] Then a &= " readonly"
            If AutoPostBack Then a &= " onchange=""SysSubmit()"""
            If StartFocus Then a &= " autofocus"
            If Not Valid Then a &= " class=""invalid"" title=""" & Enc(ValidationError) & """"
            For Each key As String In Attributes.Keys
                a &= " " & key & "=""" & Enc(Attributes(key)) & """"
            Next
            Return a
        End Function
    End Class

    Partial Public Class InputField
        Inherits BaseValidatedControl

        Public Property Hidden As Boolean

        ''' <summary>An empty text is no value (Nothing), as the host's input field gives it.</summary>
        Public Overrides Property Value As Object
            Get
                Return MyBase.Value
            End Get
            Set(value As Object)
                MyBase.Value = If(TypeOf value Is String AndAlso CStr(value) = "", Nothing, value)
            End Set
        End Property

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<input type=""" & If(Hidden, "hidden", "text") & """" & InputAttributes() & " value=""" & Enc(Value) & """/>")
        End Sub
    End Class

    Partial Public Class MemoField
        Inherits BaseValidatedControl

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<textarea" & InputAttributes() & ">" & Enc(Value) & "</textarea>")
        End Sub
    End Class

    Partial Public Class DateField
        Inherits BaseValidatedControl

        Protected Overrides Sub LoadPosted()
            Dim v = Posted()
            Value = If(String.IsNullOrEmpty(v), Nothing, CObj(Date.Parse(v, System.Globalization.CultureInfo.InvariantCulture)))
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim text = If(Value Is Nothing OrElse TypeOf Value Is DBNull, "", CDate(Value).ToString("yyyy-MM-dd"))
            writer.Write("<input type=""date""" & InputAttributes() & " value=""" & text & """/>")
        End Sub
    End Class

    Partial Public Class DateRange
        Inherits BaseValidatedControl

        Public Property ValueFrom As Object
        Public Property ValueTo As Object

        Public Overrides Property Value As Object
            Get
                If ValueFrom Is Nothing AndAlso ValueTo Is Nothing Then Return Nothing
                Return New Object() {ValueFrom, ValueTo}
            End Get
            Set(v As Object)
            End Set
        End Property

        Protected Overrides Sub LoadPosted()
            Dim f = Posted("$from"), t = Posted("$to")
            ValueFrom = If(String.IsNullOrEmpty(f), Nothing, CObj(Date.Parse(f, System.Globalization.CultureInfo.InvariantCulture)))
            ValueTo = If(String.IsNullOrEmpty(t), Nothing, CObj(Date.Parse(t, System.Globalization.CultureInfo.InvariantCulture).AddDays(1).AddSeconds(-1)))
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<input type=""date"" name=""" & UniqueID & "$from"" value=""" & If(ValueFrom Is Nothing, "", CDate(ValueFrom).ToString("yyyy-MM-dd")) & """/> - ")
            writer.Write("<input type=""date"" name=""" & UniqueID & "$to"" value=""" & If(ValueTo Is Nothing, "", CDate(ValueTo).ToString("yyyy-MM-dd")) & """/>")
        End Sub
    End Class

    Partial Public Class CheckBox
        Inherits BaseValidatedControl

        Public Overrides Property Value As Object
            Get
                Return mChecked
            End Get
            Set(v As Object)
                mChecked = v IsNot Nothing AndAlso Not TypeOf v Is DBNull AndAlso CBool(v)
            End Set
        End Property
        Private mChecked As Boolean

        Protected Overrides Sub LoadPosted()
            Value = Posted() IsNot Nothing
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<input type=""checkbox"" value=""on""" & InputAttributes().Replace(" readonly", " onclick=""return false""") & If(mChecked, " checked", "") & "/>")
        End Sub
    End Class

    ''' <summary>A list of choices; the items may stand in the markup as ex:ListItem elements.</summary>
    <ParseChildren(True, "ListItems")>
    Partial Public MustInherit Class ListControlBase
        Inherits BaseValidatedListControl

        Protected Function Selected(item As ListItem) As Boolean
            Dim v = Value
            If v Is Nothing Then Return False
            If TypeOf v Is Array Then Return CType(v, Array).Cast(Of Object).Any(Function(x) SameValue(x, item.Value))
            Return SameValue(v, item.Value)
        End Function
    End Class

    Partial Public Class ComboBox
        Inherits ListControlBase

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<select" & InputAttributes() & "><option value=""""></option>")
            For Each item In ListItems
                If item.ListItemStyle = ListItemStyles.Group Then
                    writer.Write("<option disabled>" & Enc(item.FullCaption) & "</option>")
                Else
                    writer.Write("<option value=""" & Enc(item.Value) & """" & If(Selected(item), " selected", "") & ">" & Enc(item.FullCaption) & "</option>")
                End If
            Next
            writer.Write("</select>")
        End Sub
    End Class

    ''' <summary>The operators of a filter (equal, like, ...), as the numbers of Exact.Data.Operators.</summary>
    Partial Public Class ImageButtonList
        Inherits ListControlBase

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<select" & InputAttributes() & ">")
            For Each op As Exact.Data.Operators In [Enum].GetValues(GetType(Exact.Data.Operators))
                writer.Write("<option value=""" & CInt(op) & """" & If(Value IsNot Nothing AndAlso CStr(Value) = CStr(CInt(op)), " selected", "") & ">" & op.ToString() & "</option>")
            Next
            writer.Write("</select>")
        End Sub
    End Class

    Partial Public Class RadioButtonList
        Inherits ListControlBase

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<span id=""" & ClientID & """>")
            For Each item In ListItems
                writer.Write("<label><input type=""radio"" name=""" & UniqueID & """ value=""" & Enc(item.Value) & """" & If(Selected(item), " checked", "") & "/>" & Enc(item.Caption) & "</label> ")
            Next
            writer.Write("</span>")
        End Sub
    End Class

    ''' <summary>Its value is the array of the ticked items' values, or Nothing.</summary>
    Partial Public Class CheckBoxList
        Inherits ListControlBase

        Protected Overrides Sub LoadPosted()
            Dim values = Page.Request.Form.GetValues(UniqueID)
            Value = If(values Is Nothing OrElse values.Length = 0, Nothing, CType(values.Cast(Of Object).ToArray(), Object))
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<span id=""" & ClientID & """>")
            For Each item In ListItems
                writer.Write("<label><input type=""checkbox"" name=""" & UniqueID & """ value=""" & Enc(item.Value) & """" & If(Selected(item), " checked", "") & "/>" & Enc(item.Caption) & "</label> ")
            Next
            writer.Write("</span>")
        End Sub
    End Class

    Partial Public Class ListViewColumn
        Inherits ExactControl

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>
    ''' A list: at PreRender it raises Query (the page gets its data), then GetData (the page adds
    ''' rows through RowStart, RowCell..., RowEnd). A column header click sorts by that column.
    ''' </summary>
    <ParseChildren(False)>
    Partial Public Class ListView
        Inherits ExactControl

        Public Event Query As EventHandler
        Public Event GetData As EventHandler

        Private ReadOnly html As New Text.StringBuilder
        Private rowCount As Integer

        Public Property Data As Object
        Private mSortColumn As String
        Friend ReadOnly AddedColumns As New List(Of IListViewColumn)
        Private mSortDescending As Boolean

        ''' <summary>The column sorted on: the one clicked, else the default.</summary>
        Public Property SortColumn As String
            Get
                Return If(String.IsNullOrEmpty(mSortColumn), DefaultSortColumn, mSortColumn)
            End Get
            Set(value As String)
                mSortColumn = value
            End Set
        End Property

        Public Property SortDescending As Boolean
            Get
                Return If(String.IsNullOrEmpty(mSortColumn), DefaultSortDescending, mSortDescending)
            End Get
            Set(value As Boolean)
                mSortDescending = value
            End Set
        End Property

        Public ReadOnly Property Columns As ListViewColumnCollection
            Get
                Return New ListViewColumnCollection(Me)
            End Get
        End Property

        Public ReadOnly Property Rows As Integer
            Get
                If Data Is Nothing Then Return 0
                If TypeOf Data Is Array AndAlso CType(Data, Array).Rank = 2 Then Return CType(Data, Array).GetLength(0)
                Return 0
            End Get
        End Property

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Dim sort = Posted("$sort")
            If Not String.IsNullOrEmpty(sort) Then
                SortColumn = sort
                SortDescending = Posted("$desc") = "1"
            End If
            Dim pageNumber As Integer
            If Integer.TryParse(Posted("$page"), pageNumber) Then Paging.PageNumber = pageNumber
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            RaiseEvent Query(Me, EventArgs.Empty)
            If Visible Then RaiseEvent GetData(Me, EventArgs.Empty)
        End Sub

        Public Sub RowStart(index As Integer)
            html.Append("<tr>")
            rowCount += 1
        End Sub

        Public Sub RowEnd()
            html.Append("</tr>")
        End Sub

        Public Sub RowCell(value As Object, Optional attributes As String = "", Optional encode As Boolean = False)
            html.Append("<td " & attributes & ">" & If(encode, Enc(value), If(value Is Nothing, "", value.ToString())) & "</td>")
        End Sub

        ''' <summary>A link: the cell's attributes (style, ...), then the link's (target, onclick, ...).</summary>
        Public Sub RowCellRef(value As Object, url As String, Optional attributes As String = "", Optional linkAttributes As String = "")
            html.Append("<td " & attributes & "><a href=""" & Enc(url) & """" & If(String.IsNullOrEmpty(linkAttributes), "", " " & linkAttributes) & ">" & Enc(value) & "</a></td>")
        End Sub

        Public Sub RowCellCheck(value As Boolean, Optional checkmark As Exact.Web.UI.Page.Base.Checkmark = Exact.Web.UI.Page.Base.Checkmark.X, Optional attributes As String = "")
            html.Append("<td " & attributes & ">" & If(value, "&#10004;", "") & "</td>")
        End Sub

        Public Sub RowCellDate(value As Object, Optional format As Exact.Common.DateTimeFormat = Exact.Common.DateTimeFormat.Date, Optional attributes As String = "")
            Dim text = ""
            If value IsNot Nothing AndAlso Not TypeOf value Is DBNull Then text = CDate(value).ToString(If(format = Exact.Common.DateTimeFormat.Time, "yyyy-MM-dd HH:mm", "yyyy-MM-dd"))
            html.Append("<td " & attributes & ">" & text & "</td>")
        End Sub

        Public Sub RowCellTerm(termID As Object, text As Object, Optional attributes As String = "")
            html.Append("<td " & attributes & ">" & Enc(text) & "</td>")
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<input type=""hidden"" name=""" & UniqueID & "$sort"" value=""" & Enc(SortColumn) & """/>")
            writer.Write("<input type=""hidden"" name=""" & UniqueID & "$desc"" value=""" & If(SortDescending, "1", "") & """/>")
            writer.Write("<input type=""hidden"" name=""" & UniqueID & "$page"" value=""" & Paging.PageNumber & """/>")
            For Each b In Controls.OfType(Of Button)().Where(Function(x) ShowButton)
                b.RenderControl(writer)
            Next
            If Not String.IsNullOrEmpty(Caption) AndAlso Not HideCaption Then writer.Write("<div class=""ListViewCaption"">" & Enc(Caption) & "</div>")
            writer.Write("<table id=""" & ClientID & """ class=""ListView"">")
            If Not HideHeader Then
                writer.Write("<thead><tr>")
                For Each c In Columns
                    If TypeOf c Is ListViewCheckBoxColumn Then
                        writer.Write("<th><input type=""checkbox"" onclick=""SysListCheckAll(this, '" & UniqueID & "$" & c.ID & "')""/></th>")
                        Continue For
                    End If
                    Dim desc = If(c.ID = SortColumn AndAlso Not SortDescending, "1", "")
                    writer.Write("<th><a href=""javascript:SysListSort('" & UniqueID & "','" & c.ID & "','" & desc & "')"">" & Enc(c.Caption) & "</a></th>")
                Next
                writer.Write("</tr></thead>")
            End If
            writer.Write("<tbody>" & html.ToString() & "</tbody></table>")
            If Paging.ShowPageNumber Then
                If Paging.PageNumber > 1 Then writer.Write("<a href=""javascript:SysListPage('" & UniqueID & "'," & (Paging.PageNumber - 1) & ")"">&lt;</a> ")
                writer.Write("<span class=""ListViewPage"">" & Paging.PageNumber & "</span>")
                If Paging.Value IsNot Nothing Then writer.Write(" <a href=""javascript:SysListPage('" & UniqueID & "'," & (Paging.PageNumber + 1) & ")"">&gt;</a>")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The data source of a card: it loads the record that the query string names (ID, with
    ''' BCAction=0 for a new one) into the page's fields whose IDs are props of Entity, and saves,
    ''' deletes or starts a new record from its buttons (the posted BCAction).
    ''' </summary>
    Partial Public Class BCDataSource
        Inherits ExactControl

        Partial Public Class UpdateEventArgs
            Inherits EventArgs
            Public Property Cancel As Boolean
        End Class

        Public Event BeforeUpdate As EventHandler(Of UpdateEventArgs)
        Public Event AfterEdit As EventHandler

        Private component As BusinessComponent

        Public Property Entity As String
        Public Property ListPage As String
        ''' <summary>The ID of the BCErrorMessages control that shows the save errors.</summary>
        Public Property ErrorMessages As String

        ''' <summary>The action of the link that opened the card (BCAction, by number or name).</summary>
        Public ReadOnly Property StartAction As BCDataSourceAction
            Get
                Dim a As BCDataSourceAction
                If [Enum].TryParse(Page.Request.QueryString("BCAction"), True, a) Then Return a
                Return If(String.IsNullOrEmpty(Page.Request.QueryString("ID")), BCDataSourceAction.New, BCDataSourceAction.SetActive)
            End Get
        End Property

        ''' <summary>The action of this request: the one the page sets, else the posted one, else the start action.</summary>
        Public Property Action As BCDataSourceAction
            Get
                If actionSet.HasValue Then Return actionSet.Value
                Dim posted = If(Page.IsPostBack, Page.Request.Form("BCAction"), Nothing)
                Dim a As BCDataSourceAction
                If Not String.IsNullOrEmpty(posted) AndAlso [Enum].TryParse(posted, True, a) Then Return a
                Return StartAction
            End Get
            Set(value As BCDataSourceAction)
                actionSet = value
            End Set
        End Property

        Public ReadOnly Property BusinessComponent As BusinessComponent
            Get
                EnsureComponent()
                Return component
            End Get
        End Property

        Public Function Prop(name As String) As Prop
            EnsureComponent()
            Return component.Prop(name)
        End Function

        Private ReadOnly Property Env As Environment
            Get
                Return CType(Page, Exact.Web.UI.Page.Base).Environment
            End Get
        End Property

        ''' <summary>The page's input controls bound to a prop (by DataField, else by ID), with the prop's name.</summary>
        Private Function Fields() As IEnumerable(Of BaseValidatedControl)
            Return component.PropNames.Select(Function(n) TryCast(FindField(Page, n), BaseValidatedControl)).Where(Function(c) c IsNot Nothing).ToList()
        End Function

        Private Shared Function FindField(root As Control, id As String) As Control
            For Each c As Control In root.Controls
                If TypeOf c Is BaseValidatedControl AndAlso String.Equals(If(CType(c, BaseValidatedControl).DataField, c.ID), id, StringComparison.OrdinalIgnoreCase) Then Return c
                Dim found = FindField(c, id)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Public Sub Apply()
            EnsureComponent()
            If Not Page.IsPostBack Then
                For Each f In Fields()
                    f.Value = NewValue(f, component.Prop(If(f.DataField, f.ID)).Value)
                Next
                RaiseEvent AfterEdit(Me, EventArgs.Empty)
                Return
            End If
            For Each f In Fields()
                ' A field counts when it is shown now or its value came with the post (it was shown
                ' when the form was sent, although the page makes it visible only after Apply).
                If f.Enabled AndAlso Not f.ReadOnly AndAlso (f.Visible OrElse Page.Request.Form(f.UniqueID) IsNot Nothing) Then
                    component.Prop(If(f.DataField, f.ID)).Value = Typed(f.Value, component.Prop(If(f.DataField, f.ID)).BasicType)
                End If
            Next
            component.FillLookups()
            ' An action saves or deletes when it was posted or set by the page (not as the link's start action), on a page that is not read-only;
            ' a copy (the page sets CopyToID) is saved also from a read-only page, as it writes a new record.
            Dim given = actionSet.HasValue OrElse Not String.IsNullOrEmpty(Page.Request.Form("BCAction"))
            Dim copy = component.HasProp("CopyToID") AndAlso component.Prop("CopyToID").Value IsNot Nothing
            Select Case If(given AndAlso (Not PageReadOnly OrElse copy), KindOf(Action), BCDataSourceAction.New)
                Case BCDataSourceAction.Save, BCDataSourceAction.SaveNew
                    Dim args As New UpdateEventArgs
                    RaiseEvent BeforeUpdate(Me, args)
                    If args.Cancel OrElse Errors.Count > 0 Then Return
                    Dim wasNew = component.IsNewRecord
                    component.Copying = Not wasNew AndAlso copy
                    If Not component.Update() Then
                        Errors.AddRange(component.Errors)
                        Return
                    End If
                    component.FillLookups()
                    RaiseEvent AfterUpdate(Me, EventArgs.Empty)
                    Dim others = String.Concat(Page.Request.QueryString.AllKeys.Where(Function(k) k IsNot Nothing AndAlso k <> "ID" AndAlso k <> "BCAction").Select(Function(k) "&" & k & "=" & HttpUtility.UrlEncode(Page.Request.QueryString(k))))
                    If KindOf(Action) = BCDataSourceAction.SaveNew Then
                        Page.Response.Redirect(Page.Request.Path & "?BCAction=0" & others, False)
                    ElseIf wasNew Then
                        ' The saved record opens after the page's own code, unless that shows errors, closes the popup (DoClose) or goes elsewhere.
                        Dim url = Page.Request.Path & "?BCAction=1&ID=" & HttpUtility.UrlEncode(component.Prop(component.KeyName).Value.ToString()) & others
                        AddHandler Page.PreRenderComplete, Sub(s, e)
                                                               Dim close = TryCast(Page.FindControl("DoClose"), BaseValidatedControl)
                                                               If Errors.Count = 0 AndAlso Page.Response.StatusCode = 200 AndAlso (close Is Nothing OrElse CStr(close.Value) <> "1") Then Page.Response.Redirect(url, False)
                                                           End Sub
                    End If
                Case BCDataSourceAction.Delete
                    component.Delete()
                    If Not String.IsNullOrEmpty(ListPage) Then Page.Response.Redirect(ListPage, False)
            End Select
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim key = If(component Is Nothing OrElse component.IsNewRecord, Nothing, component.Prop(component.KeyName).Value)
            writer.Write("<input type=""hidden"" name=""BCAction"" id=""BCAction"" value=""""/>")
            writer.Write("<input type=""hidden"" name=""BCKey"" id=""BCKey"" value=""" & Enc(key) & """/>")
        End Sub
    End Class

    ''' <summary>The host's people search list: rows of an SQL query (key, name), with their links.</summary>
    Partial Public Class SearchListView
        Inherits ExactControl

        Public Event TranslateData As EventHandler

        Public Property Sql As String
        Public Property ViewMode As ListViewMode = ListViewMode.ActiveView
        Public ReadOnly Property ResultSet As New Dictionary(Of String, Exact.SearchList.BaseProvider.EntityResultRow)

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If Page.Request.QueryString("View") = "Inactive" Then ViewMode = ListViewMode.InactiveView
            Dim env = CType(Page, Exact.Web.UI.Page.Base).Environment
            Dim rows = env.Connection.QueryUnsecure(Sql, Nothing, Exact.Data.EDLQueryOptions.Rows)
            If rows IsNot Nothing Then
                For i = 0 To UBound(rows)
                    ResultSet(CStr(rows(i, 0))) = New Exact.SearchList.BaseProvider.EntityResultRow With {.Name = CStr(rows(i, 1))}
                Next
            End If
            RaiseEvent TranslateData(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<table id=""" & ClientID & """ class=""SearchListView"">")
            For Each pair In ResultSet
                writer.Write("<tr><td>" & Enc(pair.Key) & "</td><td>" & Enc(pair.Value.Name) & "</td><td>")
                For Each link In pair.Value.Links
                    writer.Write("<a href=""" & Enc(link.Href) & """>" & Enc(link.Name) & "</a> ")
                Next
                writer.Write("</td></tr>")
            Next
            writer.Write("</table>")
        End Sub
    End Class

End Namespace

Namespace Exact.SearchList.BaseProvider

    Partial Public Class LinkDetails
        Public Property Name As String
        Public Property Href As String
    End Class

    Partial Public Class EntityResultRow
        Public Property Name As String
        Public Property Links As New List(Of LinkDetails)
    End Class

End Namespace
