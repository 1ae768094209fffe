' Validates and deletes chart definitions. Name must be non-empty, may use only letters, digits
' and underscores, must start with a letter, and must be unique among charts with the same DefID.
' ListID must point to a list of the same DefID. LabelColumn is required and ColorColumn is
' optional, and any value given must be a column alias of the chart's list. Deleting removes the
' chart's series and then the chart inside one transaction.
Imports Exact.Data
Imports Exact.Repository
Imports RalnoNo.General

Public Class RalnoNoDefCharts
    Inherits RalnoNoErcBase


    Public Overrides Function PerformValidate(PropName As String) As Boolean
        Select Case PropName
            Case "Name"
                Return ValidateName(PropName)
            Case "ListID"
                Return ValidateList(PropName)
            Case "LabelColumn"
                Return ValidateColumn(PropName, Me.Item("LabelColumn"), False)
            Case "ColorColumn"
                Return ValidateColumn(PropName, Me.Item("ColorColumn"), True)
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Examples: "Sales_2" passes the character checks, "Sales-2" fails the loop, and "2Sales"
    ''' passes the loop but fails the first-letter check. The loop runs before the first-letter
    ''' check, and both report the same Invalid message.
    ''' </summary>
    Private Function ValidateName(PropName As String) As Boolean
        Dim lname As String = Me.Item("Name")

        If String.IsNullOrWhiteSpace(lname) Then
            AddError(PropName, term.ConstructTerm(1795, "Mandatory", 206, ":Name"))
            Return False
        End If

        For Each lchar As Char In lname.ToCharArray()
            If Not Char.IsLetterOrDigit(lchar) AndAlso Not lchar = "_"c Then
                AddError(PropName, term.ConstructTerm(20006, "Invalid", 206, ":Name"))
                Return False
            End If
        Next

        If Not Char.IsLetter(lname.Chars(0)) Then
            AddError(PropName, term.ConstructTerm(20006, "Invalid", 206, ":Name"))
            Return False
        End If

        ' The query excludes the record's own ID, so re-saving a chart under its unchanged name
        ' does not count as a duplicate.
        If conn.QueryUnsecure("select top 1 ID from RalnoNoDefCharts where DefID = @P1 and Name = @P2 and ID <> @P3", {Me.Item("DefID"), lname, Me.Item("ID")}, EDLQueryOptions.FirstValue, Nothing, -1) IsNot Nothing Then
            AddError(PropName, term.String(421339, "This name is already in use."))
            Return False
        End If

        Return True
    End Function

    Private Function ValidateList(PropName As String) As Boolean
        If Me.Item(PropName) Is Nothing Then
            AddError(PropName, term.ConstructTerm(1795, "Mandatory", 421323, ":Source list"))
            Return False
        End If

        ' The list's DefID is compared with this chart's DefID as strings, ignoring case. A
        ' missing list gives Nothing and is reported as invalid.
        Dim ListDefID = DataHelper.SingleValue("RalnoNoDefLists", "ID", Me.Item(PropName), "DefID")

        If ListDefID Is Nothing OrElse String.Compare(ListDefID.ToString(), Me.Item("DefID").ToString(), True) <> 0 Then
            AddError(PropName, term.ConstructTerm(20006, "Invalid", 421323, ":Source list"))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' AllowEmpty separates the optional colour column from the required label column. When ListID
    ''' is unset the alias cannot be checked and passes, and ValidateList reports the missing list
    ''' instead.
    ''' </summary>
    Private Function ValidateColumn(PropName As String, ColumnAlias As Object, AllowEmpty As Boolean) As Boolean
        If ColumnAlias Is Nothing OrElse String.IsNullOrWhiteSpace(ColumnAlias.ToString) = True Then
            If Not AllowEmpty Then
                AddError(PropName, term.ConstructTerm(1795, "Mandatory", 27288, ":Alias"))
                Return False
            Else
                Return True
            End If
        End If

        If Me.Item("ListID") Is Nothing Then
            Return True
        End If

        If Not DataHelper.RecordExists("RalnoNoDefListColumns", "ListID", Me.Item("ListID"), "Alias", ColumnAlias) Then
            AddError(PropName, term.ConstructTerm(20006, "Invalid", 27288, ":Alias"))
            Return False
        End If

        Return True
    End Function

    Public Overrides Sub PerformProcess(EditMode As EREditMode)
    End Sub

    Public Overrides Sub PerformDelete()
        If Me.Item("ID") IsNot Nothing Then
            ' Series rows are deleted before the chart row, so no series is left referencing a
            ' removed chart. On any exception both deletes are rolled back and the exception is
            ' rethrown to the caller.
            Dim lTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
            Try
                DataHelper.DeleteRecord("RalnoNoDefChartSeries", "ChartID", Me.Item("ID"))
                DataHelper.DeleteRecord("RalnoNoDefCharts", "ID", Me.Item("ID"))
                lTransaction.Commit()
            Catch ex As Exception
                lTransaction.Rollback()
                Throw
            End Try
        End If
    End Sub

    Public Overrides Function PerformDefault(PropName As String) As Object
        Return Nothing
    End Function
End Class
