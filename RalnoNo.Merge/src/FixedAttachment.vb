' FixedAttachment describes a titled set of binary documents that is always attached, with a merge
' type saying whether they are merged or kept as files. Both kinds are set through their stored
' string codes, which are validated and mapped onto the XmlIgnore enum properties.
Imports System.Xml.Serialization
Imports RalnoNo.Actions

<Serializable()> _
Public Class FixedAttachment
#Region "Private vars"
    Private mAttachmentTypeAsString As String
    Private mAttachmentMergeTypeAsString As String
#End Region

#Region "Public Properties"
    Public Property ID As String
    Public Property HID As Integer
    Public Property Title As String
    Public Property Attachments As List(Of BinaryDocument)
    <XmlIgnore()>
    Public Property AttachmentType As AttachmentTypes
    <XmlIgnore()>
    Public Property AttachmentMergeType As AttachmentMergeTypes
#End Region

    Public Enum AttachmentMergeTypes
        Mergeable
        File
    End Enum

    Public Enum AttachmentTypes
        Always
    End Enum


#Region "Properties"
    Public Property AttachmentTypeAsString As String
        Get
            Return mAttachmentTypeAsString
        End Get
        Set(ByVal Value As String)
            ' "A" is the only accepted type code; any other value throws before the stored string
            ' changes, so the previous value is kept.
            If Value = "A" Then
                AttachmentType = AttachmentTypes.Always
            Else
                Throw New Exception("Unknown attachment type: " & Value)
            End If
            mAttachmentTypeAsString = Value
        End Set
    End Property

    Public Property AttachmentMergeTypeAsString As String
        Get
            Return mAttachmentMergeTypeAsString
        End Get
        Set(ByVal Value As String)
            ' A missing or blank code counts as Mergeable, and that blank value is still stored as
            ' is; for example "" gives Mergeable and "F" gives File.
            If String.IsNullOrWhiteSpace(Value) OrElse Value = "M" Then
                AttachmentMergeType = AttachmentMergeTypes.Mergeable
            ElseIf Value = "F" Then
                AttachmentMergeType = AttachmentMergeTypes.File
            Else
                ' Because the check runs first, a rejected code such as "X" leaves both the enum
                ' and the stored string as they were.
                Throw New Exception("Unknown attachment merge type: " & Value)
            End If
            mAttachmentMergeTypeAsString = Value
        End Set
    End Property
#End Region

End Class
