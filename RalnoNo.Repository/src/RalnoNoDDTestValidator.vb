''' <summary>
''' Validates a property by splitting m_relationValue on "|" and, only when there are exactly two
''' parts, checking the DatabaseChar value against them through DataHelper; otherwise it passes. On
''' failure it adds an "Invalid" error that names the column description. Process, delete and
''' default do nothing.
''' </summary>
Public Class RalnoNoDDTestValidator
    Inherits RalnoNoErcBase
    Public Overrides Function PerformValidate(ByVal PropName As String) As Boolean
        Dim listTables() As String = m_relationValue.Split("|")
        If (UBound(listTables) <> 1) Then
            Return True
        End If
        Dim checkDBChar = DataHelper.IsValidDDTestDatabaseChar(listTables(0), listTables(1), Me("DatabaseChar"))
        If Not checkDBChar Then
            Me.AddError(PropName, term.ConstructTerm(20006, "Invalid", , CStr(":") & DataHelper.ColumnDescription(listTables(0), listTables(1))))
            Return False
        End If
        Return True
    End Function
    Public Overrides Sub PerformProcess(ByVal EditMode As Exact.Repository.EREditMode)
        'Not used
    End Sub
    Public Overrides Sub PerformDelete()
        'Not used
    End Sub
    Public Overrides Function PerformDefault(ByVal PropName As String) As Object
        Return Nothing
    End Function
End Class
