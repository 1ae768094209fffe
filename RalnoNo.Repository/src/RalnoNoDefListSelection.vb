' Validates list selections, which pair a definition column (DefColumnID) with a list column
' (ListColumnID). Only DefColumnID is checked. Because of AndAlso, the data-type match runs only
' after the column is confirmed to belong to the list's definition. Processing and deleting do
' nothing here.
Imports Exact.Common
Imports Exact.Data
Imports Exact.Repository

Public Class RalnoNoDefListSelection
    Inherits RalnoNoErcBase


    Public Overrides Function PerformValidate(PropName As String) As Boolean
        Select Case PropName
            Case "DefColumnID"
                Return IsValidDefColumnID(PropName) AndAlso IsValidDataType(PropName)
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' The list's DefID is looked up from ListID. The chosen definition column must exist under
    ''' that DefID, so a list cannot select a column of another definition.
    ''' </summary>
    Private Function IsValidDefColumnID(PropName As String) As Boolean
        Dim lDefID = DataHelper.SingleValue("RalnoNoDefLists", "ID", Me.Item("ListID"), "DefID")

        If lDefID Is Nothing OrElse Not DataHelper.RecordExists("RalnoNoDefColumns", "DefID", lDefID, "ID", Me.Item("DefColumnID")) Then
            AddError(PropName, term.ConstructTerm(20006, "Invalid", 421026, ":Definition: Column"))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Both DataType lookups go through CStr, so a missing row yields Nothing. String.Compare
    ''' treats two Nothing values as equal and Nothing against a value as different. Otherwise the
    ''' comparison ignores case, so "Integer" and "integer" match.
    ''' </summary>
    Private Function IsValidDataType(PropName As String) As Boolean
        Dim lDefColumnType = DataHelper.SingleValue("RalnoNoDefColumns", "ID", Me.Item("DefColumnID"), "DataType")
        Dim lListColumnType = DataHelper.SingleValue("RalnoNoDefListColumns", "ID", Me.Item("ListColumnID"), "DataType")

        If String.Compare(CStr(lDefColumnType), CStr(lListColumnType), True) <> 0 Then
            AddError(PropName, term.String(421077, "The data type of the selected columns do not match."))
            Return False
        End If

        Return True
    End Function

    Public Overrides Sub PerformProcess(EditMode As EREditMode)
    End Sub

    Public Overrides Sub PerformDelete()
    End Sub

    Public Overrides Function PerformDefault(PropName As String) As Object
        Return Nothing
    End Function
End Class
