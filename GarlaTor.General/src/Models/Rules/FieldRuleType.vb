' Kinds of rule that can be applied to a form field.
Namespace Models.Rules

Public Enum FieldRuleType
    Valid
    [Readonly]
    Empty
    Mandatory
    Hidden
    PopupWhenChanged
    PopupWhenChangedAndValid
End Enum

End Namespace
