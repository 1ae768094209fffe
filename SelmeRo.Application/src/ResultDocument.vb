''' <summary>
''' One file of a completed dossier as DownloadAllDocuments returns it. SignerID is set for a
''' document that a signer uploaded.
''' </summary>
Public Class ResultDocument
    Public Enum DocumentTypes
        ZIP
        ProofDocument
        Document
        Attachment
    End Enum

    Public Property Id As Integer
    Public Property Name As String
    Public Property Filename As String
    Public Property FileSize As Integer
    Public Property DocumentType As DocumentTypes
    Public Property SignerID As Integer
    Public Property CreatedAt As DateTime
    Public Property UpdatedAt As DateTime
    Public Property Document As Byte()
End Class
