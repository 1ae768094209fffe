Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Xunit

''' <summary>SelvoRio's pages and extensions, run by the host on a fresh database, unlicensed.</summary>
Public Class SelvoRioPagesTests
    Private ReadOnly web As HostSession
    Private Const PeopleSql As String = "select res_id as HID, fullname as Name, blocked, res_id * 1.5 as Amount from humres order by res_id"

    Public Sub New()
        HostSession.FreshDatabase()
        web = New HostSession()
        web.Get("SelvoRioettings.aspx")
        web.Post(Fields("Action", "1"))
        web.Post(Fields("Action", "2", "RequestType", "9300"))
    End Sub

    Private Shared Function Fields(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>A list definition saved on the host's request card; its ID.</summary>
    Private Function NewList(description As String, sql As String, ParamArray more As String()) As String
        web.Get("WflRequest.aspx?BCAction=0&Type=9300")
        Dim f = Fields("BCAction", "Save", "Type", "9300", "Description", description, "RequestComments", sql, "FreeTextField_03", "Synergy", "FreeIntField_01", "1")
        For Each kv In Fields(more)
            f(kv.Key) = kv.Value
        Next
        web.Post(f)
        Return Regex.Match(web.Html, "name=""RequestID"" value=""([^""]+)""").Groups(1).Value
    End Function

    Private Function Rows() As List(Of String)
        Dim body = Regex.Match(web.Html, "<table id=""List"" class=""ListView"">.*?<tbody>(.*?)</tbody>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(body, "<tr>(.*?)</tr>").Cast(Of Match).Select(Function(m) HttpUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value, "<[^>]+>", "|"))).ToList()
    End Function

    <Fact>
    Public Sub AListRunsUnlicensedWithItsDemoRowsAndGivesAllRowsAsJsonAndExcel()
        Dim id = NewList("People", PeopleSql)
        web.Get("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(id))
        Dim shown = Rows()
        Assert.Equal(5, shown.Count)
        Assert.Contains("Ann Example", shown(1))
        Assert.Contains("Total number of records: 3", shown(3))
        Assert.Contains("Demo license", web.Messages())

        Dim json = web.Get("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(id) & "&json=1")
        Assert.Equal("[{""HID"":1,""Name"":""Administrator"",""blocked"":false,""Amount"":1.5},{""HID"":2,""Name"":""Ann Example"",""blocked"":false,""Amount"":3},{""HID"":3,""Name"":""Bob Blocked"",""blocked"":true,""Amount"":4.5}]", json)

        Dim request = WebRequestBytes("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(id) & "&Excel=1")
        Using doc = SpreadsheetDocument.Open(New MemoryStream(request), False)
            Dim sheet = doc.WorkbookPart.WorksheetParts.First().Worksheet
            Dim texts = sheet.Descendants(Of Cell)().Select(Function(c) If(c.InlineString IsNot Nothing, c.InlineString.InnerText, c.CellValue?.Text)).ToList()
            Assert.Contains("Bob Blocked", texts)
            Assert.Contains("Amount", texts)
            Assert.Contains("4.5", texts)
        End Using
    End Sub

    Private Function WebRequestBytes(page As String) As Byte()
        Dim app = CType(GetType(HostSession).GetField("app", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Host.WebHost)
        Dim parts = page.Split({"?"c}, 2)
        Return app.Process("GET", "/docs/" & parts(0), parts(1), New String()() {}, New Byte() {}).Body
    End Function
End Class
