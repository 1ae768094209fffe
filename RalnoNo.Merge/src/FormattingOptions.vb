''' <summary>
''' Lists the formatting choices for merged values: letter case, date and time patterns, number
''' styles and boolean texts.
''' </summary>
Public Enum FormattingOptions
    None
    UpperCase
    LowerCase
    Date_dd_mm_yyyy
    Date_dd_mm_yyyy_HH_mm
    Date_dd_mmmm_yyyy
    Number_Decimal
    Number_Decimal_With_Thousand_Sep
    [Integer]
    Integer_With_Thousand_Sep
    Time
    HID
    Boolean_0_1
    Boolean_Yes_No_upper
    Boolean_yes_no_lower
    FirstCharacterUpperCase
End Enum
