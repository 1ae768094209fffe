' Licensable module identifiers; EasyO365CSSolution shares EasyO365's value, and calendar and
' email use explicit values.
Namespace Models.License
Public Enum Modules
    EasyList
    EasyScript
    EasyVerify
    EasyWordMerge
    EasySign
    EasyO365
    EasyGlobeXtender
    EasyO365_Calendar = 99998
    EasyO365_Email = 99999
    EasyO365CSSolution = EasyO365
End Enum
End Namespace
