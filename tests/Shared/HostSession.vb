' Test helper: the host program's web application (out/web, as built) run in the test process
' through the host's own WebHost, on a fresh database; a session keeps its cookie and the hidden
' fields of the last page, as a browser does.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

' The tests share one process-wide database setting, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Class HostSession
    Private Shared app As Host.WebHost
    Private cookie As String = ""
    Private lastPage As String = ""

    Public Shared ReadOnly Property RepoRoot As String
        Get
            Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            Do Until File.Exists(Path.Combine(d.FullName, "Enterprise.sln"))
                d = d.Parent
            Loop
            Return d.FullName
        End Get
    End Property

    Public Shared ReadOnly Property WebRoot As String
        Get
            Return Path.Combine(RepoRoot, "out", "web")
        End Get
    End Property

    ''' <summary>Points the host at a new, empty database file (made from the schemas at first use).</summary>
    Public Shared Sub FreshDatabase()
        System.Environment.SetEnvironmentVariable("HOST_WEBROOT", WebRoot)
        System.Environment.SetEnvironmentVariable("HOST_DB", Path.Combine(Path.GetTempPath(), "hosttest-" & Guid.NewGuid().ToString("N") & ".db"))
    End Sub

    Public Sub New()
        If app Is Nothing Then app = CType(System.Web.Hosting.ApplicationHost.CreateApplicationHost(GetType(Host.WebHost), "/", WebRoot), Host.WebHost)
    End Sub

    Public Property Status As Integer
    Public Property Html As String = ""

    Public Function [Get](page As String) As String
        Return Send("GET", page, Nothing, Nothing)
    End Function

    ''' <summary>Posts the hidden fields of the last page with the given fields, to that page.</summary>
    Public Function Post(fields As IDictionary(Of String, String), Optional fileField As String = Nothing, Optional fileContent As Byte() = Nothing, Optional fileName As String = "upload.bin") As String
        Dim data As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)""(?: id=""[^""]*"")? value=""([^""]*)""")
            data(m.Groups(1).Value) = HttpUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each kv In fields
            data(kv.Key) = kv.Value
        Next
        If fileField Is Nothing Then
            Dim body = String.Join("&", data.Select(Function(kv) HttpUtility.UrlEncode(kv.Key) & "=" & HttpUtility.UrlEncode(kv.Value)))
            Return Send("POST", lastPage, "application/x-www-form-urlencoded", Encoding.UTF8.GetBytes(body))
        End If
        Dim boundary = Guid.NewGuid().ToString("N")
        Dim ms As New MemoryStream()
        Dim write = Sub(s As String) ms.Write(Encoding.UTF8.GetBytes(s), 0, Encoding.UTF8.GetByteCount(s))
        For Each kv In data
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & kv.Key & """" & vbCrLf & vbCrLf & kv.Value & vbCrLf)
        Next
        write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        ms.Write(fileContent, 0, fileContent.Length)
        write(vbCrLf & "--" & boundary & "--" & vbCrLf)
        Return Send("POST", lastPage, "multipart/form-data; boundary=" & boundary, ms.ToArray())
    End Function

    Private Function Send(verb As String, page As String, contentType As String, body As Byte()) As String
        Dim parts = page.Split({"?"c}, 2)
        Dim headers As New List(Of String())
        If cookie <> "" Then headers.Add({"Cookie", cookie})
        If contentType IsNot Nothing Then
            headers.Add({"Content-Type", contentType})
            headers.Add({"Content-Length", body.Length.ToString()})
        End If
        Dim r = app.Process(verb, "/docs/" & parts(0), If(parts.Length > 1, parts(1), ""), headers.ToArray(), If(body, New Byte() {}))
        For Each h In r.Headers.Where(Function(x) x(0).Equals("Set-Cookie", StringComparison.OrdinalIgnoreCase))
            cookie = h(1).Split(";"c)(0)
        Next
        Status = r.Status
        Dim location = r.Headers.FirstOrDefault(Function(x) x(0).Equals("Location", StringComparison.OrdinalIgnoreCase))
        If (r.Status = 301 OrElse r.Status = 302) AndAlso location IsNot Nothing Then
            Return [Get](location(1).Substring(location(1).LastIndexOf("/"c) + 1))
        End If
        lastPage = page
        Html = Encoding.UTF8.GetString(r.Body)
        Return Html
    End Function

    ''' <summary>The messages that the page's BCErrorMessages controls show.</summary>
    Public Function Messages() As List(Of String)
        Return Regex.Matches(Html, "class=""BCErrorMessages[^""]*"">(.*?)</div></div>").Cast(Of Match).SelectMany(Function(m) Regex.Matches(m.Groups(1).Value & "</div>", "<div>(.*?)</div>").Cast(Of Match).Select(Function(x) HttpUtility.HtmlDecode(x.Groups(1).Value))).ToList()
    End Function
End Class

''' <summary>A form's fields from name, value pairs, as the tests post them.</summary>
Public Module Forms
    Public Function Fields(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function
End Module
