' Mail folder from JSON. ChildFolders nests Folder objects recursively, while ChildFolderCount is
' a separate count that can be filled even when ChildFolders is absent and left Nothing.
Imports System.Collections.generic
Imports Newtonsoft.Json

Namespace Models.Mail
Public Class Folder
    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("displayName")>
    Public Property DisplayName As String
    <JsonProperty("childFolderCount")>
    Public Property ChildFolderCount As Integer
    <JsonProperty("childFolders")>
    Public Property ChildFolders As IEnumerable(Of Folder)

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
End Namespace
