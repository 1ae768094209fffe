' Holds request type settings, with Description built on each read from the category and type
' texts, and per-field extra account or contact lookups kept in a dictionary of
' RequestTypeContacts.
Imports GarlaLix.General.Settings

Namespace Models.Settings

    Public Class RequestType
        Public Property ID As Integer
        Public ReadOnly Property Description As String
            Get
                ' With "Sales" and "Visit" this gives "Sales | Visit"; a Nothing part formats as
                ' empty, giving " | Visit".
                Dim value As String = "{0} | {1}"

                Return String.Format(value, DescriptionCategory, DescriptionType)
            End Get
        End Property
        Public Property DescriptionCategory As String
        Public Property DescriptionType As String
        Public Property ShowAs As String
        Public Property ShowAsDescription As String
        Public Property ShowAsTermId As String
        Public Property UsePriority As Boolean
        Public Property InviteContactPerson As Boolean
        Public Property InviteLater As Boolean
        Public Property UseColor As Boolean
        Public Property Color As Integer?
        Public Property LocationField As Integer?
        Public Property LocationFieldName As String
        Public Property UseReminder As Boolean
        Public Property SynergyLeading As Boolean
        Public Property PlanAbsence As Boolean
        Public Property PlanAbsenceNegative As Boolean

        ''' <summary>
        ''' The key and each entry's FieldID are set independently; nothing here keeps them equal.
        ''' </summary>
        Public Property ExtraCustomerAndContactsFields As Dictionary(Of AccountAndContactFields, RequestTypeContacts)
    End Class

    Public Class RequestTypeContacts
        Public Property FieldID As AccountAndContactFields
        ''' <summary>
        ''' Explicit values 3 and 4 mean a new RequestTypeContacts starts with RefType 0, which
        ''' matches neither member.
        ''' </summary>
        Public Enum RefTypes
            Account = 3
            Contact = 4
        End Enum
        Public Property RefType As RefTypes
        Public Property ExtraWhereClause As String
        ''' <summary>
        ''' Nullable, so Nothing marks a field with no linked account field.
        ''' </summary>
        Public Property LinkedAccountField As AccountAndContactFields?
    End Class

End Namespace
