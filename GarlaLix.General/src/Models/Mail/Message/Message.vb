' Classes that Newtonsoft.Json maps to and from an OData-style mail message payload, with
' JsonProperty attributes giving the wire names. MessageResponse holds one page of Message objects
' and the links for the next page or delta round, plus error and request fields that calling code
' fills in, since the serializer skips them. Each Message nests Recipient, ItemBody, FollowupFlag
' and header objects. A delta entry marked "@removed" sets Removed. The ToString overrides give
' short display text.
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace Models.Mail.Message
    
    Public Class Message
        <JsonProperty("bccRecipients")>
        Public Property BccRecipients As List(Of Recipient)
        <JsonProperty("body")>
        Public Property Body As ItemBody
        <JsonProperty("bodyPreview")>
        Public Property BodyPreview As String
        <JsonProperty("ccRecipients")>
        Public Property CcRecipients As List(Of Recipient)
        <JsonProperty("changeKey")>
        Public Property ChangeKey As String
        <JsonProperty("conversationId")>
        Public Property ConversationId As String
        <JsonProperty("conversationIndex")>
        Public Property ConversationIndex As Byte()
        ''' <summary>
        ''' A missing key leaves this non-nullable value at its default; the same applies to the
        ''' other DateTimeOffset properties here.
        ''' </summary>
        <JsonProperty("createdDateTime")>
        Public Property CreatedDateTime As DateTimeOffset
        <JsonProperty("flag")>
        Public Property Flag As FollowupFlag
        <JsonProperty("from")>
        Public Property From As Recipient
        <JsonProperty("hasAttachments")>
        Public Property HasAttachments As Boolean?

        ''' <summary>
        ''' Has no attribute, so Newtonsoft matches it by the property name itself,
        ''' case-insensitively on read, and writes it as "Attachments".
        ''' </summary>
        Public Property Attachments As List(Of MessageAttachment)

        <JsonProperty("id")>
        Public Property Id As String
        <JsonProperty("importance")>
        Public Property Importance As String
        <JsonProperty("inferenceClassification")>
        Public Property InferenceClassification As String
        <JsonProperty("internetMessageHeaders")>
        Public Property InternetMessageHeaders As List(Of InternetMessageHeader)
        <JsonProperty("internetMessageId")>
        Public Property InternetMessageId As String
        <JsonProperty("isDeliveryReceiptRequested")>
        Public Property IsDeliveryReceiptRequested As Boolean?
        <JsonProperty("isDraft")>
        Public Property IsDraft As Boolean?
        <JsonProperty("isRead")>
        Public Property IsRead As Boolean?
        <JsonProperty("isReadReceiptRequested")>
        Public Property IsReadReceiptRequested As Boolean?
        <JsonProperty("lastModifiedDateTime")>
        Public Property LastModifiedDateTime As DateTimeOffset
        <JsonProperty("parentFolderId")>
        Public Property ParentFolderId As String
        <JsonProperty("receivedDateTime")>
        Public Property ReceivedDateTime As DateTimeOffset
        <JsonProperty("replyTo")>
        Public Property ReplyTo As List(Of Recipient)
        <JsonProperty("sender")>
        Public Property Sender As Recipient
        <JsonProperty("sentDateTime")>
        Public Property SentDateTime As DateTimeOffset
        <JsonProperty("subject")>
        Public Property Subject As String
        <JsonProperty("toRecipients")>
        Public Property ToRecipients As List(Of Recipient)

        <JsonProperty("uniqueBody")>
        Public Property UniqueBody As ItemBody
        <JsonProperty("webLink")>
        Public Property WebLink As String

        ''' <summary>
        ''' Ignored by the serializer in both directions, so only code outside the JSON mapping can
        ''' fill it.
        ''' </summary>
        <JsonIgnore>
        Public Property EMLfile As Byte()

        <JsonProperty("@removed")>
        Public Property Removed As Removed

        <JsonIgnore>
        Public ReadOnly Property IsRemoved As Boolean
            Get
                ' AndAlso stops the reason check when Removed is Nothing. Only an entry whose
                ' reason compares equal to "deleted" counts as removed.
                Return Me.Removed IsNot Nothing AndAlso Me.Removed.reason = "deleted"
            End Get
        End Property

        ''' <summary>
        ''' These three are neither ignored nor renamed, so they are written under their own names,
        ''' underscore included, and are filled on read only by keys with those names.
        ''' </summary>
        Public Property _ThreadIndex As String
        Public Property _References As String
        Public Property _InReplyTo As String

        ''' <summary>
        ''' Ignored, so serializing a Message does not embed this stored text.
        ''' </summary>
        <JsonIgnore>
        Public Property _RawJson As String

        Public Overrides Function ToString() As String
            ' A blank or whitespace-only subject falls back to the base ToString, which returns
            ' the type name.
            If Not String.IsNullOrWhiteSpace(Subject) Then
                Return Subject
            Else
                Return MyBase.ToString
            End If
        End Function
    End Class

    Public Class Removed
        Public Property reason As String
    End Class

    Public Class Recipient
        <JsonProperty("emailAddress")>
        Public Property EmailAddress As EmailAddress

        Public Overrides Function ToString() As String
            ' Returns an empty string instead of Nothing, so callers can join recipients without
            ' null checks.
            If Me.EmailAddress Is Nothing Then
                Return ""
            Else
                Return Me.EmailAddress.ToString
            End If
        End Function
    End Class

    Public Class EmailAddress
        <JsonProperty("name")>
        Public Property Name As String
        <JsonProperty("address")>
        Public Property Address As String

        Public Overrides Function ToString() As String
            If String.IsNullOrWhiteSpace(Name) Then
                Return Address
            Else
                Return $"{Name} <{Address}>"
            End If
        End Function
    End Class

    Public Class ItemBody
        <JsonProperty("contentType")>
        Public Property ContentType As String
        <JsonProperty("content")>
        Public Property Content As String
    End Class

    Public Class DateTimeWithZone
        ''' <summary>
        ''' The brackets escape the name DateTime. TimeZone is kept as a separate string and is not
        ''' applied to this value.
        ''' </summary>
        <JsonProperty("dateTime")>
        Public Property [DateTime] As DateTimeOffset?
        <JsonProperty("timeZone")>
        Public Property TimeZone As String
    End Class

    Public Class FollowupFlag
        <JsonProperty("status")>
        Public Property Status As String
        <JsonProperty("startDateTime")>
        Public Property StartDateTime As DateTimeWithZone
        <JsonProperty("dueDateTime")>
        Public Property DueDateTime As DateTimeWithZone
        <JsonProperty("completedDateTime")>
        Public Property CompletedDateTime As DateTimeWithZone
    End Class

    Public Class InternetMessageHeader
        <JsonProperty("name")>
        Public Property Name As String
        <JsonProperty("value")>
        Public Property Value As String
        Public Overrides Function ToString() As String
            ' A header "X-Tag" with an empty value prints "X-Tag"; with value "1" it prints "X-Tag
            ' = 1".
            If String.IsNullOrWhiteSpace(Value) Then
                Return Name
            Else
                Return $"{Name} = {Value}"
            End If
        End Function
    End Class

    Public Class MessageResponse

        <JsonProperty("value")>
        Public Property Value As List(Of Message)
        ''' <summary>
        ''' These two links come from the response body. To keep paging, callers follow NextLink
        ''' until it is absent, and DeltaLink is kept for the next delta round.
        ''' </summary>
        <JsonProperty("@odata.nextLink")>
        Public Property NextLink As String
        <JsonProperty("@odata.deltaLink")>
        Public Property DeltaLink As String

        ''' <summary>
        ''' None of these error and context fields appear in the JSON. They start empty, apart from
        ''' ErrorOccured, which starts False, until the requesting code sets them.
        ''' </summary>
        <JsonIgnore>
        Public Property ErrorOccured As Boolean = False
        <JsonIgnore>
        Public Property ErrorCode As String
        <JsonIgnore>
        Public Property ErrorMessage As String

        <JsonIgnore>
        Public Property RequestID As String
        <JsonIgnore>
        Public Property DocumentID As String

        <JsonIgnore>
        Public Property FolderName As String

    End Class

    Public Class InternetMessageHeaderResponse

        <JsonProperty("@odata.context")>
        Public Property odatacontext As String
        <JsonProperty("@odata.etag")>
        Public Property odataetag As String
        ''' <summary>
        ''' Unlike the attributed properties, these two are matched to JSON keys only by their own
        ''' names.
        ''' </summary>
        Public Property id As String
        Public Property internetMessageHeaders As List(Of InternetMessageHeader)

    End Class

End Namespace
