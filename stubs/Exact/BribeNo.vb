' Stand-in for the host ERP's SDK members that BribeNo (019) calls: image links in lists, choices
' matched by value (GUIDs in any form), browse fields, the card monitor, the dashboard's web parts
' (their properties kept per web part in the settings store), and SQL Server's comparison of
' uniqueidentifier values.
Imports System.Web
Imports System.Web.UI
Imports Exact.Core
Imports Exact.Data
Imports Mono.Data.Sqlite

Namespace Exact.Web.UI.Controls

    Partial Public Class ListView
        Public Sub RowCellImageRef(image As String, url As String, Optional target As String = "", Optional attributes As String = "", Optional tooltip As String = "")
            RowCell("<a href=""" & Enc(url) & """" & If(String.IsNullOrEmpty(target), "", " target=""" & target & """") & " " & attributes & "><img src=""images/" & Enc(image) & """ alt=""" & Enc(image) & """/></a>", "", False)
        End Sub
    End Class

    Partial Public MustInherit Class ListControlBase
        ''' <summary>A value matches an item by its text; a GUID whatever its text form ("{...}", case).</summary>
        Friend Shared Function SameValue(a As Object, b As Object) As Boolean
            Dim x = Convert.ToString(a), y = Convert.ToString(b)
            Dim g1, g2 As Guid
            If Guid.TryParse(x, g1) AndAlso Guid.TryParse(y, g2) Then Return g1 = g2
            Return String.Equals(x, y, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' A browse: a choice among the rows of its ListValues SQL (value, caption); with Multiple, a
    ''' choice of several, kept as their comma-separated values (StorageValue).
    ''' </summary>
    Partial Public Class BrowseField
        Inherits ListControlBase

        Public Property ListValues As String
        Public Property Multiple As Boolean

        Public ReadOnly Property StorageValue As String
            Get
                If Value Is Nothing Then Return Nothing
                If TypeOf Value Is Array Then Return String.Join(",", CType(Value, Array).Cast(Of Object))
                Return Value.ToString()
            End Get
        End Property

        Protected Overrides Sub LoadPosted()
            Dim values = Page.Request.Form.GetValues(UniqueID)
            If values Is Nothing OrElse values.Length = 0 OrElse (values.Length = 1 AndAlso values(0) = "") Then
                Value = Nothing
            ElseIf Multiple Then
                Value = values.Cast(Of Object).ToArray()
            Else
                Value = values(0)
            End If
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            ListItems.Clear()
            Dim rows = If(String.IsNullOrEmpty(ListValues), Nothing, CType(Page, Exact.Web.UI.Page.Base).Environment.Connection.QueryUnsecure(ListValues, Nothing, EDLQueryOptions.Rows))
            If rows IsNot Nothing Then
                For i = 0 To UBound(rows)
                    ListItems.Add(New ListItem(rows(i, 0), CStr(rows(i, 1))))
                Next
            End If
            writer.Write("<select" & InputAttributes() & If(Multiple, " multiple", "") & ">" & If(Multiple, "", "<option value=""""></option>"))
            For Each item In ListItems
                writer.Write("<option value=""" & Enc(item.Value) & """" & If(Selected(item), " selected", "") & ">" & Enc(item.Caption) & "</option>")
            Next
            writer.Write("</select>")
        End Sub
    End Class

    ''' <summary>A monitor: a grid of items, each an image and a caption linking to HRef.</summary>
    Partial Public Class CardMonitor
        Inherits ExactControl

        Public Enum ControlStyles
            Standard
            Free
        End Enum

        Public Property ShowHeader As Boolean = True
        Public Shadows Property ControlStyle As ControlStyles

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """ class=""CardGridMonitor" & If(ControlStyle = ControlStyles.Free, " Free", "") & """>")
            If ShowHeader Then writer.Write("<h3>" & Enc(FullCaption()) & "</h3>")
            RenderChildren(writer)
            writer.Write("</div>")
        End Sub
    End Class

    Partial Public Class CardMonitorItem
        Inherits ExactControl

        Public Property StandardImage As Exact.Web.Standard.MonitorImage
        Public Property HRef As String

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """ class=""GridMonitorItemInfo""><a href=""" & Enc(HRef) & """ title=""" & Enc(Caption) & """><img src=""images/" & StandardImage.ToString().ToLowerInvariant() & ".svg"" style=""border:0;""/><span>" & Enc(FullCaption()) & "</span></a></div>")
        End Sub
    End Class

End Namespace

Namespace Exact.Web.Standard

    Public Enum MonitorImage
        Chart_line
        Ambulance
    End Enum

End Namespace

Namespace Exact.Web.UI.Controls.WebParts

    ''' <summary>
    ''' A dashboard web part (a user control). Its property fields (inside WebPartProperties) keep
    ''' their values per web part: the dashboard posts them with "SaveWebPart" set to the web part's
    ''' ID, and they are stored in the settings store; otherwise they are read from it at Load.
    ''' </summary>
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

        Protected Overrides Sub OnLoad(e As EventArgs)
            Dim saving = Page.IsPostBack AndAlso Page.Request.Form("SaveWebPart") = ID
            For Each field In PropertyFields(Me)
                Dim name = "WebPart." & ID & "." & field.ID
                If saving Then
                    env.Setting(SettingType.User, name) = If(field.Value Is Nothing, Nothing, field.Value.ToString())
                ElseIf Not Page.IsPostBack OrElse Page.Request.Form("SaveWebPart") <> ID Then
                    field.Value = env.Setting(SettingType.User, name)
                End If
            Next
            MyBase.OnLoad(e)
        End Sub

        Private Shared Function PropertyFields(root As Control) As IEnumerable(Of BaseValidatedControl)
            Dim result As New List(Of BaseValidatedControl)
            For Each c As Control In root.Controls
                If TypeOf c Is WebPartProperties Then
                    result.AddRange(AllFields(c))
                Else
                    result.AddRange(PropertyFields(c))
                End If
            Next
            Return result
        End Function

        Private Shared Function AllFields(root As Control) As IEnumerable(Of BaseValidatedControl)
            Dim result As New List(Of BaseValidatedControl)
            For Each c As Control In root.Controls
                If TypeOf c Is BaseValidatedControl Then result.Add(CType(c, BaseValidatedControl))
                result.AddRange(AllFields(c))
            Next
            Return result
        End Function
    End Class

    ''' <summary>The property fields of a web part, shown with a save button.</summary>
    Partial Public Class WebPartProperties
        Inherits ExactControl

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim part = NamingContainer
            writer.Write("<fieldset id=""" & ClientID & """ class=""WebPartProperties"">")
            RenderChildren(writer)
            writer.Write("<button type=""button"" onclick=""SysSet('SaveWebPart','" & part.ID & "');SysSubmit()"">Save</button></fieldset>")
        End Sub
    End Class

    Partial Public Class WebPartProperty
        Inherits CardField
    End Class

End Namespace

Namespace Exact.Data

    ''' <summary>
    ''' SQL Server compares uniqueidentifier values as GUIDs, whatever their text form ("{...}",
    ''' upper or lower case); uniqueidentifier columns use this collation.
    ''' </summary>
    <SqliteFunction(Name:="guid", FuncType:=FunctionType.Collation)>
    Partial Public Class GuidCollation
        Inherits SqliteFunction

        Public Overrides Function Compare(x As String, y As String) As Integer
            Return String.Compare(x.Trim("{"c, "}"c), y.Trim("{"c, "}"c), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
