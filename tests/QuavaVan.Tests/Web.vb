Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>The pages' forms as a browser posts them.</summary>
Friend Module Web
    Friend Const RequestPage As String = "{6f0b3c52-1d4e-4c1a-9a43-1b5e0d7c2a02}"
    Friend Const EmployeePage As String = "{6f0b3c52-1d4e-4c1a-9a43-1b5e0d7c2a01}"

    ''' <summary>Saves a new rule with the card: an active message on saving a request, unless the pairs say otherwise.</summary>
    Friend Sub NewRule(web As HostSession, ParamArray pairs As String())
        Dim form = Fields("BCAction", "Save", "PageID", RequestPage, "Action", "M", "MessageTiming", "S", "MessageType", "E", "MessageFormat", "T", "Connection", "Synergy", "SortOrder", "0", "Active", "1")
        For Each kv In Fields(pairs)
            form(kv.Key) = kv.Value
        Next
        web.Get("QuavaVanVerification.aspx?BCAction=0")
        web.Post(form)
    End Sub

    ''' <summary>Saves a request (a meeting, whose card shows its description) on the host's request page.</summary>
    Friend Sub SaveRequest(web As HostSession, description As String, Optional id As Object = Nothing)
        web.Get(If(id Is Nothing, "WflRequest.aspx?BCAction=0&Type=101", "WflRequest.aspx?BCAction=1&ID=" & CStr(id)))
        ' The page's fields as the browser posts them, with the request's own values.
        Dim form = Regex.Matches(web.Html, "<input type=""(?:text|hidden)"" id=""(\w+)"" name=""\w+"" value=""([^""]*)""").Cast(Of Match).ToDictionary(Function(m) m.Groups(1).Value, Function(m) HttpUtility.HtmlDecode(m.Groups(2).Value))
        For Each kv In Fields("BCAction", "Save", "Description", description, "EmployeeID", "2")
            form(kv.Key) = kv.Value
        Next
        web.Post(form)
    End Sub

    ''' <summary>
    ''' Runs the SQL script that the settings page shows through the SQL Server stand-in, batch by batch
    ''' at its GO lines as a client tool does; the first column of each result set.
    ''' </summary>
    Friend Function RunSettingsScript(web As HostSession) As List(Of String)
        web.Get("QuavaVanSettings.ascx")
        Dim script = HttpUtility.HtmlDecode(Regex.Match(web.Html, "<textarea[^>]*>(.*?)</textarea>", RegexOptions.Singleline).Groups(1).Value)
        Dim server = SqlServer.TdsServer.Start(0)
        Dim results As New List(Of String)
        Try
            Using cn As New System.Data.SqlClient.SqlConnection("Server=127.0.0.1," & server.Port & ";Database=host;User Id=sa;Password=x;")
                cn.Open()
                For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Where(Function(b) b.Trim() <> "")
                    Using r = New System.Data.SqlClient.SqlCommand(batch, cn).ExecuteReader()
                        Do
                            Dim rows As New List(Of String)
                            Do While r.Read()
                                rows.Add(CStr(r(0)))
                            Loop
                            If r.FieldCount > 0 Then results.Add(String.Join(" ", rows))
                        Loop While r.NextResult()
                    End Using
                Next
            End Using
        Finally
            server.Stop()
        End Try
        Return results
    End Function

    Friend Function Query(sql As String) As Object()
        Return CType(New Exact.Core.Environment().Connection.QueryUnsecure(sql, Nothing, Exact.Data.EDLQueryOptions.FirstColumn), Object())
    End Function

    Friend Function Values(html As String, pattern As String) As List(Of String)
        Return Regex.Matches(html, pattern).Cast(Of Match).Select(Function(m) HttpUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    ''' <summary>Posts the last page's hidden fields and the pairs, whose names may repeat (check boxes of a list).</summary>
    Friend Sub PostRepeated(web As HostSession, ParamArray pairs As String())
        Dim names = pairs.Where(Function(x, i) i Mod 2 = 0).ToList()
        Dim body As New List(Of String)
        For Each m As Match In Regex.Matches(web.Html, "<input type=""hidden"" name=""([^""]+)""(?: id=""[^""]*"")? value=""([^""]*)""")
            If Not names.Contains(m.Groups(1).Value) Then body.Add(HttpUtility.UrlEncode(m.Groups(1).Value) & "=" & HttpUtility.UrlEncode(HttpUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        For i = 0 To pairs.Length - 1 Step 2
            body.Add(HttpUtility.UrlEncode(pairs(i)) & "=" & HttpUtility.UrlEncode(pairs(i + 1)))
        Next
        Dim page = CStr(GetType(HostSession).GetField("lastPage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(web))
        GetType(HostSession).GetMethod("Send", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(web, New Object() {"POST", page, "application/x-www-form-urlencoded", Text.Encoding.UTF8.GetBytes(String.Join("&", body))})
    End Sub
End Module
