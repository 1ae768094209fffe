' Stand-in for the host ERP's web controls that RalnoNo's pages (024) and extensions (026) use:
' tabs, browse fields, check-box columns, outlines, trees, tags, menus, searches, card layout
' customization, and the data source's actions. Plain HTML; no client-side host framework.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports Exact.Core
Imports Exact.Repository

Namespace Exact.Web.UI.Controls

    Public Enum ButtonStyle
        Standard
        Normal = 0
    End Enum

    Public Enum ButtonType
        Standard
    End Enum

    Public Enum HeaderButtonStyle
        Standard
    End Enum

    Public Enum SearchAction
        Criteria
        Result
    End Enum

    Public Enum ImageIndex
        Folder
        Document
    End Enum

    ''' <summary>The host's standard browsers (look-up lists) of a browse field.</summary>
    Public Enum StandardBrowser
        None
        Customer
        CRMContact
        Project
        Accounting
        Activities
        Item
    End Enum

    ''' <summary>The action of an entry link (the BCAction of a URL): Add starts a new record, Change opens one.</summary>
    Public Enum BCENTRYACTION
        Add = BCDataSourceAction.Start
        Change = BCDataSourceAction.Change
    End Enum

    Partial Public Class ListItem
        Public Property Visible As Boolean = True
    End Class

    Partial Public Class ExactControl
        Public Property Layout As Orientation

        ''' <summary>The width, as the host's controls take it (a CSS length).</summary>
        Public Shadows Property Width As String

        ''' <summary>The props of the data source a control is bound to (by default its own ID).</summary>
        Public Property DataField As String
    End Class

    Partial Public Class BaseValidatedControl
        Public Property ValidationDomain As String
        Public Property CreateClientControl As Boolean
        Public Property ToolTip As String
    End Class

    Partial Public Class CardField
        Public Property [ReadOnly] As Boolean
        Public Property DefaultMandatory As Boolean
    End Class

    Partial Public Class Header
        Public ReadOnly Property Buttons As ControlList(Of HeaderButton)
            Get
                Return New ControlList(Of HeaderButton)(Me)
            End Get
        End Property
    End Class

    Partial Public Class HeaderButton
        Public Property Image As String
        Public Property ToolTip As String
        Public Property TooltipID As Integer
        Public Property ButtonStyle As HeaderButtonStyle
    End Class

    Partial Public Class Button
        Public Property ButtonStyle As ButtonStyle
        Public Property ButtonType As ButtonType
    End Class

    ''' <summary>A row of tabs over its TabPages; Value is the ID of the tab shown.</summary>
    Partial Public Class TabStrip
        Inherits ContainerControl

        Public Property Value As Object
    End Class

    Partial Public Class TabPage
        Inherits ContainerControl
    End Class

    Partial Public Class CardTabSection
        Inherits ContainerControl

        Public Event LoadTabSettings As EventHandler(Of CardLayoutEventArgs)
        Public Event Reset As EventHandler(Of CardResetEventArgs)
    End Class

    ''' <summary>A parameter of a browse field's browser: the value of another control, under a name.</summary>
    Partial Public Class BrowseFieldParam
        Public Property ControlID As String
        Public Property Name As String
    End Class

    ''' <summary>A key typed or picked from a browser (a look-up list of the host).</summary>
    Partial Public Class BrowseField
        Public Property StandardBrowser As StandardBrowser
        Public Property EnableQuickSearch As Boolean = True
        Public Property RefSQL As String
        Public Property RefURL As String
        Public ReadOnly Property Params As New List(Of BrowseFieldParam)

        ''' <summary>Several keys (a list value) are typed and posted separated by commas.</summary>
        Protected Overrides Sub LoadPosted()
            Dim v = Posted()
            If String.IsNullOrEmpty(v) Then
                Value = Nothing
            ElseIf v.Contains(",") Then
                Value = v.Split(","c).Select(Function(x) CObj(x.Trim())).ToArray()
            Else
                Value = v
            End If
        End Sub

    End Class

    Partial Public Class DateRange
        Public Property ShowQuickSelect As Boolean

        ''' <summary>The start of the range, as a date field.</summary>
        Public ReadOnly Property DateFrom As DateField
            Get
                Return New DateField With {.Value = ValueFrom}
            End Get
        End Property

        ''' <summary>The end of the range (its day), as a date field.</summary>
        Public ReadOnly Property DateTo As DateField
            Get
                Return New DateField With {.Value = If(ValueTo Is Nothing, Nothing, CObj(CDate(ValueTo).Date))}
            End Get
        End Property
    End Class

    Partial Public Class Literal
        Public Property Value As Object
    End Class


