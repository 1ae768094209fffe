' Describes a named folder holding tasks and nested child folders, forming a tree.
Namespace Models
Public Class Folder

    Public Property Name As String

    Public Property Tasks As New List(Of Task)

    Public Property ChildFolders As New List(Of Folder)

End Class
End Namespace
