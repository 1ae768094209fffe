Imports System.Xml.Serialization

Namespace Models.License
    ''' <summary>
    ''' Name, LicenseCode and CustomerCode together form the encryption password; Modules holds
    ''' per-module license entries.
    ''' </summary>
    Public Class LicenseFile
        Public Property LicenseCode As String
        Public Property CustomerCode As String
        Public Property Name As String
        Public Property Modules As List(Of LicenseModule)
    End Class
End Namespace
