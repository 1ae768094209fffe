' Plain data classes for what the service returns about a dossier, its signers and their
' documents. A Dossier holds its signers as the lighter DossierSigners type. The fuller
' DossierSigner adds attachments, progress entries and iDin details. Document and DocumentBytes
' carry file content as byte arrays. The ToString overrides give short display text built from
' these fields.
Namespace Read
    ''' <summary>
    ''' A document of a dossier as listed by the service, with its content once downloaded.
    ''' </summary>
    Public Class Document
        Public Property Id As Integer
        Public Property Name As String
        Public Property Filename As String
        Public Property FileSize As Integer
        Public Property CreatedAt As DateTime
        Public Property UpdatedAt As DateTime
        Public Property Document As Byte()
    End Class

    Public Class DocumentBytes
        Public Property MimeType As String
        Public Property FileName As String
        Public Property Document As Byte()
    End Class

    Public Class Dossier
        Public Property Id As Integer
        Public Property [Key] As String
        Public Property ExternalKey As String
        Public Property Title As String
        Public Property SigningType As Enums.SigningTypes
        Public Property SigningSequence As Enums.SigningSequences
        Public Property Status As Enums.DossierStatus
        ''' <summary>
        ''' Nullable, so a dossier lacking this timestamp holds Nothing. ExpiresAt and CreatedAt are
        ''' not nullable and default to DateTime.MinValue when unset.
        ''' </summary>
        Public Property SentAt As DateTime?
        Public Property ExpiresAt As DateTime
        Public Property CanceledAt As DateTime?
        Public Property AllSignedAt As DateTime?
        Public Property RejectedAt As DateTime?
        Public Property RejectedReason As String
        Public Property CreatedAt As DateTime
        Public Property UpdatedAt As DateTime

        ''' <summary>
        ''' This list starts as Nothing, not empty, so callers must check it before iterating.
        ''' </summary>
        Public Property Signers As List(Of DossierSigners) = Nothing
        Public Overrides Function ToString() As String
            ' For example, Id 12 and Title "Lease" give "12 - Lease - " followed by the enum
            ' member name of Status.
            Return String.Format("{0} - {1} - {2}", Id, Title, Status.ToString())
        End Function
    End Class

    ''' <summary>
    ''' This class repeats every field of DossierSigners and adds rejection, attachment, progress
    ''' and iDin data. The two classes are separate, so a field added to one is not added to the
    ''' other.
    ''' </summary>
    Public Class DossierSigner
        Public Property Id As Integer
        Public Property [Key] As String
        Public Property Email As String
        Public Property Name As String
        ''' <summary>
        ''' These defaults apply to any instance whose creator does not set Language, Role,
        ''' AllowAddFields or AuthenticationMethod.
        ''' </summary>
        Public Property Language As Enums.Languages = Enums.Languages.Dutch
        Public Property Role As Enums.SignerRoles = Enums.SignerRoles.Signer
        Public Property AllowAddFields As Boolean = False
        Public Property AuthenticationMethod As Enums.AuthenticationMethods = Enums.AuthenticationMethods.None
        Public Property Phone As String
        Public Property SignUrl As String
        Public Property RedirectUrl As String
        Public Property CreatedAt As DateTime
        Public Property UpdatedAt As DateTime
        Public Property RejectReason As String
        Public Property AttachmentMessage As String
        ''' <summary>
        ''' Attachments, Progress and iDin have no initializer and stay Nothing unless they are
        ''' assigned.
        ''' </summary>
        Public Property Attachments As List(Of DossierSignerAttachment)
        Public Property Progress As List(Of Progress)
        Public Property iDin As DossierSigneriDin

        Public Overrides Function ToString() As String
            Return Email
        End Function
    End Class

    Public Class DossierSigneriDin
        Public Property Name As String
        Public Property DateOfBirth As DateTime?
        Public Property Gender As String
        Public Property Address As String
        Public Property Phone As String
        Public Property Email As String
        Public Property Bin As String

        Public Overrides Function ToString() As String
            ' When DateOfBirth is Nothing, the null-conditional yields Nothing and String.Format
            ' prints it as empty, giving "Name (Geboren: )". The short date follows the current
            ' culture.
            Dim str As String = String.Format("{0} (Geboren: {1})", Name, DateOfBirth?.ToShortDateString())

            ' Each optional part is appended only when it is not null or whitespace, in the order
            ' Address, Phone, Email, Bin. For example, Name "A", no birth date and Phone "06" give
            ' "A (Geboren: ) (Telefoon: 06)".
            If Not String.IsNullOrWhiteSpace(Me.Address) Then
                str &= String.Format(" (Adres: {0})", Address)
            End If

            If Not String.IsNullOrWhiteSpace(Me.Phone) Then
                str &= String.Format(" (Telefoon: {0})", Me.Phone)
            End If

            If Not String.IsNullOrWhiteSpace(Me.Email) Then
                str &= String.Format(" (Email: {0})", Me.Email)
            End If

            If Not String.IsNullOrWhiteSpace(Me.Bin) Then
                str &= String.Format(" (Bin: {0})", Me.Bin)
            End If

            Return str
        End Function
    End Class

    Public Class DossierSignerAttachment
        Public Property Id As Integer
        Public Property SignerId As Integer
        Public Property Description As String
        Public Property IsOptional As Boolean
        Public Property HasDocument As Boolean
    End Class

    Public Class Progress
        Public Property Action As String
        Public Property IP As String
        Public Property Location As String
        Public Property System As String
        Public Property Value As String
        Public Property CreatedAt As DateTime

        Public Overrides Function ToString() As String
            ' The timestamp uses a 24-hour clock with seconds. A Nothing Value leaves two spaces
            ' before it.
            Return String.Format("{0} - {1} {2:yyyy-MM-dd HH:mm:ss}", Me.Action, Me.Value, Me.CreatedAt)
        End Function
    End Class

    ''' <summary>
    ''' This is the signer type held in Dossier.Signers.
    ''' </summary>
    Public Class DossierSigners
        Public Property Id As Integer
        Public Property [Key] As String
        Public Property Email As String
        Public Property Name As String
        Public Property Language As Enums.Languages = Enums.Languages.Dutch
        Public Property Role As Enums.SignerRoles = Enums.SignerRoles.Signer
        Public Property AllowAddFields As Boolean = False
        Public Property AuthenticationMethod As Enums.AuthenticationMethods = Enums.AuthenticationMethods.None
        Public Property Phone As String
        Public Property SignUrl As String
        Public Property RedirectUrl As String
        Public Property CreatedAt As DateTime
        Public Property UpdatedAt As DateTime

        Public Overrides Function ToString() As String
            Return Email
        End Function
    End Class

End Namespace
