' Body for creating a file attachment. The "@odata.type" property defaults to the file-attachment
' type string, so callers set only name, content and content type.
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class EventAttachmentCreate
	<JsonProperty("@odata.type")>
    Public Property odatatype As String = "#microsoft.graph.fileAttachment"
	<JsonProperty("name")>
    Public Property Name As String
	<JsonProperty("contentBytes")>
    Public Property ContentBytes As String
    <JsonProperty("contentType")>
    Public Property ContentType As String
End Class
End Namespace
