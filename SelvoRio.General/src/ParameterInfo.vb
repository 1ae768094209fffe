' Describes one input parameter: its number, kind of field, label, source, whether it is required,
' its default and its current value. CurrentValueFormatted turns the current value into a string
' whose format depends on the parameter's kind. Dates and amounts get fixed formats that do not
' depend on the current culture's separators.
Imports System.Web.UI
Public Class ParameterInfo

    ''' <summary>
    ''' Browser through CheckboxFieldVertical take 0 to 6 and Seperator is -1. Text is pinned to 7,
    ''' so RadioButtonHorizontal and RadioButtonVertical follow as 8 and 9.
    ''' </summary>
    Public Enum ParamTypes
        Browser
        ComboBox
        DateField
        AmountField
        IntegerField
        CheckboxFieldHorizontal
        CheckboxFieldVertical
        Seperator = -1
        Text = 7
        RadioButtonHorizontal
        RadioButtonVertical
    End Enum

    ''' <summary>
    ''' The bounds -1 and 9 are the lowest and highest enum values, Seperator and
    ''' RadioButtonVertical.
    ''' </summary>
    Public Const PARAMTYPE_LOWERRANGE As Integer = -1
    Public Const PARAMTYPE_UPPERRANGE As Integer = 9


    Public Property ParamNumber As Integer
    Public Property ParamType As ParamTypes
    Public Property Label As String
    Public Property LabelTermID As Integer
    Public Property BrowserName As String
    Public Property SQL As String
    Public Property Mandatory As Boolean = True
    Public Property DefaultValue As String = ""
    Public Property CurrentValue As Object = Nothing

    Public Function CurrentValueFormatted() As String
        ' A Nothing value or a Seperator yields Nothing before any conversion is tried.
        If CurrentValue Is Nothing OrElse ParamType = ParamTypes.Seperator Then Return Nothing

        If ParamType = ParamTypes.Browser Then
            Return CType(CurrentValue, String)
        ElseIf ParamType = ParamTypes.ComboBox Then
            Return CType(CurrentValue, String)
        ElseIf ParamType = ParamTypes.DateField Then
            ' CDate accepts a Date or a convertible string, and the result is always a four-digit
            ' year, month and day joined by hyphens.
            Return CDate(CurrentValue).ToString("yyyy-MM-dd")
        ElseIf ParamType = ParamTypes.AmountField Then
            ' The amount is fixed at two decimals. Under a culture with a comma decimal separator,
            ' 3.5 first becomes "3,50" and the Replace turns it into "3.50".
            Dim Result As String = Convert.ToDouble(CurrentValue).ToString("0.00")
            Result = Result.Replace(",", ".")
            Return Result
        ElseIf ParamType = ParamTypes.IntegerField Then
            Return CType(CurrentValue, String)
        ElseIf ParamType = ParamTypes.CheckboxFieldHorizontal OrElse ParamType = ParamTypes.CheckboxFieldVertical Then
            Return CType(CurrentValue, String)
        ElseIf ParamType = ParamTypes.RadioButtonHorizontal OrElse ParamType = ParamTypes.RadioButtonVertical Then
            Return CType(CurrentValue, String)
        ElseIf ParamType = ParamTypes.Text Then
            Return CType(CurrentValue, String)
        Else
            ' Only a ParamType outside the named enum members, such as a value cast from 10,
            ' reaches this exception.
            Throw New NotImplementedException
        End If
    End Function

End Class
