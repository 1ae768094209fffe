''' <summary>
''' One attachment of a template document: the file and its bytes (Nothing when the definition was
''' read without them).
''' </summary>
<Serializable()>
Public Class TemplateAttachment
    Public Property FileName As String
    Public Property Extension As String
    Public Property Document As Byte()
End Class
