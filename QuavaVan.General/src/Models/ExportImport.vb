Namespace Models
    ''' <summary>
    ''' The content of an export file: the rules and the categories that they use.
    ''' </summary>
    Public Class ExportImport
        Public Property Verifications As New List(Of Verification)
        Public Property Categories As New List(Of GarlaTor.General.Models.Category)
    End Class
End Namespace
