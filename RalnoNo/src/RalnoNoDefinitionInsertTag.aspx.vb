' Lists the alias and column name of each column defined for DefinitionID, skipping Guid and
' Byte[] columns. ListColumnsOnQuery fills ListColumns.Data sorted by alias, and
' ListColumnsOnGetData renders it as two cells per row.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports Exact.Data

Public Class RalnoNoDefinitionInsertTag
    Inherits Base

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.HRM
        AppSecurityLevel = 10

        ' Dirty checking is disabled here and again in Page_Load.
        Me.RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.Disabled
        Me.IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' DefinitionID must be present, because the column query filters on it.
        If Not General.Security.HasPageAccess(env) OrElse DefinitionID.Value Is Nothing Then Me.AccessDenied()
        Me.RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.Disabled
    End Sub

    Protected Sub ListColumnsOnQuery(sender As Object, e As System.EventArgs)
        Dim q As New QueryBuilder(conn)
        With q
            .AppendSelect("c.Alias, c.ColumnName")
            .From = "RalnoNoDefColumns c"
            .AppendWhereParameter("c.DefID")
            .AppendWhere("c.DataType", Operators.NotIn, "Guid", "Byte[]")
            .OrderBy = "c.Alias"
        End With
        ListColumns.Data = CType(conn.Query(q, DefinitionID.Value), Object(,))
    End Sub

    Protected Sub ListColumnsOnGetData(sender As Object, e As System.EventArgs)
        With ListColumns
            For r As Int32 = 0 To .Rows - 1
                .RowStart(r)
                ' Index 0 is c.Alias and index 1 is c.ColumnName, following the select order.
                .RowCell(ListColumns.Data(r, 0), "", True)
                .RowCell(ListColumns.Data(r, 1), "", True)
                .RowEnd()
            Next
        End With
    End Sub

End Class
