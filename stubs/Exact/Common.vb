' Stand-in for the host ERP's Exact.Common: shared enums and the language record.
Namespace Exact.Common

    Public Enum UserLicenseType
        Basic
        EasyMenu
        Unlimited
        Bgn
        Activities
        Full
        UserLookup
        Modify
        System
        None
        AlreTor
        EasyListenAdmin
        Author
        FullUser
        Enterprise
        Consultant
        StandardUser
        Easy
        Accountant
        IntentDevelop
        Exact_Employee
        General
        Standard
        Develop
        Administrative
        Base
        All
        Admin
        Light
        Enduser
    End Enum

    Public Enum DateTimeFormat
        [Date]
        Time
        ShortDate
        ISODateOnly
        Unformatted
        DatesWithoutSeconds
        LongTime
        DateAndTime
        ShortTime
        DateTime
        Oracle_ShortDate
        SQLServer_HHNN
        Date_LDML_dd_MMMM_yyyy
    End Enum

    Partial Public Class Language
        Public Property Code As String
        Public Property Description As String
        Public Property NativeDescription As String
    End Class

End Namespace
