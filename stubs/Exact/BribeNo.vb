' Stand-in for the host ERP's SDK members that BribeNo (019) calls: the card monitor, and SQL Server's comparison of uniqueidentifier values.
Imports System.Web.UI
Imports Mono.Data.Sqlite

Namespace Exact.Web.UI.Controls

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
