' Lists the database's stored procedures with their input parameters, folding the flat join of
' INFORMATION_SCHEMA.ROUTINES and PARAMETERS into one StoredProcedure per procedure. The grouping
' in GetAllStoredProcedures relies on the sort order: all rows of a procedure are adjacent, and a
' new object starts whenever the OBJECT_ID column changes. Dispose holds no resources of its own
' and only records that it was called.
Imports QuavaVan.General.Models
Imports Exact.Core
Imports Exact.Data

Namespace Queries
    Public Class StoredProcedureQueries
        Implements IDisposable

        Private ReadOnly env As Environment
        Private ReadOnly conn As EDLConnection

        Private disposedValue As Boolean

        Public Sub New(ByRef env As Environment)
            Me.env = env
            Me.conn = env.Connection
        End Sub

        ''' <summary>
        ''' Reads all SQL stored procedures with their parameters from the database.
        ''' </summary>
        ''' <returns>A List of all stored procedures with their parameters</returns>
        Public Function GetAllStoredProcedures() As List(Of StoredProcedure)
            Dim retval As List(Of StoredProcedure) = Nothing
            Dim qryStoredProcedures As New QueryBuilder(conn)
            qryStoredProcedures.Select = "r.ROUTINE_SCHEMA, r.ROUTINE_NAME, p.PARAMETER_NAME, p.DATA_TYPE, p.ORDINAL_POSITION, p.CHARACTER_MAXIMUM_LENGTH, OBJECT_ID(r.ROUTINE_SCHEMA + '.' + r.ROUTINE_NAME)"
            qryStoredProcedures.From = "INFORMATION_SCHEMA.ROUTINES r"
            ' The outer join keeps a procedure without input parameters as a single row with NULL
            ' parameter columns. OUT parameters are dropped by the mode filter.
            qryStoredProcedures.AppendFrom(JoinType.LEFTOUTER, "INFORMATION_SCHEMA.PARAMETERS p", "p.SPECIFIC_SCHEMA = r.ROUTINE_SCHEMA and p.SPECIFIC_NAME = r.ROUTINE_NAME and p.PARAMETER_MODE in ('IN', 'INOUT')")
            qryStoredProcedures.AppendWhere("r.ROUTINE_TYPE", "procedure")
            ' Sorting by schema and name keeps each procedure's rows contiguous, and sorting by
            ' ordinal position keeps parameters in declared order. The grouping loop below depends
            ' on both.
            qryStoredProcedures.OrderBy = "r.ROUTINE_SCHEMA, r.ROUTINE_NAME, p.ORDINAL_POSITION"

            Dim data As Object = conn.Query(qryStoredProcedures)
            If data IsNot Nothing Then
                retval = New List(Of StoredProcedure)()
                Dim schemaName As String
                Dim storedProcedureName As String
                Dim procedureID As Integer
                ' Starts at -1 so the first row opens a new procedure.
                Dim lastRetrievedProcedureID As Integer = -1
                Dim currentStoredProcedure As StoredProcedure = Nothing
                For i As Integer = 0 To UBound(data)
                    ' For rows (dbo.A, @x), (dbo.A, @y) and (dbo.B, NULL), the loop yields A with
                    ' two parameters and B with none, because B's ID change closes A.
                    procedureID = CInt(data(i, 6))
                    schemaName = CStr(data(i, 0))
                    storedProcedureName = CStr(data(i, 1))
                    ' Store each stored procedure and parameters in classes.
                    ' The data contains every stored procedure for every input parameter,
                    ' so we must check if the procedure ID (name + schema) has already been found.
                    ' There is no distinct that can be applied for this.
                    If procedureID <> lastRetrievedProcedureID Then
                        If currentStoredProcedure IsNot Nothing Then
                            retval.Add(currentStoredProcedure)
                            currentStoredProcedure = Nothing
                        End If
                        lastRetrievedProcedureID = procedureID
                        currentStoredProcedure = New StoredProcedure() With {
                            .Name = storedProcedureName,
                            .Schema = schemaName,
                            .ID = procedureID,
                            .Parameters = New List(Of StoredProcedureParameter)()
                        }
                    End If

                    If data(i, 2) IsNot Nothing Then
                        ' CHARACTER_MAXIMUM_LENGTH is NULL for non-character types, hence the
                        ' nullable Integer.
                        currentStoredProcedure.Parameters.Add(New StoredProcedureParameter() With {.Name = CStr(data(i, 2)), .DataType = CStr(data(i, 3)), .Position = CInt(data(i, 4)), .MaximumLength = DirectCast(data(i, 5), Integer?)})
                    End If
                Next

                ' The last procedure has no following ID change to close it, so it is added here.
                If currentStoredProcedure IsNot Nothing Then
                    retval.Add(currentStoredProcedure)
                End If
            End If

            ' Nothing is returned when the query returns no rows, not an empty list.
            Return retval

        End Function

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                disposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(disposing:=True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
