' License states a module can report, from active through expired to blocked.
Namespace Models.License
Public Enum Status
    Active
    NotYetActive
    Expired
    AboutToExpire
    NotLicensed
    Unlimited
    Blocked
End Enum
End Namespace
