''' <summary>
''' Names eight kinds of value, each pinned to a fixed integer from zero to seven.
''' </summary>
Public Enum ExcelValueType
    Text = 0
    WholeNumber = 1
    Number = 2
    Amount = 3
    Percentage = 4
    DateOnly = 5
    DateTime = 6
    YesNo = 7
End Enum
