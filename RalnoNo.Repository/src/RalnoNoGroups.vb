' Keeps the RalnoNoGroups rows in a 1-based DisplayOrder sequence as groups are added, edited and
' deleted. A delete removes the group's RalnoNoGroupDefs rows and the group itself, then closes
' the ordering gap, all in one transaction. An insert puts the new group at the end, and other
' edits renumber every other group around this one's slot.
Imports System.Data
Imports RalnoNo.General
Imports Exact.Data
Imports Exact.Documents.Common
Imports Exact.Repository
Imports System.Linq


Public Class RalnoNoGroups
	Inherits RalnoNoErcBase

	Public Overrides Sub PerformDelete()
		If Me("ID") IsNot Nothing Then
			Dim trans As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
			Try
				DataHelper.DeleteRecords("RalnoNoGroupDefs", "ID", "GroupID", Me("ID"), "RalnoNoGroupDefs", Nothing, Nothing, False)
				DataHelper.DeleteRecord("RalnoNoGroups", "ID", Me("ID"))

				Dim ub As New UpdateBuilder(conn)
				ub.Table = "RalnoNoGroups"
				ub.AppendSetField("DisplayOrder", "DisplayOrder-1")
				ub.AppendWhereParameter("DisplayOrder", Operators.GreaterThan, 1)
				' Rows ordered after the deleted group move up by one, so deleting order 3 of 5
				' turns 4 and 5 into 3 and 4.
				conn.Exec(ub, {Me("DisplayOrder")})

				trans.Commit()
			Catch ex As Exception
				' The rollback also undoes both deletes, and the error is then rethrown to the
				' caller.
				trans.Rollback()
				Throw
			End Try
		End If
	End Sub


	Public Overrides Sub PerformProcess(ByVal EditMode As EREditMode)
		If Me("ID") IsNot Nothing Then
			If EditMode = EREditMode.emInsert Then
				' Put a default displayorder.
				Dim MyDisplayOrder As Object = DataHelper.SingleValue("RalnoNoGroups", "max(DisplayOrder)")
				' An empty table gives no maximum, so the first group gets order 1.
				If MyDisplayOrder Is Nothing Then MyDisplayOrder = 0
				MyDisplayOrder += 1
				Dim ub As New UpdateBuilder(conn)
				ub.Table = "RalnoNoGroups"
				ub.AppendSetValue("DisplayOrder", MyDisplayOrder)
				ub.AppendWhereParameter("ID", 1)
				conn.Exec(ub, Me("ID"))
			Else
				Dim ID As Object
				Dim MaxMyDisplayOrderRank As Integer
				Dim qb As New QueryBuilder(conn)
				qb.Select = "ID"
				qb.From = "RalnoNoGroups"
				qb.AppendWhereParameter("ID", Operators.NotEqual, 1)
				qb.OrderBy = "DisplayOrder"

				ID = conn.Query(qb, {Me("ID")}, EDLQueryOptions.UseTransaction)

				If ID IsNot Nothing Then
					MaxMyDisplayOrderRank = 1
					For i As Integer = 0 To UBound(ID)
						' This skips the record's own slot and leaves it free, so with
						' DisplayOrder 2 and three other groups, those get 1, 3 and 4.
						If MaxMyDisplayOrderRank = Me("DisplayOrder") Then
							MaxMyDisplayOrderRank += 1
						End If

						Dim ub As New UpdateBuilder(conn)
						ub.Table = "RalnoNoGroups"
						ub.AppendSetValue("DisplayOrder", MaxMyDisplayOrderRank)
						ub.AppendWhereParameter("ID", 1)
						conn.Exec(ub, ID(i))

						MaxMyDisplayOrderRank += 1
					Next
				End If

			End If
		End If
	End Sub


	Public Overrides Function PerformValidate(ByVal PropName As String) As Boolean
		Return True
	End Function


	Public Overrides Function PerformDefault(ByVal PropName As String) As Object
		Return Nothing
	End Function

End Class
