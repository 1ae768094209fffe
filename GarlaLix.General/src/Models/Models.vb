' Plain data classes with properties only and no behavior beyond ToString. A Request carries one
' queued item with its action, dates, contacts, attachments and its own processing flags and error
' text, and it can point to the User it belongs to. A User groups its mail folders and a
' UserCalendar, and that calendar holds delta state plus a list of OnbevestigdVerwijderdItem
' entries.
Imports GarlaLix.General.Settings
Imports System.Text


Namespace Models

    Public Class Request
        Public Property QueId As Integer
        Public Property QueAction As QueActions
        Public Property RequestID As String
        Public Property RequestHID As Integer
        Public Property RequestType As Integer
        Public Property RequestPriority As Integer
        Public Property RequestPrivate As Boolean
        Public Property RequestStatus As Integer
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property IsAllDayEvent As Boolean
        Public Property Description As String
        Public Property RequestComments As String
        Public Property Location As String
        Public Property TeamMeeting As Boolean
        Public Property EmployeeID As Integer
        Public Property EmployeeEMail As String
        ''' <summary>
        ''' Contactpersons and Attachments start as Nothing rather than empty lists, so callers must
        ''' check for Nothing before iterating or adding.
        ''' </summary>
        Public Property Contactpersons As List(Of Contactperson) = Nothing
        Public Property Attachments As List(Of Attachment) = Nothing
        Public Property ExchangeID As String
        Public Property MasterExchangeID As String
        ''' <summary>
        ''' A new Request starts with both flags False and an empty ErrorText, so it is neither
        ''' marked for processing nor marked as done.
        ''' </summary>
        Public Property ToProcess As Boolean = False
        Public Property Processed As Boolean = False
        Public Property ErrorText As String = ""
        ''' <summary>
        ''' The Settings qualifier is needed because inside this class the bare name RequestType
        ''' resolves to the Integer property above, not to the settings type.
        ''' </summary>
        Public Property RequestTypeInfo As Settings.RequestType
        Public Property User As User

        Public Overrides Function ToString() As String
            ' For example, EmployeeEMail "a@b", RequestHID 5 and Description "X" give "a@b: 5 -
            ' X".
            Return $"{EmployeeEMail}: {RequestHID} - {Description}"
        End Function
    End Class

    Public Class Contactperson
        Public Property FullName As String
        Public Property Mail As String
    End Class

    Public Class Attachment
        Public Property FileName As String
        Public Property Content As Byte()
    End Class


    Public Class User
        Public Property Id As Integer
        Public Property FullName As String
        Public Property EMail As String
        Public Property MailFolders As List(Of UserMailBox)
        Public Property MailFoldersOut As List(Of UserMailBox)
        Public Property Calendar As UserCalendar
        Public Property FirstSynch As Boolean = False

        Public Overrides Function ToString() As String
            ' Only the email, name and inbound MailFolders are written. MailFoldersOut, Calendar
            ' and FirstSynch are left out.
            Dim resultaat As New StringBuilder

            resultaat.AppendLine(EMail + " - " + FullName)

            If MailFolders IsNot Nothing Then
                resultaat.AppendLine("Mail:")
                For Each userMailBox As UserMailBox In MailFolders
                    resultaat.AppendLine("- " + userMailBox.Name)
                Next
            End If

            Return resultaat.ToString
        End Function

    End Class

    Public Class UserMailBox
        Public Property Id As String
        Public Property Name As String
        Public Property DeltaLink As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class UserCalendar
        Public Property DeltaLink As String
        Public Property DeltaStart As Date
        Public Property DeltaEnd As Date
        Public Property DeltaCreated As Date
        ''' <summary>
        ''' This list has no initializer, so it is Nothing until a caller assigns it.
        ''' </summary>
        Public Property OnbevestigdVerwijderd As List(Of OnbevestigdVerwijderdItem)
    End Class

    Public Class OnbevestigdVerwijderdItem
        Public Property Id As String
        Public Property Pogingen As Integer
        Public Property EersteKeer As Date
    End Class

End Namespace
