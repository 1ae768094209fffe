' Maintains column definitions. PerformValidate accepts every property, so the rules live in
' PerformProcess. It runs three steps in order: clearing PreventDoubleSpacing on non-String
' columns, then two checks that each throw an exception when another column of the same DefID
' already has the same special type. Deleting calls CanDeleteRecord with the ID and then deletes
' the row.
Imports Exact.Data
Imports Exact.Repository
Imports Exact.Common
Public Class RalnoNoDefColumns
    Inherits RalnoNoErcBase


    Public Overrides Function PerformDefault(PropName As String) As Object
        Return Nothing
    End Function

    Public Overrides Sub PerformDelete()
        If Me.Item("ID") IsNot Nothing Then
            Try
                DataHelper.CanDeleteRecord("RalnoNoDefColumns", Me.Item("ID"))
                DataHelper.DeleteRecord("RalnoNoDefColumns", "ID", Me.Item("ID"))
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    Public Overrides Sub PerformProcess(EditMode As EREditMode)
        FixPreventDoubleSpacing()
        ValidateDoubleDocumentExistingDocumentGuidColumns()
        ValidateDoubleDocumentAction()
    End Sub

    Private Sub FixPreventDoubleSpacing()
        ' Nothing is done for String columns or when ID or DataType is unset. Otherwise an UPDATE
        ' sets PreventDoubleSpacing to 0 where ID equals parameter 1 and PreventDoubleSpacing is
        ' 1. The single parameter value is this record's ID.
        If Me.Item("ID") Is Nothing OrElse Me.Item("DataType") Is Nothing OrElse Me.Item("DataType") = "String" Then Exit Sub

        Dim lUpdate = New UpdateBuilder(conn)
        lUpdate.Table = "RalnoNoDefColumns"
        lUpdate.AppendSetValue("PreventDoubleSpacing", 0)
        lUpdate.AppendWhereParameter("ID", 1)
        lUpdate.AppendWhere("PreventDoubleSpacing", 1)
        conn.Exec(lUpdate, Me.Item("ID"), EDLQueryOptions.None, Nothing, -1)
    End Sub

    Private Sub ValidateDoubleDocumentExistingDocumentGuidColumns()
        ' This applies only to Guid columns with BinaryType "E". The query looks for a different
        ' ID in the same DefID with the same DataType and BinaryType. Parameter numbers 1 to 4
        ' match the order of the value array.
        If Me.Item("ID") Is Nothing OrElse Me.Item("DefID") Is Nothing OrElse Me.Item("DataType") Is Nothing OrElse Me.Item("DataType") <> "Guid" OrElse Me.Item("BinaryType") Is Nothing OrElse Me.Item("BinaryType") <> "E" Then Exit Sub

        Dim qb = New QueryBuilder(conn)
        qb.Top = 1
        qb.Select = "ID"
        qb.From = "RalnoNoDefColumns"
        qb.AppendWhereParameter("DefID", 1)
        qb.AppendWhereParameter("ID", Operators.NotEqual, 2)
        qb.AppendWhereParameter("DataType", 3)
        qb.AppendWhereParameter("BinaryType", 4)

        If conn.Query(qb, {Me.Item("DefID"), Me.Item("ID"), Me.Item("DataType"), Me.Item("BinaryType")}, EDLQueryOptions.FirstValue, Nothing, -1) IsNot Nothing Then Throw New Exception(term.String(421276, "Not allowed: more then 1 column for which type Document (Existing document) has been selected."))
    End Sub

    Private Sub ValidateDoubleDocumentAction()
        ' This applies to Integer columns whose IntegerType is anything other than "V". Example:
        ' if one Integer column with IntegerType not "V" exists in a definition, saving a second
        ' such column throws. Adding any number of "V" columns never does.
        If Me.Item("ID") Is Nothing OrElse Me.Item("DefID") Is Nothing OrElse Me.Item("DataType") Is Nothing OrElse Me.Item("DataType") <> "Integer" OrElse Me.Item("IntegerType") Is Nothing OrElse Me.Item("IntegerType") = "V" Then Exit Sub

        Dim qb = New QueryBuilder(conn)
        qb.Top = 1
        qb.Select = "ID"
        qb.From = "RalnoNoDefColumns"
        qb.AppendWhereParameter("DefID", 1)
        qb.AppendWhereParameter("ID", Operators.NotEqual, 2)
        qb.AppendWhereParameter("DataType", 3)
        qb.AppendWhereParameter("IntegerType", Operators.NotEqual, 4)

        If conn.Query(qb, {Me.Item("DefID"), Me.Item("ID"), Me.Item("DataType"), "V"}, EDLQueryOptions.FirstValue, Nothing, -1) IsNot Nothing Then Throw New Exception(term.String(421279, "Not allowed: more then 1 column for datatype Integer with type is not equal to Use value."))
    End Sub

    Public Overrides Function PerformValidate(PropName As String) As Boolean
        Return True
    End Function
End Class