End Namespace

Namespace Exact.Web.UI.Controls

    Partial Public Class BCDataSource
        ''' <summary>The messages of this request: the page's and those of a refused save; shown by the ErrorMessages control.</summary>
        Public ReadOnly Property Errors As New BCErrorMessages.ErrorList

        Private actionSet As BCDataSourceAction?

        ''' <summary>What an action does when posted: save, save and start a new record, delete, or nothing (0).</summary>
        Public Shared Function KindOf(action As BCDataSourceAction) As BCDataSourceAction
            Select Case action
                Case BCDataSourceAction.Save, BCDataSourceAction.Copy, BCDataSourceAction.AddNoReset, BCDataSourceAction.SaveAsNoReset,
                     BCDataSourceAction.SaveAs, BCDataSourceAction.Authorize, BCDataSourceAction.Edit,
                     BCDataSourceAction.Update, BCDataSourceAction.Insert, BCDataSourceAction.WizardComplete, BCDataSourceAction.WizardInsert,
                     BCDataSourceAction.ApplyDirtyData, BCDataSourceAction.InsertData, BCDataSourceAction.RefreshData,
                     BCDataSourceAction.SaveOpen, BCDataSourceAction.ActionSave, BCDataSourceAction.bca_Insert, BCDataSourceAction.bca_InsertFirstActionVersion
                    Return BCDataSourceAction.Save
                Case BCDataSourceAction.SaveNew, BCDataSourceAction.InsertNew
                    Return BCDataSourceAction.SaveNew
                Case BCDataSourceAction.Delete, BCDataSourceAction.DeleteData, BCDataSourceAction.ReturnData, BCDataSourceAction.ReallyDelete
                    Return BCDataSourceAction.Delete
            End Select
            Return BCDataSourceAction.New
        End Function

        ''' <summary>A posted text as the prop's type holds it (numbers, yes/no); other values as they are.</summary>
        Private Shared Function Typed(value As Object, type As ERBasicType) As Object
            Dim text = TryCast(value, String)
            If text Is Nothing Then Return value
            If text.Trim().Length = 0 Then Return If(type = ERBasicType.String, value, Nothing)
            Dim culture = System.Globalization.CultureInfo.InvariantCulture
            Select Case type
                Case ERBasicType.Integer
                    Dim i As Integer
                    If Integer.TryParse(text, System.Globalization.NumberStyles.Integer, culture, i) Then Return i
                Case ERBasicType.Double
                    Dim d As Double
                    If Double.TryParse(text, System.Globalization.NumberStyles.Float, culture, d) Then Return d
                Case ERBasicType.Boolean
                    If text = "1" OrElse text.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
                    If text = "0" OrElse text.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return False
            End Select
            Return value
        End Function

        ''' <summary>The start actions of a link that opens a new record.</summary>
        Private Shared Function StartsNew(action As BCDataSourceAction) As Boolean
            Return action = BCDataSourceAction.New OrElse action = BCDataSourceAction.NewRecord OrElse action = BCDataSourceAction.Insert
        End Function

        ''' <summary>
        ''' Loads the record at first use (the page may read and set props before Apply): the posted
        ''' key, else the ID of the link, else a new record whose props named in the query string
        ''' (such as DefID) take those values.
        ''' </summary>
        Private Sub EnsureComponent()
            If component IsNot Nothing Then Return
            component = New BusinessComponent(Env, Entity)
            Dim key = If(Page.IsPostBack, Page.Request.Form("BCKey"), Page.Request.QueryString("ID"))
            If String.IsNullOrEmpty(key) OrElse (Not Page.IsPostBack AndAlso StartsNew(StartAction)) OrElse Not component.Edit(key, ERLockMode.Updating) Then
                component.AddNew(Nothing, Nothing)
                For Each name As String In Page.Request.QueryString.Keys
                    If name IsNot Nothing AndAlso Not name.Equals("ID", StringComparison.OrdinalIgnoreCase) AndAlso component.HasProp(name) Then
                        component.Prop(name).Value = Page.Request.QueryString(name)
                    End If
                Next
            End If
            component.FillLookups()
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Dim target = TryCast(If(String.IsNullOrEmpty(ErrorMessages), Nothing, NamingContainer.FindControl(ErrorMessages)), BCErrorMessages)
            If target IsNot Nothing Then target.Errors.AddRange(Errors)
        End Sub
    End Class

End Namespace

Namespace Exact.Repository

    Partial Public Class BusinessComponent
        ''' <summary>The props registered as look-ups ("lookup Entity Prop KeyProp SQL"): the SQL's value for the key prop's value; they are never written.</summary>
        Public Sub FillLookups()
            For Each lookup In Registrations.Names("lookup", Entity)
                Dim parts = lookup.Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
                Props(parts(0)).Value = env.Connection.QueryUnsecure(parts(2), Props(parts(1)).Value, Exact.Data.EDLQueryOptions.SingleValue)
            Next
        End Sub
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    ' Card layout customization: the host lets users arrange a card and set advanced field
    ' properties, stored per card in CardSettings. The stand-in's cards offer no customizing, so
    ' their action stays Retrieve and the layout events are not raised.
    Public Enum CardAction
        Retrieve
        Print
        Customize
        CancelCustomize
        CustomizeAdvanced
        FieldChanged
        SaveAdvancedCustomize
    End Enum

    Public Enum CardType
        Maintain
        Lookup
    End Enum

    Public Enum CardSettingType
        Layout
        Advance
        Corporate = 0
        Resource = 2
    End Enum

    Public Enum CardSettingPropertyType
        dtBoolean
        dtInteger
    End Enum

    Public Enum CardAdvancePropertyType
        ctCheckBox
        ctComboBox
    End Enum

    Partial Public Class CardSettingsBuilder
        Public Property ApplicationID As Object
        Public Property Where As String

        ''' <summary>Reads the stored layout that Where selects; False when there is none.</summary>
        Public Function Read() As Boolean
            Return False
        End Function

        Public Sub SaveAs(moduleName As String, type As CardType, ParamArray parameters As Object())
        End Sub
    End Class

    Partial Public Class CardLayoutEventArgs
        Inherits EventArgs
        Public Property SettingsBuilder As New CardSettingsBuilder
    End Class

    Partial Public Class CardAdvanceEventArgs
        Inherits EventArgs
        Public Property SettingsBuilder As New CardSettingsBuilder
    End Class

    Partial Public Class CardResetEventArgs
        Inherits EventArgs
        Public Property ForceReload As Boolean
    End Class

    Partial Public Class CardSecurityEventArgs
        Inherits EventArgs
        Public Property ID As String
        Public Property Visible As Boolean = True
        Public Property Customizable As Boolean
        Public ReadOnly Property [Property](name As String) As Object
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Partial Public Class CardRenderAdvanceEventArgs
        Inherits EventArgs
        Public Property ID As String
        Public Property [Property] As String
        Public Property Cancel As Boolean
    End Class

    Partial Public Class CardAdvanceProperty
        Inherits ExactControl
        Public Property Name As String
        Public Property [ReadOnly] As Boolean
        Public Property DataType As CardSettingPropertyType
        Public Property Type As CardAdvancePropertyType
        Public Property ListItems As New List(Of ListItem)
        Public Property BrowserName As String
        Public Property BrowserResultColumns As String
        Public Property RefSQL As String
    End Class

    Partial Public Class CardAdvanceHeader
        Inherits ContainerControl
        Private _mdtPropertyName As String
        Public Property ButtonCustomize As Boolean
        Public Property ButtonAdvanced As Boolean
        Public ReadOnly Property AdvanceProperties As New List(Of CardAdvanceProperty)
    End Class

    Partial Public Class CardControl
        Public Event LoadLayout As EventHandler(Of CardLayoutEventArgs)
        Public Event LoadAdvance As EventHandler(Of CardAdvanceEventArgs)
        Public Event Reset As EventHandler(Of CardResetEventArgs)
        Public Event ResetAdvance As EventHandler(Of CardResetEventArgs)
        Public Event CheckSecurity As EventHandler(Of CardSecurityEventArgs)
        Public Event RenderAdvance As EventHandler(Of CardRenderAdvanceEventArgs)

        Public Property Customizable As Boolean
        Public Property CustomizeReadOnly As Boolean
        Public Property [Module] As String
        Public Property CurrentTemplate As Exact.Core.SettingType
        Public ReadOnly Property Action As CardAction = CardAction.Retrieve
        Public ReadOnly Property LayoutTemplates As New List(Of ListItem)
        Public ReadOnly Property AdvanceHeader As New CardAdvanceHeader
        Public ReadOnly Property Errors As New List(Of Exact.Common.FunctionalException)

        ''' <summary>False, with Errors filled, when a card field marked mandatory has an empty input.</summary>
        Public Function CheckMandatoryFields() As Boolean
            Errors.Clear()
            For Each field In Descendants(Of CardField)(Me).Where(Function(f) f.DefaultMandatory AndAlso f.Visible)
                For Each box In Descendants(Of BaseValidatedControl)(field)
                    If box.Value Is Nothing OrElse String.IsNullOrWhiteSpace(box.Value.ToString()) Then Errors.Add(New Exact.Common.FunctionalException("Mandatory: " & field.Caption))
                Next
            Next
            Return Errors.Count = 0
        End Function

        Private Shared Iterator Function Descendants(Of T As Control)(root As Control) As IEnumerable(Of T)
            For Each c As Control In root.Controls
                If TypeOf c Is T Then Yield CType(c, T)
                For Each d In Descendants(Of T)(c)
                    Yield d
                Next
            Next
        End Function
    End Class

    ''' <summary>Host control base classes that pages name in their imports and type tests.</summary>
    Partial Public MustInherit Class BaseUIControl
        Inherits ExactControl
        Public Property [ReadOnly] As Boolean
    End Class

    Partial Public MustInherit Class BaseControls
        Inherits ExactControl
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    ''' <summary>The controls of one kind among a control's children; Add appends a child.</summary>
    Public Class ControlList(Of T As Control)
        Implements IEnumerable(Of T)

        Private ReadOnly owner As Control

        Public Sub New(owner As Control)
            Me.owner = owner
        End Sub

        Public Sub Add(item As T)
            owner.Controls.Add(item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return owner.Controls.OfType(Of T)().Count()
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return owner.Controls.OfType(Of T)().ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class ListView
        Public Property Value As Object
    End Class

    ''' <summary>A list of entities with check boxes: Apply deletes the ticked records when the Delete button was posted.</summary>
    Partial Public Class BCDataList
        Inherits ExactControl

        Public Property Entity As String

        Public Sub Apply(check As ListViewCheckBoxColumn)
            If Not Page.IsPostBack OrElse Page.Request.Form("BCAction") <> "Delete" OrElse check.Value Is Nothing Then Return
            Dim env = CType(Page, Exact.Web.UI.Page.Base).Environment
            For Each key In CType(check.Value, Object())
                Dim bc As New BusinessComponent(env, Entity)
                If bc.Edit(key) Then bc.Delete()
            Next
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<input type=""hidden"" name=""BCAction"" id=""BCAction"" value=""""/>")
        End Sub
    End Class

    ''' <summary>An item of an outline (a nested list of links).</summary>
    <ParseChildren(False)>
    Partial Public Class OutlineViewItem
        Inherits ExactControl

        Public Property HRef As String
        Public Property HtmlEncoded As Boolean = True
        Public Property Bold As Boolean
        Public Property ShowKey As Boolean
        Public Property LIMargin As String
        Public Property ULMargin As String
        Public Property ExtraHTML As String

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim text = If(HtmlEncoded, Enc(Caption), Caption)
            If Bold Then text = "<b>" & text & "</b>"
            If Not String.IsNullOrEmpty(HRef) Then text = "<a href=""" & Enc(HRef) & """>" & text & "</a>"
            writer.Write("<li>" & text & ExtraHTML)
            If Controls.Count > 0 Then
                writer.Write("<ul>")
                RenderChildren(writer)
                writer.Write("</ul>")
            End If
            writer.Write("</li>")
        End Sub
    End Class

    ''' <summary>An outline: at PreRender the page gets its data, then adds the items (GetData).</summary>
    <ParseChildren(False)>
    Partial Public Class OutlineView
        Inherits ExactControl

        Public Event GetData As EventHandler

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If Visible Then RaiseEvent GetData(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<ul id=""" & ClientID & """ class=""OutlineView"">")
            RenderChildren(writer)
            writer.Write("</ul>")
        End Sub
    End Class

    Partial Public Class TreeViewNode
        Public Sub New(key As String, caption As String, image As ImageIndex)
            Me.Key = key
            Me.Caption = caption
        End Sub

        Public Property Key As String
        Public Property Caption As String
        Public Property HRef As String
        Public Property Collapsed As Boolean
        Public ReadOnly Property TreeNodes As New List(Of TreeViewNode)

        Friend Function Html() As String
            Dim text = If(String.IsNullOrEmpty(HRef), Caption, "<a href=""" & HttpUtility.HtmlAttributeEncode(HRef) & """>" & Caption & "</a>")
            Return "<li>" & text & If(TreeNodes.Count = 0, "", "<ul>" & String.Concat(TreeNodes.Select(Function(n) n.Html())) & "</ul>") & "</li>"
        End Function
    End Class

    ''' <summary>A tree of links: at PreRender the page adds its nodes (Query).</summary>
    Partial Public Class TreeView
        Inherits ExactControl

        Public Event Query As EventHandler
        Public ReadOnly Property TreeNodes As New List(Of TreeViewNode)

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If Visible Then RaiseEvent Query(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<ul id=""" & ClientID & """ class=""TreeView"">" & String.Concat(TreeNodes.Select(Function(n) n.Html())) & "</ul>")
        End Sub
    End Class

    ''' <summary>Tags of a document: the tags offered, those chosen at start, and the names posted (comma separated).</summary>
    Partial Public Class TaggingControl
        Inherits ExactControl

        Public Enum TaggingModes
        [ReadOnly]
            ReadWrite
        End Enum

        Public Enum ViewModes
            All
        End Enum

        Partial Public Class Tag
            Public Property ID As Object
            Public Property Name As String
            Public Property UsageCount As Integer
            Public Property RemoveRights As Boolean
        End Class

        Public Property TaggingMode As TaggingModes
        Public Property ViewMode As ViewModes
        Public Property MaxTags As Integer
        Public Property SaveTags As Boolean
        Public Property EditCorporateTags As Boolean
        Public ReadOnly Property PersonalTagsList As New List(Of Tag)
        Public ReadOnly Property PopularTagsList As New List(Of Tag)
        Public ReadOnly Property InitialSelectedTags As New List(Of Tag)

        Public ReadOnly Property SelectedTagNames As String
            Get
                Dim posted = If(Page.IsPostBack, Page.Request.Form(UniqueID), Nothing)
                Return If(posted, String.Join(",", InitialSelectedTags.Select(Function(t) t.Name)))
            End Get
        End Property

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<input type=""text"" id=""" & ClientID & """ name=""" & UniqueID & """ value=""" & Enc(SelectedTagNames) & """" & If(TaggingMode = TaggingModes.ReadOnly, " readonly", "") & "/>")
        End Sub
    End Class

    ''' <summary>A menu page: links (MenuItem) under headings (MenuSeparator).</summary>
    <ParseChildren(False)>
    Partial Public Class MenuPage
        Inherits ContainerControl
    End Class

    Partial Public Class MenuItem
        Inherits ExactControl

        Public Property HRef As String

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div class=""MenuItem""><a id=""" & ClientID & """ href=""" & Enc(HRef) & """>" & Enc(FullCaption()) & "</a></div>")
        End Sub
    End Class

    Partial Public Class MenuSeparator
        Inherits ExactControl

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<h3 id=""" & ClientID & """ class=""MenuSeparator"">" & Enc(FullCaption()) & "</h3>")
        End Sub
    End Class

    ''' <summary>A column of a search's result list: its caption and the query column(s) it shows.</summary>
    Partial Public Class SearchColumn
        Inherits ListViewColumn

        Public Property ColumnName As String
        Public ReadOnly Property ColumnCount As Integer
            Get
                Return If(ColumnName, "").Split(","c).Length
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A host search: criteria, then the results (Action = Result once the criteria were posted);
    ''' Columns are its result columns by ID.
    ''' </summary>
    Partial Public Class Search
        Public ReadOnly Property Action As SearchAction
            Get
                Return If(Page.IsPostBack, SearchAction.Result, SearchAction.Criteria)
            End Get
        End Property

        Public ReadOnly Property Columns As Dictionary(Of String, SearchColumn)
            Get
                Dim result As New Dictionary(Of String, SearchColumn)
                For Each c In Descendants(Me)
                    result(c.ID) = c
                Next
                Return result
            End Get
        End Property

        Private Shared Iterator Function Descendants(root As Control) As IEnumerable(Of SearchColumn)
            For Each c As Control In root.Controls
                If TypeOf c Is SearchColumn Then Yield CType(c, SearchColumn)
                For Each d In Descendants(c)
                    Yield d
                Next
            Next
        End Function
    End Class

    Partial Public Class RadioButtonList
        Public ReadOnly Property ListItem(index As Integer) As ListItem
            Get
                Return ListItems(index)
            End Get
        End Property
    End Class

End Namespace
