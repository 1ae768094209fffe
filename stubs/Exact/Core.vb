' Stand-in for the host ERP's Exact.Core: the environment of a request or a job (user, settings,
' terms, connection), URLs, scheduled-job and menu-security bases. Plain behaviour only.
Imports System.Web
Imports Exact.Data

Namespace Exact.Core

    Public Enum SettingType
        [Global]
        Org
        Custom
        Company
        User
        System
        Universal
        General
        GeneralSetting
        Synergy
        _Local
        Company_Setting
        Sub_Level
        Administration
        AdministrationVal
        Absences
        Person
        [Public]
        R_Module
        Sage
        Standard
        UserChosen
        stSystem
        Session
        Web
        Application
        [Option]
        Settings
        ESpace
        PerCompany
        Solution
        User_Global
        Dossier
        Corporate = 0
        Resource = 2
    End Enum

    Partial Public Class LicenseInfo
        Public Property AccountCode As String = "000001"
        Public Property Name As String = "Host Demo"
        Public Property Number As String = "0000-0000"
    End Class

    Partial Public Class BackOfficeInfo
        Public Property Connection As EDLConnection
    End Class

    ''' <summary>The signed-in user, the company's settings and the database of one request or job.</summary>
    Partial Public Class Environment
        Public Const AdministratorID As Integer = 1

        Private mConnection As EDLConnection
        Private mTerm As Term

        Public Sub New()
            Dim ctx = HttpContext.Current
            RealResourceID = AdministratorID
            ResourceID = AdministratorID
            If ctx IsNot Nothing AndAlso ctx.Session IsNot Nothing AndAlso ctx.Session("ResourceID") IsNot Nothing Then
                ResourceID = CInt(ctx.Session("ResourceID"))
            End If
            IsAdmin = (ResourceID = AdministratorID)
        End Sub

        Public Property ResourceID As Integer
        Public Property RealResourceID As Integer
        Public ReadOnly Property Delegated As Boolean
            Get
                Return ResourceID <> RealResourceID
            End Get
        End Property
        Public Property IsAdmin As Boolean
        Public ReadOnly Property License As New LicenseInfo
        Public ReadOnly Property ReleaseNumberSoftware As String = "510"

        Public ReadOnly Property Connection As EDLConnection
            Get
                If mConnection Is Nothing Then mConnection = New EDLConnection(Me)
                Return mConnection
            End Get
        End Property

        Public ReadOnly Property Term As Term
            Get
                If mTerm Is Nothing Then mTerm = New Term(Me, "EN", "EN", False)
                Return mTerm
            End Get
        End Property

        Public ReadOnly Property LocalRoot As String
            Get
                Return HostDatabase.WebRoot
            End Get
        End Property

        Public ReadOnly Property BackOffice(division As String) As BackOfficeInfo
            Get
                Return New BackOfficeInfo With {.Connection = Connection}
            End Get
        End Property

        ''' <summary>
        ''' One store keyed by name, whatever the scope; Booleans are kept as 1 and 0. A value comes
        ''' back in the type of the default asked for, when it converts.
        ''' </summary>
        Public Property Setting(type As SettingType, name As String, Optional defaultValue As Object = Nothing) As Object
            Get
                Dim v = Connection.QueryUnsecure("select Value from HostSettings where Name = @P1", name, EDLQueryOptions.SingleValue)
                If v Is Nothing OrElse TypeOf v Is DBNull Then Return defaultValue
                If defaultValue IsNot Nothing AndAlso Not TypeOf defaultValue Is String Then
                    Try
                        Return Convert.ChangeType(v, defaultValue.GetType(), System.Globalization.CultureInfo.InvariantCulture)
                    Catch ex As FormatException
                    End Try
                End If
                Return v
            End Get
            Set(value As Object)
                Connection.ExecUnsecure("delete from HostSettings where Name = @P1", name)
                If value Is Nothing Then Return
                If TypeOf value Is Boolean Then value = If(CBool(value), 1, 0)
                Connection.ExecUnsecure("insert into HostSettings(Name, Value) values (@P1, @P2)", New Object() {name, CStr(value)})
            End Set
        End Property

        ''' <summary>The administrator may use every function; other users none of the guarded ones.</summary>
        Public Function CheckFunction(functionID As Integer) As Boolean
            Return IsAdmin
        End Function

        ''' <summary>The number in a text; Nothing when there is none (an absent value or no number).</summary>
        Public Function ParseNumber(value As Object) As Object
            Dim d As Double
            If value IsNot Nothing AndAlso Double.TryParse(value.ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return Nothing
        End Function

        Public Function FormatDateTime(value As Object, Optional format As Exact.Common.DateTimeFormat = Exact.Common.DateTimeFormat.Date) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Dim d = CDate(value)
            Select Case format
                Case Exact.Common.DateTimeFormat.Time, Exact.Common.DateTimeFormat.DateTime : Return d.ToString("yyyy-MM-dd HH:mm")
                Case Exact.Common.DateTimeFormat.ISODateOnly : Return d.ToString("yyyy-MM-dd")
                Case Exact.Common.DateTimeFormat.DatesWithoutSeconds, Exact.Common.DateTimeFormat.DateAndTime : Return d.ToString("yyyy-MM-dd HH:mm")
                Case Exact.Common.DateTimeFormat.LongTime : Return d.ToString("HH:mm:ss")
                Case Exact.Common.DateTimeFormat.ShortTime : Return d.ToString("HH:mm")
                Case Exact.Common.DateTimeFormat.Oracle_ShortDate : Return d.ToString("dd-MM-yyyy")
                Case Exact.Common.DateTimeFormat.SQLServer_HHNN : Return d.ToString("HH:mm")
                Case Exact.Common.DateTimeFormat.Date_LDML_dd_MMMM_yyyy : Return d.ToString("dd MMMM yyyy")
                Case Else : Return d.ToString("yyyy-MM-dd")
            End Select
        End Function

        Public Sub LogError(context As HttpContext, message As String)
            Console.Error.WriteLine("ERROR: " & message)
        End Sub
    End Class

    ''' <summary>Host terms: a call gives the host's standard term (table HostStandardTerms) in the term's language, else the caller's default.</summary>
    Partial Public Class Term
        Private ReadOnly env As Environment
        Private standard As Dictionary(Of Integer, String)

        Public Sub New(env As Environment, language As String, systemLanguage As String, reserved As Boolean)
            Me.env = env
            Me.Language = language
            Me.SystemLanguage = systemLanguage
        End Sub

        Public ReadOnly Property Language As String
        Public ReadOnly Property SystemLanguage As String

        Public Function [String](termID As Integer, text As String) As String
            If standard Is Nothing Then
                standard = New Dictionary(Of Integer, String)
                Dim rows = If(env Is Nothing, Nothing, env.Connection.QueryUnsecure("select ID, Description from HostStandardTerms where LanguageCode = @P1", {Language}, EDLQueryOptions.Rows))
                For i = 0 To If(rows Is Nothing, -1, UBound(rows))
                    standard(CInt(rows(i, 0))) = CStr(rows(i, 1))
                Next
            End If
            Dim found As String = Nothing
            Return If(standard.TryGetValue(termID, found), found, If(text, ""))
        End Function

        ''' <summary>Joins texts: one starting with ':' follows as ": x", one starting with '-' as " - x".</summary>
        Public Function ConstructTerm(id1 As Integer, text1 As String, Optional id2 As Integer = 0, Optional text2 As String = Nothing, Optional id3 As Integer = 0, Optional text3 As String = Nothing) As String
            Return Join(Join([String](id1, text1), [String](id2, text2)), [String](id3, text3))
        End Function

        Private Shared Function Join(a As String, b As String) As String
            If String.IsNullOrEmpty(b) Then Return a
            If b.StartsWith(":") Then Return a & ": " & b.Substring(1)
            If b.StartsWith("-") Then Return a & " - " & b.Substring(1)
            Return a & " " & b
        End Function

        ''' <summary>The languages of the host's Taal table.</summary>
        Public ReadOnly Property Languages As List(Of Exact.Common.Language)
            Get
                Dim result As New List(Of Exact.Common.Language)
                Dim rows = env.Connection.QueryUnsecure("select taalcode, oms_org, oms_native from Taal order by taalcode", Nothing, EDLQueryOptions.Rows)
                If rows IsNot Nothing Then
                    For i = 0 To UBound(rows)
                        result.Add(New Exact.Common.Language With {.Code = rows(i, 0), .Description = rows(i, 1), .NativeDescription = If(TypeOf rows(i, 2) Is DBNull, Nothing, rows(i, 2))})
                    Next
                End If
                Return result
            End Get
        End Property
    End Class

    ''' <summary>Builds a relative link with query parameters.</summary>
    Partial Public Class UrlCreator
        Private ReadOnly params As New List(Of KeyValuePair(Of String, String))

        Public Sub New(env As Environment)
        End Sub

        Public Property Ref As String

        Public Sub Add(name As String, value As Object)
            If TypeOf value Is [Enum] Then value = Convert.ToInt64(value)
            ' A name added again takes the new value in its place (a link built in a loop).
            Dim item = New KeyValuePair(Of String, String)(name, If(value Is Nothing, "", value.ToString()))
            Dim at = params.FindIndex(Function(p) String.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase))
            If at >= 0 Then params(at) = item Else params.Add(item)
        End Sub

        Public Overrides Function ToString() As String
            If params.Count = 0 Then Return Ref
            Return Ref & If(Ref.Contains("?"), "&", "?") & String.Join("&", params.Select(Function(p) p.Key & "=" & HttpUtility.UrlEncode(p.Value)))
        End Function
    End Class

    ''' <summary>Base of the scheduled jobs: the host's scheduler sets env and conn, then calls OnStartProcess.</summary>
    Partial Public MustInherit Class ProcessBase
        Protected env As Environment
        Protected conn As EDLConnection

        Public Sub Start(environment As Environment)
            env = environment
            conn = environment.Connection
            OnStartProcess()
        End Sub

        Public MustOverride Sub OnStartProcess()
    End Class

    ''' <summary>The host's helpers: human IDs (the numbers by which users know records) and the job's command line.</summary>
    Public Module Tools
        Public Function FormatHumanID(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Return value.ToString().Trim()
        End Function

        ''' <summary>A human ID as typed; dots that group its digits are dropped.</summary>
        Public Function ParseHumanID(value As String) As Integer
            Dim result As Integer
            Integer.TryParse(If(value, "").Trim().Replace(".", ""), result)
            Return result
        End Function

        Public Function ValidateInt(value As String, defaultValue As Object) As Object
            Dim i As Integer
            If Integer.TryParse(value, i) Then Return i
            Return defaultValue
        End Function

        Public Function ValidateBoolean(value As String) As Boolean
            Return value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(value, "on", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function ValidateInt32(value As String) As Integer
            Dim i As Integer
            Integer.TryParse(value, i)
            Return i
        End Function

        ''' <summary>The value of NAME=value (or /NAME=value) in a command line; Nothing when it is absent.</summary>
        Public Function GetCommandLineOption(command As String, name As String) As String
            Dim m = System.Text.RegularExpressions.Regex.Match(If(command, ""), "(?:^|\s)[/-]?" & System.Text.RegularExpressions.Regex.Escape(name) & "[=:](""[^""]*""|\S*)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then Return Nothing
            Return m.Groups(1).Value.Trim(""""c)
        End Function
        ''' <summary>The GUID in a text, written with braces; Nothing when it holds none.</summary>
        Public Function ValidateGuid(value As Object) As String
            Dim g As Guid
            If value Is Nothing OrElse Not Guid.TryParse(value.ToString(), g) Then Return Nothing
            Return g.ToString("B").ToUpperInvariant()
        End Function

        ''' <summary>A text for a single-quoted script string in an HTML script element: backslashes, quotes and line breaks escaped, and no "</" or "<!--" to end or mark the element.</summary>
        Public Function JavaScriptEncode(value As String) As String
            Return If(value, "").Replace("\", "\\").Replace("'", "\'").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace("</", "<\/").Replace("<!--", "<\!--")
        End Function
    End Module

    ''' <summary>A menu entry of the host's top menu.</summary>
    Partial Public Class Application
        Public Property Name As String
    End Class

    ''' <summary>Asked by the host before it shows the menu entry that it guards.</summary>
    Partial Public MustInherit Class MenuSecurityExtension
        Protected env As Environment

        Public Sub New(ByRef e As Environment)
            env = e
        End Sub

        Protected Overridable Function CheckSecurity(app As Application) As Boolean
            Return True
        End Function

        Public Function IsAllowed(app As Application) As Boolean
            Return CheckSecurity(app)
        End Function
    End Class

End Namespace
