Namespace Create
    ''' <summary>
    ''' A dossier to send for signing: its documents, attachments and signers. ExternalKey holds
    ''' the dossier request's HID.
    ''' </summary>
    Public Class Dossier
        <SelmeRoValidation(Mandatory:=True)>
        Public Property Title As String
        Public Property Subject As String
        Public Property Message As String
        Public Property Comment As String
        Public Property ExternalKey As String
        Public Property SigningSequence As Enums.SigningSequences
        <SelmeRoValidation(Mandatory:=True, MinimumValue:=1, MaximumValue:=9)>
        Public Property TermCount As Integer
        Public Property TermPeriod As Enums.TermPeriods
        Public Property BackgroundColorFields As Enums.BackgroundColorsFields
        Public Property Signers As List(Of Signer)
        Public Property Documents As List(Of Document)
        Public Property Attachments As List(Of Attachment)
    End Class

    ''' <summary>
    ''' A document to be signed.
    ''' </summary>
    Public Class Document
        <SelmeRoValidation(Mandatory:=True)>
        Public Property FileName As String
        <SelmeRoValidation(Mandatory:=True)>
        Public Property Body As Byte()
    End Class

    ''' <summary>
    ''' A document sent along for reading only, such as the terms and conditions.
    ''' </summary>
    Public Class Attachment
        <SelmeRoValidation(Mandatory:=True)>
        Public Property FileName As String
        <SelmeRoValidation(Mandatory:=True)>
        Public Property Body As Byte()
        Public Property Type As Enums.AttachmentTypes
    End Class

    ''' <summary>
    ''' One signer. ExternalKey holds the ID of the signer's own request.
    ''' </summary>
    Public Class Signer
        Public Property Name As String
        <SelmeRoValidation(Mandatory:=True)>
        Public Property Email As String
        Public Property Phone As String
        Public Property Role As Enums.SignerRoles
        Public Property AuthenticationMethod As Enums.AuthenticationMethods
        Public Property Language As Enums.Languages
        Public Property Subject As String
        Public Property Message As String
        Public Property RedirectUrl As String
        Public Property AttachmentMessage As String
        Public Property ExternalKey As String
        Public Property AllowAddFields As Boolean
        Public Property Fields As List(Of SignerField)
        Public Property Attachments As List(Of AttachmentsRequest)
    End Class

    ''' <summary>
    ''' A field that the signer fills in; Name is the tag in the document.
    ''' </summary>
    Public Class SignerField
        <SelmeRoValidation(Mandatory:=True)>
        Public Property Name As String
        Public Property Type As Enums.FieldTypes
        Public Property FieldGroup As String
        Public Property Mandatory As Boolean
    End Class

    ''' <summary>
    ''' A document that the signer is asked to upload.
    ''' </summary>
    Public Class AttachmentsRequest
        <SelmeRoValidation(Mandatory:=True)>
        Public Property Description As String
        Public Property Mandatory As Boolean
    End Class
End Namespace
