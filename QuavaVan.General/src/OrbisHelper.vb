Imports System.Security.Cryptography

''' <summary>
''' EncryptOrbisValue and DecryptOrbisValue both use the key derived from PassPhraseOrbis, so a
''' stored value decrypts only under the same passphrase.
''' </summary>
Public Module OrbisHelper

    Private ReadOnly Property PassPhraseOrbis() As String
        Get
            Return "ORBIS_PASSPHRASE_PLACEHOLDER"
        End Get
    End Property


    Private Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim decrypted As String = ""
        Try
            ' The 32-byte key holds the 16-byte MD5 digest at bytes 0–15, then a second copy from
            ' byte 15, so byte 15 becomes digest byte 0 and byte 31 stays 0.
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            ' ECB takes no IV, so decryption needs only the same key.
            AES.Mode = Security.Cryptography.CipherMode.ECB
            Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateDecryptor
            ' Input must be Base64 from AES_Encrypt; bad Base64, a wrong key or bad padding throws
            ' to the caller.
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            decrypted = System.Text.Encoding.UTF8.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            Throw
        End Try
        Return decrypted
    End Function

    Public Function EncryptOrbisValue(value As String) As String
        Return AES_Encrypt(value, PassPhraseOrbis)
    End Function

    Public Function DecryptOrbisValue(value As String) As String
        ' Unset or blank settings come back as an empty string without decrypting.
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Return AES_Decrypt(value, PassPhraseOrbis)
    End Function

    Private Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String


        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim encrypted As String = ""
        Try
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = CipherMode.ECB
            Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor
            ' UTF-8 bytes are padded to whole 16-byte blocks, so a 5-character ASCII value gives
            ' 16 encrypted bytes and 24 Base64 characters.
            Dim Buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            encrypted = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            Throw
        End Try
        Return encrypted
    End Function

End Module
