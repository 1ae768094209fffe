' Extends a search page so that its create-definition query always joins the contact table. When
' the search defines columns, the select list is rebuilt as the account ID and the contact ID,
' followed by one aliased expression per search column. SelectExportField produces each of those
' expressions.
Imports RalnoNo.General
Imports Exact
Imports Exact.Common
Imports Exact.Data
Imports Exact.Project.Search
Imports Exact.Web.UI.Controls
Imports System.Text

Public Class CRMSearchExtension
    Inherits SearchExtensionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property UsesCodeBehind As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Friend Overrides Function GetQueryBuilderForCreateDefinition() As QueryBuilder
        ' The check is case-insensitive, so calling this again does not add a second join. The
        ' join is appended to qbSearch itself, not only to the copy built below.
        If Not qbSearch.From.ToLower().Contains("cicntp cn ") Then
            qbSearch.AppendFrom(JoinType.JoinInner, "cicntp cn", "cn.cnt_id = c.cnt_id")
        End If
        Dim qb As New QueryBuilder(conn)
        qb.Select = qbSearch.Select
        qb.From = qbSearch.From
        qb.Where = qbSearch.Where
        qb.OrderBy = qbSearch.OrderBy


        If Not search Is Nothing Then
            If search.Columns IsNot Nothing AndAlso
               search.Columns.Count > 0 Then
                ' The copied select list is dropped, so only the ID columns and the search columns
                ' are exported.
                qb.Select = "" 'reset

                Dim sAccount As String = term.String(8, "Account")
                Dim sContact As String = term.String(19654, "Contact")

                qb.AppendSelect($"c.cmp_wwn AS [{sAccount}: ID]")
                qb.AppendSelect($"cn.cnt_id AS [{sContact}: ID]")

                For Each sc As SearchColumn In search.Columns.Values
                    qb.AppendSelect(SelectExportField(sc))
                Next
            End If
        End If


        Return qb
    End Function

    Private Function SelectExportField(sc As SearchColumn) As String
        Dim sb As New StringBuilder
        With sb
            If sc.ColumnCount = 1 Then
                .Append($"{sc.ColumnName}")
            Else
                ' For a multi-column entry the second comma-separated part is used; for example,
                ' "a.x,b.y" selects b.y.
                dim columnname  = sc.ColumnName.Split(","c)
                .Append($"{columnname(1)}")
            End If
            ' The alias is the caption term plus its suffix term, so export headers follow the
            ' user's language.
            .AppendFormat(" AS [{0}]", term.ConstructTerm(sc.CaptionID, sc.Caption, sc.CaptionSuffixID, sc.CaptionSuffix))
        End With
        Return sb.ToString
    End Function

    Public Overrides ReadOnly Property DoAddDefinitionButton As Boolean
        Get
            Return True
        End Get
    End Property
End Class
