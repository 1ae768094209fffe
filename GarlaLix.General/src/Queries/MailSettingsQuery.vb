' Loads the mail-folder settings rows from GarlaLixEmailSettings, either all of them or only the
' active ones, and turns each row into a MailSetting. A single SQL text selects each setting along
' with the description of its linked fixed discussion type and absence type, ordered by folder.
' GetMailSettings then reads the returned grid cell by cell, using the Fields enum as column
' positions. The company root folder setting is read once per call and copied into every
' MailSetting, through the environment and connection that the constructor stores.
Imports Exact.Core
Imports Exact.Data
Imports GarlaTor.General
Imports GarlaLix.General.Models
Imports GarlaLix.General.Models.Settings

Namespace Queries
    Public Class MailSettingsQuery
        ''' <summary>
        ''' Each member's value is the zero-based position of a column in the select list of
        ''' GetMailSettings, from s.ID at 0 to AllowScripting at 16. Adding, removing or reordering
        ''' a selected column means renumbering these to match, or every later field is read from
        ''' the wrong cell.
        ''' </summary>
        Private Enum Fields
            ID = 0
            Active = 1
            Description = 2
            Folder = 3
            DocumentType = 4
            DocumentTypeDescription = 5
            RequestType = 6
            RequestTypeDescription = 7
            RequestTypeDescriptionTermID = 8
            KeepRepliesTogether = 9
            TrackSentItems = 10
            AllowDuplicateRequests = 11
            AllowDuplicateDocuments = 12
            UpdateDocumentInRequest = 13
            MarkAsRead = 14
            CreateRequestMoment = 15
            AllowScripting = 16
        End Enum

        Private env As Environment
        Private conn As EDLConnection

        Public Sub New(ByRef env As Environment, ByRef conn As EDLConnection)
            Me.env = env
            Me.conn = conn
        End Sub

        ''' <summary>
        ''' Returns Nothing, not an empty list, when the query gives no data, so callers must check
        ''' for Nothing. Passing True adds the Active filter, while the default False returns every
        ''' row.
        ''' </summary>
        Public Function GetMailSettings(Optional ActiveOnly As Boolean = False) As List(Of MailSetting)
            Dim result As List(Of MailSetting) = Nothing

            Dim SQL As String

            SQL = "select " &
                    "s.ID, s.Active, s.Description, s.Folder, " &
                    "s.DocumentType, ft.Description, " &
                    "s.RequestType, atype.Description, atype.DescriptionTermID, " &
                    "s.KeepRepliesTogether, " &
                    "s.TrackSentItems, " &
                    "s.AllowDuplicateRequests, " &
                    "s.AllowDuplicateDocuments, " &
                    "s.UpdateDocumentInRequest, " &
                    "s.MarkAsRead, " &
                    "s.CreateRequestMoment, " &
                    "IsNull(ft.AllowScripting, 0) as AllowScripting" & vbCrLf &
                  "from GarlaLixEmailSettings s" & vbCrLf &
                    vbTab & "left join BacoDiscussionFixedTypes ft on ft.TypeID = s.DocumentType" & vbCrLf &
                    vbTab & "left join AbsenceTypes atype on atype.ID = s.RequestType"

            ' The where clause is appended before the order by, as SQL requires. Appending it
            ' afterwards would give an invalid statement.
            If ActiveOnly Then
                SQL &= vbCrLf & "where s.Active = 1"
            End If

            SQL &= vbCrLf & "order by s.Folder"

            Dim data = conn.QueryUnsecure(SQL)

            If Not (data Is Nothing) Then
                Dim RootFolder As String = env.Setting(SettingType.Company, "GarlaLixEmailRootFolder", "")
                Dim MailSetting As MailSetting

                result = New List(Of MailSetting)

                For I = 0 To UBound(data)
                    MailSetting = New MailSetting
                    MailSetting.ID = data(I, Fields.ID)
                    MailSetting.Description = data(I, Fields.Description)
                    MailSetting.Active = data(I, Fields.Active)
                    MailSetting.AllowDuplicateRequests = data(I, Fields.AllowDuplicateRequests)
                    MailSetting.AllowDuplicateDocuments = data(I, Fields.AllowDuplicateDocuments)
                    ' The type fields start as Nothing and empty text and are filled below only
                    ' when the row holds a linked value, so a setting without a document or
                    ' request type keeps these defaults.
                    MailSetting.DocumentType = Nothing
                    MailSetting.DocumentTypeDescription = ""
                    MailSetting.Folder = data(I, Fields.Folder)
                    MailSetting.KeepRepliesTogether = data(I, Fields.KeepRepliesTogether)
                    MailSetting.RequestType = Nothing
                    MailSetting.RequestTypeDescription = ""
                    MailSetting.RootFolder = RootFolder
                    MailSetting.TrackSentItems = data(I, Fields.TrackSentItems)
                    MailSetting.UpdateDocumentInRequest = data(I, Fields.UpdateDocumentInRequest)
                    MailSetting.MarkAsRead = data(I, Fields.MarkAsRead)
                    MailSetting.CreateRequestMoment = data(I, Fields.CreateRequestMoment)
                    ' The query turns a missing fixed type's AllowScripting into 0 through IsNull,
                    ' so a setting without a document type gets False here.
                    MailSetting.AllowScripting = data(I, Fields.AllowScripting) <> 0

                    If Not (data(I, Fields.DocumentType) Is Nothing) Then
                        MailSetting.DocumentType = data(I, Fields.DocumentType)
                        MailSetting.DocumentTypeDescription = data(I, Fields.DocumentTypeDescription)
                    End If

                    If Not (data(I, Fields.RequestType) Is Nothing) Then
                        MailSetting.RequestType = data(I, Fields.RequestType)
                        ' The request type text is resolved through env.Term.String from the
                        ' absence type's DescriptionTermID, with its stored Description passed
                        ' alongside.
                        MailSetting.RequestTypeDescription = env.Term.String(data(I, Fields.RequestTypeDescriptionTermID), data(I, Fields.RequestTypeDescription))
                    End If


                    result.Add(MailSetting)
                Next
            End If


            Return result
        End Function
    End Class
End Namespace
