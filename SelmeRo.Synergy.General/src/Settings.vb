' Reads the proxy configuration from administration settings and turns the stored proxy password
' back into plain text. The password is protected with AES, keyed by an MD5 hash of a passphrase
' built from the first license row plus the proxy user name. Encryption and decryption therefore
' only match while those values stay unchanged. Both directions share the same path through
' PassPhrase, EncryptPassword/DecryptPassword and the AES helpers.
Imports Exact.Core
Imports Exact.Data
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Public Module Settings
    Public Function GetVersion() As String
        Return My.Resources.Version
    End Function
    ''' <summary>
    ''' Returns the first license row with customer ID, name and number. It throws when the query
    ''' yields Nothing, so callers never index a missing result.
    ''' </summary>
    Private Function GetExactLicenseInfo(ByRef env As Environment)
        Dim query As QueryBuilder = New QueryBuilder(env.Connection)
        query.Top = 1
        query.Select = "CustomerID, Name, Number"
        query.From = "ExactLicense"
        Dim result As Object = env.Connection.Query(query)
        If result Is Nothing Then
            Throw New Exception("ExactLicense could not be retreived.")
        End If
        Return result
    End Function
    Public Const SETTING_REQUESTTYPE_DOSSIER As String = "AlreTorSelmeRoReqTypeDossier"
    Public Const SETTING_REQUESTTYPE_SIGNER As String = "AlreTorSelmeRoReqTypeSigner"
    Public Const SETTING_REQUESTTYPE_ERROR As String = "AlreTorSelmeRoReqTypeError"
    Public Const SETTING_PROXY_ADDRESS As String = "AlreTorSelmeRoProxyAddress"
    Public Const SETTING_PROXY_USER As String = "AlreTorSelmeRoProxyUser"
    Public Const SETTING_PROXY_PASS As String = "AlreTorSelmeRoProxyPass"
    Public Const SETTING_URL As String = "AlreTorSelmeRoURL"

    Public Const FREEFIELD_DOSSIERID As String = "FreeTextField_15"
    Public Const FREEFIELD_SIGNERID As String = "FreeTextField_15"

    ''' <summary>
    ''' Builds the result in three tiers. A blank address means no proxy. An address without a user
    ''' means a proxy with the current user's credentials. An address plus a user means explicit
    ''' credentials, with the stored password decrypted.
    ''' </summary>
    Public Function GetProxySettings(ByRef env As Environment) As SynergyProxySettings
        Dim Result As New SynergyProxySettings With {
            .UseProxy = False
        }
        Dim _Address As String = env.Setting(SettingType.Administration, SETTING_PROXY_ADDRESS)
        If Not String.IsNullOrWhiteSpace(_Address) Then
            Result.UseProxy = True
            Result.UseCurrentUser = True
            Result.Address = _Address
            Dim _UserName As String = env.Setting(SettingType.Administration, SETTING_PROXY_USER)
            If Not String.IsNullOrWhiteSpace(_UserName) Then
                Result.UseCurrentUser = False
                Result.UserName = _UserName
                Dim passEncrypted As String = env.Setting(SettingType.Administration, SETTING_PROXY_PASS)
                Result.Password = DecryptProxyPassword(env:=env, username:=_UserName, password:=passEncrypted)
            End If
        End If
        Return Result
    End Function

    Public Function EncryptProxyPassword(ByRef env As Environment, username As String, password As String) As String
        Dim lic As Object = GetExactLicenseInfo(env)
        ' The license values reach PassPhrase in the same order as in DecryptProxyPassword;
        ' changing the order in only one method would make stored passwords undecryptable.
        Return EncryptPassword(password, lic(0), lic(2), lic(1), username)
    End Function
    Public Function DecryptProxyPassword(ByRef env As Environment, username As String, password As String) As String
        ' An empty stored password decrypts to "" without querying the license table.
        If String.IsNullOrWhiteSpace(password) Then Return ""
        Dim lic As Object = GetExactLicenseInfo(env)
        Return DecryptPassword(password, lic(0), lic(2), lic(1), username)
    End Function

    Private ReadOnly Property PassPhrase(ExactCustomerCode As String, ExactLicenseCode As String, ExactCustomerName As String, UserName As String) As String
        Get
            ' Example: name "Foo ", license code "123", user "user1" and customer code " 42" give
            ' "[Foo]/[123]:[user1]+[42]". Only the name and customer code are trimmed, so spaces
            ' in the user name or license code change the key.
            Return $"[{ExactCustomerName.Trim}]/[{ExactLicenseCode}]:[{UserName}]+[{ExactCustomerCode.Trim}]"
        End Get
    End Property
    Private Function DecryptPassword(PasswordEncrypted As String, ExactCustomerID As String, ExactLicenseCode As String, ExactCustomerName As String, UserName As String) As String
        Dim Result As String = ""
        Try
            Result = AES_Decrypt(PasswordEncrypted, PassPhrase(ExactCustomerID, ExactLicenseCode, ExactCustomerName, UserName))
        Catch ex As Exception
            ' Any decryption failure, including the ApplicationException from AES_Decrypt, is
            ' replaced by this one message.
            Throw New Exception("Proxy instellingen ongeldig!")
        End Try
        Return Result
    End Function

    Private Function EncryptPassword(PasswordDecrypted As String, ExactCustomerID As String, ExactLicenseCode As String, ExactCustomerName As String, UserName As String) As String
        Return AES_Encrypt(PasswordDecrypted, PassPhrase(ExactCustomerID, ExactLicenseCode, ExactCustomerName, UserName))
    End Function
    Private Function AES_Decrypt(input As String, pass As String) As String
        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        Try
            ' The 16-byte hash is copied into a 32-byte key twice. The second copy starts at byte
            ' 15, overwriting it with hash byte 0, and byte 31 stays zero. AES_Encrypt builds the
            ' key the same way, which keeps the two directions compatible.
            Dim KeyBytes(31) As Byte
            Dim Hash() As Byte = Hash_AES.ComputeHash(Encoding.ASCII.GetBytes(pass))
            Array.Copy(Hash, 0, KeyBytes, 0, 16)
            Array.Copy(Hash, 0, KeyBytes, 15, 16)
            AES.Key = KeyBytes
            ' In ECB mode no IV is used, so the Base64 ciphertext alone is enough to decrypt.
            AES.Mode = CipherMode.ECB
            Dim DESDecrypter As ICryptoTransform = AES.CreateDecryptor
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            Return Encoding.ASCII.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            Throw New ApplicationException("License could not be decrypted. Make sure you try to import your own license file.")
        End Try
    End Function
    Private Function AES_Encrypt(input As String, pass As String) As String
        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        Try
            Dim KeyBytes(31) As Byte
            Dim Hash() As Byte = Hash_AES.ComputeHash(Encoding.ASCII.GetBytes(pass))
            Array.Copy(Hash, 0, KeyBytes, 0, 16)
            Array.Copy(Hash, 0, KeyBytes, 15, 16)
            AES.Key = KeyBytes
            AES.Mode = CipherMode.ECB
            Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor
            ' The text is ASCII-encoded here and decoded as ASCII in AES_Decrypt, so characters
            ' outside ASCII become "?" before encryption.
            Dim Buffer As Byte() = Encoding.ASCII.GetBytes(input)
            Return Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            Throw
        End Try
    End Function
End Module
