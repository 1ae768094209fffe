' Validates and deletes chart-series records. PerformValidate picks a check by property name:
' ColumnAlias must name a numeric column of the list that the parent chart draws from, and Color
' may be empty but otherwise must be a valid HTML colour. A failed check records a message through
' AddError and returns False. Any other property passes. Deleting removes only this series row by
' its ID.
Imports Exact.Data
Imports Exact.Repository
Imports RalnoNo.General

Public Class RalnoNoDefChartSeries
    Inherits RalnoNoErcBase


    Public Overrides Function PerformValidate(PropName As String) As Boolean
        Select Case PropName
            Case "ColumnAlias"
                Return ValidateColumn(PropName)
            Case "Color"
                Return ValidateColor(PropName)
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' The alias is required. It is then resolved through the chain ChartID, then the chart's
    ''' ListID, then the list column with that ListID and Alias, then its DataType. If the chart has
    ''' no list, or the chart row is not found, the alias is accepted. An alias that matches no
    ''' column of the list fails. So does a column whose DataType string is not among the numeric
    ''' chart data types.
    ''' </summary>
    Private Function ValidateColumn(PropName As String) As Boolean
        If Me.Item(PropName) Is Nothing OrElse String.IsNullOrWhiteSpace(Me.Item(PropName).ToString) = True Then
            AddError(PropName, term.ConstructTerm(1795, "Mandatory", 27288, ":Alias"))
            Return False
        End If

        Dim listID = DataHelper.SingleValue("RalnoNoDefCharts", "ID", Me.Item("ChartID"), "ListID")
        If listID Is Nothing Then Return True

        Dim dataType = DataHelper.SingleValue("RalnoNoDefListColumns", "ListID", listID, "Alias", Me.Item(PropName), "DataType")

        If dataType Is Nothing Then
            AddError(PropName, term.ConstructTerm(20006, "Invalid", 27288, ":Alias"))
            Return False
        End If

        If Not Enums.GetNumericChartDataTypes().Contains(dataType.ToString()) Then
            AddError(PropName, term.ConstructTerm(20006, "Invalid", 17159, ":Data type"))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' An empty or whitespace colour is allowed. Only a non-empty value is checked as an HTML
    ''' colour.
    ''' </summary>
    Private Function ValidateColor(PropName As String) As Boolean
        If Me.Item(PropName) Is Nothing OrElse String.IsNullOrWhiteSpace(Me.Item(PropName).ToString) = True Then
            Return True
        End If

        If Not Functions.IsValidHtmlColor(Me.Item(PropName).ToString) Then
            AddError(PropName, term.ConstructTerm(20006, "Invalid", 421317, ":Colour"))
            Return False
        End If

        Return True
    End Function

    Public Overrides Sub PerformProcess(EditMode As EREditMode)
    End Sub

    Public Overrides Sub PerformDelete()
        If Me.Item("ID") IsNot Nothing Then
            DataHelper.DeleteRecord("RalnoNoDefChartSeries", "ID", Me.Item("ID"))
        End If
    End Sub

    Public Overrides Function PerformDefault(PropName As String) As Object
        Return Nothing
    End Function
End Class
