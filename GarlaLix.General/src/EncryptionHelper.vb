Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts the connection info and token kept in GarlaLixConnections. The current format is
''' "v2:" followed by Base64 of a random IV and the AES-256-CBC cipher text, with a key derived from
''' the pass key (PBKDF2). The legacy format, without the prefix, is Base64 of AES-256-CBC with the
''' SHA-256 of the pass key as key and a zero IV; a legacy value is still read.
''' </summary>
Public Module EncryptionHelper
    Private Const PREFIX As String = "v2:"
    Private ReadOnly Salt As Byte() = Encoding.UTF8.GetBytes("GarlaLix.General.Connections")

    Public Function IsLegacyFormat(value As String) As Boolean
        Return Not String.IsNullOrEmpty(value) AndAlso Not value.StartsWith(PREFIX)
    End Function

    Public Function EncryptValue(plain As String, passKey As String, conn As Exact.Data.EDLConnection) As String
        Using aes = CreateAes(passKey)
            aes.GenerateIV()
            Dim data = Encoding.UTF8.GetBytes(If(plain, ""))
            Dim cipher = aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
            Return PREFIX & Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
        End Using
    End Function

    Public Function DecryptValue(value As String, passKey As String, conn As Exact.Data.EDLConnection) As String
        If String.IsNullOrEmpty(value) Then Return value
        If IsLegacyFormat(value) Then
            Using aes As Aes = Aes.Create()
                aes.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(passKey))
                aes.IV = New Byte(15) {}
                Dim data = Convert.FromBase64String(value)
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
            End Using
        End If
        Dim bytes = Convert.FromBase64String(value.Substring(PREFIX.Length))
        Using aes = CreateAes(passKey)
            aes.IV = bytes.Take(16).ToArray()
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(bytes, 16, bytes.Length - 16))
        End Using
    End Function

    Private Function CreateAes(passKey As String) As Aes
        Dim aes As Aes = Aes.Create()
        aes.Key = New Rfc2898DeriveBytes(passKey, Salt, 10000).GetBytes(32)
        Return aes
    End Function
End Module
