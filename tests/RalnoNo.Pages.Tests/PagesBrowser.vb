' Test helper: a browser on the host program's web application (out/web, as built), run in the test
' process on a fresh database. A post sends what a browser sends from the last page's form: its
' inputs, the checked boxes, the selected options and the text areas, with the given fields
' replacing theirs. Downloads keep their bytes and headers.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class PagesBrowser
    Private Shared app As Host.WebHost
    Private cookie As String = ""

    ''' <summary>The page last shown, relative to /docs/, with its query string.</summary>
    Public Property Url As String = ""
    Public Property Status As Integer
    Public Property Html As String = ""
    Public Property Body As Byte() = {}
    Public Property Headers As String()() = {}

    Public Sub New()
        HostSession.FreshDatabase()
        If app Is Nothing Then app = CType(System.Web.Hosting.ApplicationHost.CreateApplicationHost(GetType(Host.WebHost), "/", HostSession.WebRoot), Host.WebHost)
    End Sub

    Public Function [Get](page As String) As String
        Return Send("GET", page, Nothing, Nothing)
    End Function

    ''' <summary>The fields a browser posts from the last page's form.</summary>
    Public Function FormFields() As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim attr = Function(a As String, name As String) As String
                       Dim m = Regex.Match(a, "\s" & name & "=""([^""]*)""")
                       Return If(m.Success, HttpUtility.HtmlDecode(m.Groups(1).Value), Nothing)
                   End Function
        For Each m As Match In Regex.Matches(Html, "<input([^>]*)/?>")
            Dim a = m.Groups(1).Value
            Dim name = attr(a, "name")
            If name Is Nothing Then Continue For
            Dim type = If(attr(a, "type"), "text")
            If type = "file" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(a, "\schecked\b") Then Continue For
            result.Add(New KeyValuePair(Of String, String)(name, If(attr(a, "value"), "")))
        Next
        For Each m As Match In Regex.Matches(Html, "<select([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim name = attr(m.Groups(1).Value, "name")
            If name Is Nothing Then Continue For
            Dim selected = Regex.Match(m.Groups(2).Value, "<option value=""([^""]*)""[^>]* selected")
            result.Add(New KeyValuePair(Of String, String)(name, If(selected.Success, HttpUtility.HtmlDecode(selected.Groups(1).Value), "")))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            Dim name = attr(m.Groups(1).Value, "name")
            If name IsNot Nothing Then result.Add(New KeyValuePair(Of String, String)(name, HttpUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        Return result
    End Function

    ''' <summary>The value the form holds for a field (Nothing when it sends none).</summary>
    Public Function Field(name As String) As String
        Return FormFields().Where(Function(kv) kv.Key = name).Select(Function(kv) kv.Value).FirstOrDefault()
    End Function

    ''' <summary>Posts the form with name/value pairs replacing its fields; a name given twice sends both values.</summary>
    Public Function Post(ParamArray pairs As String()) As String
        Return Send("POST", Url, "application/x-www-form-urlencoded", Encoding.UTF8.GetBytes(String.Join("&", Merged(pairs).Select(Function(kv) HttpUtility.UrlEncode(kv.Key) & "=" & HttpUtility.UrlEncode(kv.Value)))))
    End Function

    ''' <summary>Posts the form as multipart, with a file in the given field.</summary>
    Public Function PostFile(fileField As String, fileName As String, content As Byte(), ParamArray pairs As String()) As String
        Dim boundary = Guid.NewGuid().ToString("N")
        Dim ms As New MemoryStream()
        Dim write = Sub(s As String) ms.Write(Encoding.UTF8.GetBytes(s), 0, Encoding.UTF8.GetByteCount(s))
        For Each kv In Merged(pairs)
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & kv.Key & """" & vbCrLf & vbCrLf & kv.Value & vbCrLf)
        Next
        write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        ms.Write(content, 0, content.Length)
        write(vbCrLf & "--" & boundary & "--" & vbCrLf)
        Return Send("POST", Url, "multipart/form-data; boundary=" & boundary, ms.ToArray())
    End Function

    Private Function Merged(pairs As String()) As List(Of KeyValuePair(Of String, String))
        Dim given As New List(Of KeyValuePair(Of String, String))
        For i = 0 To pairs.Length - 1 Step 2
            ' A list's check box is named by its column's ID, as its list names it (List$cCheck).
            Dim full = Regex.Match(Html, "name=""([^""]*\$" & Regex.Escape(pairs(i)) & ")""")
            given.Add(New KeyValuePair(Of String, String)(If(Html.Contains("name=""" & pairs(i) & """") OrElse Not full.Success, pairs(i), full.Groups(1).Value), pairs(i + 1)))
        Next
        Dim names = New HashSet(Of String)(given.Select(Function(kv) kv.Key))
        Return FormFields().Where(Function(kv) Not names.Contains(kv.Key)).Concat(given).ToList()
    End Function

    Private Function Send(verb As String, page As String, contentType As String, data As Byte()) As String
        Dim parts = page.Split({"?"c}, 2)
        Dim hs As New List(Of String())
        If cookie <> "" Then hs.Add({"Cookie", cookie})
        If contentType IsNot Nothing Then
            hs.Add({"Content-Type", contentType})
            hs.Add({"Content-Length", data.Length.ToString()})
        End If
        Dim r = app.Process(verb, "/docs/" & parts(0), If(parts.Length > 1, parts(1), ""), hs.ToArray(), If(data, New Byte() {}))
        For Each h In r.Headers.Where(Function(x) x(0).Equals("Set-Cookie", StringComparison.OrdinalIgnoreCase))
            cookie = h(1).Split(";"c)(0)
        Next
        Dim location = r.Headers.FirstOrDefault(Function(x) x(0).Equals("Location", StringComparison.OrdinalIgnoreCase))
        If (r.Status = 301 OrElse r.Status = 302) AndAlso location IsNot Nothing Then
            Dim target = location(1)
            Dim docs = target.IndexOf("/docs/", StringComparison.OrdinalIgnoreCase)
            If docs >= 0 Then target = target.Substring(docs + 6)
            Return [Get](target)
        End If
        Url = page
        Status = r.Status
        Headers = r.Headers.ToArray()
        Body = r.Body
        Html = Encoding.UTF8.GetString(r.Body)
        Return Html
    End Function

    Public Function Header(name As String) As String
        Return Headers.Where(Function(x) x(0).Equals(name, StringComparison.OrdinalIgnoreCase)).Select(Function(x) x(1)).FirstOrDefault()
    End Function

    ''' <summary>The messages of the page's message controls, without the licence's demo notice.</summary>
    Public Function Messages() As List(Of String)
        Dim all = Regex.Matches(Html, "class=""BCErrorMessages[^""]*"">(.*?)</div></div>", RegexOptions.Singleline).Cast(Of Match).SelectMany(Function(m) Regex.Matches(m.Groups(1).Value & "</div>", "<div>(.*?)</div>", RegexOptions.Singleline).Cast(Of Match).Select(Function(x) HttpUtility.HtmlDecode(x.Groups(1).Value))).ToList()
        Return all.Where(Function(x) Not (x = "Demo license" OrElse x = "No valid license installed." OrElse x.StartsWith("Please contact SymeNix"))).ToList()
    End Function

    ''' <summary>The words of the body rows of a list (a table by its ID).</summary>
    Public Function Table(id As String) As String
        Dim m = Regex.Match(Html, "<table id=""" & id & """.*?<tbody>(.*?)</tbody>", RegexOptions.Singleline)
        If Not m.Success Then Return Nothing
        Return Regex.Replace(HttpUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value, "<[^>]+>", " ")), "\s+", " ").Trim()
    End Function

    ''' <summary>The links of the page (decoded) that start with a page name: in href, location.href or a popup call.</summary>
    Public Function Links(pageName As String) As List(Of String)
        Dim decoded = HttpUtility.HtmlDecode(Html)
        Return Regex.Matches(decoded, "(?<=['""])" & Regex.Escape(pageName) & "[^'""]*").Cast(Of Match).Select(Function(m) m.Value).Distinct().ToList()
    End Function

    ''' <summary>The ID in the current page's query string, else the key of the record it shows (a popup that closes after its save).</summary>
    Public ReadOnly Property ID As String
        Get
            Dim m = Regex.Match(Url, "[?&]ID=([0-9a-fA-F-]{36})")
            Return If(m.Success, m.Groups(1).Value, Field("BCKey"))
        End Get
    End Property

    ''' <summary>The IDs of the buttons on the page.</summary>
    Public Function Buttons() As List(Of String)
        Return Regex.Matches(Html, "<(?:button|a)[^>]*\sid=""(btn\w+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>A .docx whose one paragraph is a text and then a merge field.</summary>
    Public Shared Function Letter(text As String, fieldName As String) As Byte()
        Dim ms As New MemoryStream()
        Using d = WordprocessingDocument.Create(ms, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            d.AddMainDocumentPart().Document = New W.Document(New W.Body(
                New W.Paragraph(New W.Run(New W.Text(text) With {.Space = DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve}),
                                New W.SimpleField(New W.Run(New W.Text("«" & fieldName & "»"))) With {.Instruction = " MERGEFIELD " & fieldName & " \* MERGEFORMAT "}),
                New W.SectionProperties()))
        End Using
        Return ms.ToArray()
    End Function

    ''' <summary>The text of a .docx body.</summary>
    Public Shared Function DocxText(bytes As Byte()) As String
        Using d = WordprocessingDocument.Open(New MemoryStream(bytes), False)
            Return d.MainDocumentPart.Document.Body.InnerText
        End Using
    End Function
End Class
