' Maps attachment JSON onto typed properties through Newtonsoft attributes that bind each
' camelCase key to its member, while MessageAttachmentResponse takes the attachment array found
' under "value"; ToString gives a display label.
Imports Newtonsoft.Json

Namespace Models.Mail.Message

    Public Class MessageAttachment
        <JsonProperty("contentType")>
        Public Property ContentType As String
        <JsonProperty("id")>
        Public Property Id As String
        <JsonProperty("isInline")>
        Public Property IsInline As Boolean?
        <JsonProperty("lastModifiedDateTime")>
        Public Property LastModifiedDateTime As DateTimeOffset
        <JsonProperty("name")>
        Public Property Name As String
        <JsonProperty("size")>
        Public Property Size As Integer
        <JsonProperty("contentId")>
        Public Property ContentId As String
        <JsonProperty("contentLocation")>
        Public Property ContentLocation As String
        ''' <summary>
        ''' Content stays as the raw JSON text; nothing here decodes it.
        ''' </summary>
        <JsonProperty("contentBytes")>
        Public Property ContentBytes As String

        Public Overrides Function ToString() As String
            ' Whitespace-only names also fall back, so "  " yields ContentType, which may itself
            ' be Nothing.
            If Not String.IsNullOrWhiteSpace(Name) Then Return Name

            Return ContentType
        End Function
    End Class

    Public Class MessageAttachmentResponse
        <JsonProperty("value")>
        Public Property Value As List(Of MessageAttachment)
    End Class
End Namespace
