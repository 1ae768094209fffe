' One definition row: its IDs, title, status code, description and term ID, and an optional last
' run time.
Namespace Models
Public Class Definition
    Public Property ID As Guid
    Public Property HID As Integer
    Public Property Title As String
    Public Property StatusCode As String
    Public Property Status As String
    Public Property StatusTermID As Integer
    Public Property LastRun As Nullable(Of Date)

End Class
End Namespace
