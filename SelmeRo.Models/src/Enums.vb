''' <summary>
''' Groups the fixed option sets the models use: languages, authentication methods, signer roles,
''' signing type and sequence, background colours, attachment and field types, term periods and
''' dossier status. Each enum numbers its members from zero in declared order.
''' </summary>
Public Module Enums
    Public Enum Languages
        Dutch
        English
        German
        Spanish
        French
        Danish
        Swedish
        Polish
        Italian
    End Enum

    Public Enum AuthenticationMethods
        None
        SMS
        iDin
        iDinComplete
    End Enum

    Public Enum SignerRoles
        Signer
        CC
        DC
        Approver
    End Enum

    Public Enum SigningTypes
        ''' <summary>
        ''' Brackets let the keyword Single serve as a member name.
        ''' </summary>
        [Single]
        Multiple
    End Enum

    Public Enum SigningSequences
        Sequential
        Parallel
    End Enum

    Public Enum BackgroundColorsFields
        Transparent
        White
    End Enum

    Public Enum AttachmentTypes
        Attachment
        Terms
    End Enum

    Public Enum FieldTypes
        Signature
        Initial
        Text
        [Date]
        Checkbox
        Radio
    End Enum

    Public Enum TermPeriods
        Day
        Week
        Month
    End Enum

    Public Enum DossierStatus
        ''' <summary>
        ''' Adding or reordering members shifts the numeric values of the members after them.
        ''' </summary>
        Draft
        Published
        AllSigned
        AllSealed
        ProofDocumentCreated
        AllMerged
        Completed
        Failed
        Canceled
        Purged
        Rejected
        Expired
    End Enum
End Module
