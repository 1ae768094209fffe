' List describes a data list: its columns, the fields that tie definition columns to list columns,
' and the parts of a SQL query. SQLQuery joins those parts through SQLParserHelpers for a given
' environment and connection name.
Imports Exact.Core
Imports RalnoNo.General

<Serializable()> _
Public Class ListSelectionField
    Public Property ID As String
    Public Property DefinitionColumn As Column
    Public Property ListColumn As Column
End Class

<Serializable()> _
Public Class List
    Public Property ID As String
    Public Property Name As String
    Public Property Description As String
    Public Property UseNoData As Boolean
    Public Property Connection As String
    Public Property SQLQuery_Select As String
    Public Property SQLQuery_From As String
    Public Property SQLQuery_Where As String
    Public Property SQLQuery_WhereFromSelection As String
    Public Property SQLQuery_OrderBy As String

    Public Property Columns As System.Collections.Generic.List(Of Column)
    Public Property ListSelectionFields As System.Collections.Generic.List(Of ListSelectionField)

    Function SQLQuery(ByRef env As Exact.Core.Environment, ConnectionName As String) As String
        ' The helper is built for this call's environment and connection name, so the same List
        ' can yield a query for different connections.
        Dim SQLQueryBuilder = New SQLParserHelpers(env, ConnectionName)

        Dim query = SQLQueryBuilder.BuildQueryExtraWhere(SQLQuery_Select, SQLQuery_From, SQLQuery_Where, SQLQuery_WhereFromSelection, SQLQuery_OrderBy)

        ' A result made only of spaces is treated like an empty one, so callers get either a
        ' non-blank query or an exception.
        If query.Trim.Length() = 0 Then
            Throw New Exception("Missing SQL Query")
        End If

        Return query
    End Function
End Class
