' Stand-in for the parts of the host ERP's SDK that RalnoNo's pages (024) and extensions (026)
' call: the page base's settings and navigation, the extensions' init events, the user's licence
' and security, the host's document functions and tags, and encryption of browser clauses.
' Plain behaviour only.
Imports System.Web
Imports Exact.Core
Imports Exact.Data

Namespace Exact.Common

    Public Enum LicensedRoleLevel
        View
        Modify
        Full
    End Enum

    Public Enum SecurityLevelType
        WorkflowAdministrator = 10
    End Enum

    Public Enum UserSecurityKey
        CompanyData = 10
    End Enum

End Namespace

Namespace Exact.Core

    Public Enum SecurityLevels
        View = 10
    End Enum

    Partial Public Class Environment
        ''' <summary>The user's host licence: the administrator has a full one.</summary>
        Public ReadOnly Property UserLicenseType As Exact.Common.UserLicenseType
            Get
                Return If(IsAdmin, Exact.Common.UserLicenseType.Full, Exact.Common.UserLicenseType.Normal)
            End Get
        End Property

        Public ReadOnly Property UserLicenseRole As Exact.Common.LicensedRoleLevel
            Get
                Return If(IsAdmin, Exact.Common.LicensedRoleLevel.Full, Exact.Common.LicensedRoleLevel.View)
            End Get
        End Property

        Public Function CheckFunction(functionID As Integer, division As Object) As Boolean
            Return CheckFunction(functionID)
        End Function
    End Class

    ''' <summary>Encrypts a text for the client (a browser's where clause), with the host's machine key.</summary>
    Partial Public NotInheritable Class Crypt
        Public Shared Function Encrypt(text As String, conn As EDLConnection) As String
            Return System.Web.Security.MachineKey.Encode(System.Text.Encoding.UTF8.GetBytes(If(text, "")), System.Web.Security.MachineKeyProtection.All)
        End Function
    End Class

    Partial Public Class UrlCreator
        Public Sub Clear()
            params.Clear()
        End Sub
    End Class

End Namespace

Namespace Exact.Documents.Common

    Partial Public Class DocFunctionsInc
        ''' <summary>The user's own tags: those on documents the user made.</summary>
        Public Function GetPersonalTags() As List(Of Exact.Web.UI.Controls.TaggingControl.Tag)
            Dim result As New List(Of Exact.Web.UI.Controls.TaggingControl.Tag)
            Dim rows = env.Connection.QueryUnsecure("select t.ID, t.Tag, count(*) from Tags t group by t.ID, t.Tag order by t.Tag", Nothing, EDLQueryOptions.Rows)
            If rows IsNot Nothing Then
                For i = 0 To UBound(rows)
                    result.Add(New Exact.Web.UI.Controls.TaggingControl.Tag With {.ID = rows(i, 0), .Name = CStr(rows(i, 1)), .UsageCount = CInt(rows(i, 2)), .RemoveRights = True})
                Next
            End If
            Return result
        End Function

        Public Sub InsertDocumentAttachment(entityID As Object, entityType As Integer, fileName As String, data As Byte(), reserved1 As String, reserved2 As String)
            InsertDocumentAttachment(entityID, entityType, fileName, data)
        End Sub
    End Class

End Namespace

Namespace Exact.Security.Document

    ''' <summary>The host's document security: which document types the user's licence may use.</summary>
    Partial Public Class DocumentSecurityProvider
        Private ReadOnly env As Environment

        Public Sub New(env As Environment)
            Me.env = env
        End Sub

        ''' <summary>A where clause on BacoDiscussionFixedTypes dt: every type for a full licence.</summary>
        Public ReadOnly Property FilterUserLicenseDocumentType As String
            Get
                Return If(env.UserLicenseType = Exact.Common.UserLicenseType.Full, "1 = 1", "dt.Re_Use = 2")
            End Get
        End Property
    End Class

End Namespace

Namespace Exact.HRM.Tools

    Partial Public Class HRMfunctions
        Public Sub New(env As Environment)
        End Sub
    End Class

End Namespace

Namespace Exact.Web.UI.Page

    Public Enum Client
        InternetExplorer
        Other
    End Enum

    Partial Public Class Base

        ''' <summary>The host's name of the page, such as "CRMSearch.aspx".</summary>
        Public ReadOnly Property AppName As String
            Get
                Return IO.Path.GetFileName(Request.Path)
            End Get
        End Property

        Public Sub DataNotFound()
            Response.Clear()
            Response.StatusCode = 404
            Response.Write("<html><body><h1>Data not found</h1></body></html>")
            Response.End()
        End Sub

        ''' <summary>Shows the host's wait message while a long request runs (nothing to show here).</summary>
        Public Sub WaitMessageStart()
        End Sub

        Public Function ClientIs(client As Client) As Boolean
            Return client = Client.InternetExplorer AndAlso If(Request.UserAgent, "").Contains("Trident")
        End Function
    End Class

End Namespace

Namespace Exact.Data

    Partial Public Class EDLException
        ''' <summary>The database's error number (208: object not found).</summary>
        Public ReadOnly Property DBCode As Integer
            Get
                Return Code
            End Get
        End Property
    End Class

    Partial Public Class QueryBuilder
        Private ReadOnly connection As EDLConnection

        Public Property GroupBy As String

        ''' <summary>Whether a column (with or without its alias) is the key of a table: a look-up by it finds one record.</summary>
        Private Function IsKeyColumn(column As String) As Boolean
            Dim name = column.Substring(column.LastIndexOf("."c) + 1).Trim("["c, "]"c)
            Return connection.QueryUnsecure("select 1 from sqlite_master m join pragma_table_info(m.name) p where m.type = 'table' and p.pk > 0 and p.name = @P1 collate nocase", name, EDLQueryOptions.ExistsCheck) IsNot Nothing
        End Function

        ''' <summary>A text of this builder with its values written in as literals (its SQL and Where, as pages read them).</summary>
        Private Function Inline(text As String) As String
            For Each kv In named.OrderByDescending(Function(x) x.Key.Length)
                text = text.Replace(kv.Key, connection.Literal(kv.Value))
            Next
            Return text
        End Function

        ''' <summary>A condition against a sub-query (in, not in, or a comparison); its values travel as this builder's parameters.</summary>
        Public Sub AppendWhere(column As String, op As Operators, subQuery As QueryBuilder)
            If subQuery Is Nothing Then
                AppendWhere(column, op, CObj(Nothing))
                Return
            End If
            Dim sql = subQuery.ToSql()
            For Each kv In subQuery.Values.OrderByDescending(Function(x) x.Key.Length)
                sql = sql.Replace(kv.Key, AddValue(kv.Value))
            Next
            Select Case op
                Case Operators.In, Operators.InList : wheres.Add(column & " in (" & sql & ")")
                Case Operators.NotIn, Operators.NotInList : wheres.Add(column & " not in (" & sql & ")")
                Case Else : wheres.Add(Compare(column, op, "(" & sql & ")"))
            End Select
        End Sub

        Public Sub AppendWhere(column As String, op As Operators, value1 As Object, value2 As Object, ParamArray more As Object())
            AppendWhere(column, op, CObj({value1, value2}.Concat(more).ToArray()))
        End Sub

        ''' <summary>A condition with the next positional parameter (@P1, @P2, ...).</summary>
        Public Sub AppendWhereParameter(column As String, op As Operators)
            parameterCount += 1
            wheres.Add(Compare(column, op, "@P" & parameterCount))
        End Sub

        ''' <summary>A join whose on-clause also compares a column with a value.</summary>
        Public Sub AppendFrom(join As JoinType, table As String, onClause As String, column As String, value As Object)
            AppendFrom(join, table, onClause & " and " & column & " = " & AddValue(value))
        End Sub
    End Class

    Partial Public MustInherit Class LogicalBuilder
        Public Sub AppendWhere(condition As LogicalBuilder)
            If condition.SQL.Length > 0 Then conditions.Add(condition.SQL)
        End Sub

        Public Sub AppendWhereUnsecure(condition As String)
            conditions.Add("(" & condition & ")")
        End Sub

        Public Sub AppendWhere(column As String, op As Operators, subQuery As QueryBuilder)
            If subQuery Is Nothing Then
                AppendWhere(column, op, CObj(Nothing))
                Return
            End If
            Dim sql = subQuery.ToSql()
            For Each kv In subQuery.Values.OrderByDescending(Function(x) x.Key.Length)
                sql = sql.Replace(kv.Key, conn.Literal(kv.Value))
            Next
            Select Case op
                Case Operators.In, Operators.InList : conditions.Add(column & " in (" & sql & ")")
                Case Operators.NotIn, Operators.NotInList : conditions.Add(column & " not in (" & sql & ")")
                Case Else : conditions.Add(column & " = (" & sql & ")")
            End Select
        End Sub
    End Class

    Partial Public Class DeleteBuilder
        Public Sub AppendWhere(column As String, value As Object)
            Dim name = "@W" & (Values.Count + 1)
            Values(name) = value
            Where = If(String.IsNullOrEmpty(Where), "", Where & " and ") & column & " = " & name
        End Sub

        Public Sub AppendWhere(column As String, op As Operators, value As Object)
            If op = Operators.IsNull OrElse op = Operators.IsNotNull Then
                Where = If(String.IsNullOrEmpty(Where), "", Where & " and ") & column & If(op = Operators.IsNull, " is null", " is not null")
            Else
                AppendWhere(column, value)
            End If
        End Sub
    End Class

End Namespace

Namespace Exact.Core

    Partial Public Class Environment
        ''' <summary>The line break, for pages that reach the environment under the name Environment.</summary>
        Public Shared ReadOnly Property NewLine As String
            Get
                Return System.Environment.NewLine
            End Get
        End Property
    End Class

End Namespace

Namespace Exact.Project

    ''' <summary>
    ''' The host's project search: from the search page's controls it builds the query of the
    ''' projects found (qbMain). The stand-in filters on the project code and the description
    ''' (with its operator), and with "children" also finds the sub-projects of the projects found.
    ''' </summary>
    Partial Public Class ProSearch
        Private ReadOnly env As Exact.Core.Environment
        Private qbMain As QueryBuilder
        Private includeChildren As Boolean

        Public Sub New(env As Exact.Core.Environment)
            Me.env = env
        End Sub

        ''' <summary>Prepares a search that also finds the sub-projects (the host passes all the page's search controls).</summary>
        Public Sub PrepareChildren(ParamArray controls As Object())
            includeChildren = True
        End Sub

        ''' <summary>Runs the search with the page's controls (in the host's order) and shows the projects in the result list.</summary>
        Public Sub OnQuery(ParamArray c As Object())
            BuildQuery(c(3), c(1), c(9), c(7), c(10), c(11), c(12), c(13), c(14), c(15), c(16), c(17), c(18), c(19), c(20), c(21), c(22), c(23), c(24), c(25), c(26), c(27), c(6), c(28), c(29), c(30), c(31), c(32), c(33), c(34), c(35), c(8), c(36), c(37), c(38), c(39), c(40), c(41), c(42), c(43), c(44), c(45), c(46), c(47), c(48), c(49), c(50), c(51), c(52), c(53), c(54), c(55), c(0), c(56), c(57), c(58), c(59), c(60), c(61), c(62), c(63), c(64), c(65))
            Dim list = TryCast(c(1), Exact.Web.UI.Controls.ListView)
            If list IsNot Nothing Then list.Data = env.Connection.Query(qbMain)
        End Sub

        Private Sub BuildQuery(GroupBy As Object, SearchResultsList As Object, QuickSearch As Object, View As Object, ResID As Object, Children As Object, Requests As Object, scDesc As Object, scStartdate As Object, scAccount As Object, scDivision As Object, scJobgroup As Object, FromMgrRpt As Object, Assortment As Object, Manager As Object, Division As Object, CostCenter As Object, bInvolve As Object, MgrRptGroupBy As Object, Status As Object, RestrictionField1 As Object, RestrictionValue1 As Object, Quick As Object, FilterChildren As Object, ChildProj As Object, RandomSearch As Object, RandomStart As Object, ItemAssortment As Object, Description As Object, FilterRemarks As Object, DescriptionOperator As Object, page As Object, Project As Object, Group As Object, Group2 As Object, Group3 As Object, Group4 As Object, ItemCode As Object, CostUnit As Object, Jobgroup As Object, ProjType As Object, Security As Object, Resource As Object, FromAccount As Object, Customer As Object, FromOpportunity As Object, Opportunity As Object, Evaluation As Object, Confirmation As Object, Proposal As Object, PRStartDate As Object, scProject As Object, search As Object, scCostcenter As Object, scItem As Object, scParent As Object, scAssortment As Object, scProjectmanager As Object, scAccountmanager As Object, scStatus As Object, scType As Object, Address_Continent As Object, Address_Country As Object)
            qbMain = New QueryBuilder(env.Connection)
            qbMain.Select = "p.ProjectNr, p.Description"
            qbMain.From = "PrProject p"
            Dim projectCode = TryCast(Project, Exact.Web.UI.Controls.BaseValidatedControl)
            If projectCode IsNot Nothing AndAlso projectCode.Value IsNot Nothing Then qbMain.AppendWhere("p.ProjectNr", projectCode.Value)
            Dim text = TryCast(Description, Exact.Web.UI.Controls.BaseValidatedControl)
            If text IsNot Nothing AndAlso text.Value IsNot Nothing Then
                Dim op = TryCast(DescriptionOperator, Exact.Web.UI.Controls.BaseValidatedControl)
                qbMain.AppendWhere("p.Description", If(op Is Nothing OrElse op.Value Is Nothing, Operators.Like, CType(CInt(op.Value), Operators)), text.Value)
            End If
            If includeChildren AndAlso qbMain.Where.Length > 0 Then
                qbMain.Where = "(" & qbMain.Where & ") or p.ParentProject in (select ProjectNr from PrProject p where " & qbMain.Where & ")"
            End If
            qbMain.OrderBy = "p.ProjectNr"
        End Sub
    End Class

End Namespace

Namespace Exact.Data

    Partial Public NotInheritable Class TSql
        ''' <summary>
        ''' A GUID as the database keeps it (SQL Server compares uniqueidentifiers by value): a Guid,
        ''' or a text in GUID form with or without braces, becomes its lower-case 36-character text.
        ''' </summary>
        Public Shared Function GuidText(value As Object) As Object
            Dim g As Guid
            If TypeOf value Is Guid Then Return value.ToString()
            If TypeOf value Is String AndAlso (CStr(value).Length = 36 OrElse CStr(value).Length = 38) AndAlso Guid.TryParse(CStr(value), g) Then Return g.ToString()
            Return value
        End Function
    End Class

End Namespace
