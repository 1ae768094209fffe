' A named group of definitions with its display order, title term, and creation and modification
' audit fields, plus the definitions listed in it.
Namespace Models
Public Class DefinitionGroup
    Public Property ID As Guid
    Public Property HID As Integer
    Public Property Title As String
    Public Property TitleTermID As Integer
    Public Property Description As String
    Public Property DisplayOrder As Integer
    Public Property Syscreated As DateTime
    Public Property Syscreator As Integer
    Public Property Sysmodified As DateTime
    Public Property Sysmodifier As Integer
    Public Property Sysguid As Guid
    Public Property Definitions As List(Of Definition)
End Class
End Namespace
