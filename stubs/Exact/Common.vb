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
        Searcher
        Employee
        Business
        CrmBusiness
        UserOrProcess
        Tapas
        Admin
        Administrator
        SelmeRo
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
        Light
        Enduser
        Normal
        Helix
        HRM
        WMEnterprise
        Users
        UserOrRO
        UserLicense
        User
        Technical
        Supplementary
        Registered
        Professional
        Pro
        OTHERS_RELEASE
        LimitedUser
        Extended
        Easyweb
        EasyMenuClient
        CandidateWithHRModule
        Candidate
        CRM
        AppDataEntry
        Anonymous
        AllUsers
    End Enum

    Public Enum DateTimeFormat
        [Date]
        Time
        ShortDate
        ISODateOnly
        Unformatted
        ShortDateLongTime
        DatesWithoutSeconds
        LongTime
        DateAndTime
        ShortTime
        DateTime
        Oracle_ShortDate
        SQLServer_HHNN
        Date_LDML_dd_MMMM_yyyy
        [Default]
        WeekDayShort
        CCYYMMDDHH
        ddMMMyyyy
        ddMMMyyyy_HHmm
        HHmm
        DateOnly = 0
    End Enum

    Partial Public Class Language
        Public Property Code As String
        Public Property Description As String
        Public Property NativeDescription As String
    End Class

End Namespace
