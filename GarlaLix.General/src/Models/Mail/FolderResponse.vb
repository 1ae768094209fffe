' Wrapper whose "value" array deserializes into a list of mail folders.
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace Models.Mail
Public Class FolderResponse
    <JsonProperty("value")>
    Public Property Value As List(Of Folder)
End Class
End Namespace
