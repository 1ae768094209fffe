Imports GarlaTor.General.Models.License
Imports Exact.Core

Public Class LicenseHelper

    ''' <summary>
    ''' Encrypt and Decrypt both use this initialization vector, so text only decrypts with the same
    ''' value it was encrypted with; AES requires it to be 16 bytes.
    ''' </summary>
    Private ReadOnly IV() As Byte = System.Text.Encoding.UTF8.GetBytes("ABCDEF9876543210")
    ''' <summary>
    ''' Encrypt compares the caller's key with this constant and refuses to produce license text
    ''' when they differ.
    ''' </summary>
    Private Const CALLER_KEY = "YOUR_CALLER_KEY"
    ''' <summary>
    ''' Supplies the license identity, the organisation setting holding the encrypted license,
    ''' translated terms and date formatting.
    ''' </summary>
    Private ReadOnly env As Environment

    Public Sub New(ByRef env As Environment)
        Me.env = env
    End Sub

    ''' <summary>
    ''' A SHA-256 digest is always 32 bytes, which is exactly the 256-bit AES key size, so a
    ''' password of any length yields a usable key.
    ''' </summary>
    Private Function Generate256BitKey(ByVal password As String) As Byte()
        Dim hashValue As Byte()
        Using sha256 As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            hashValue = sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(password))
        End Using
        Return hashValue
    End Function

    ''' <summary>
    ''' Combines the three identity values into one password, so changing any of them changes the
    ''' derived key and a license encrypted for one identity will not decrypt under another.
    ''' </summary>
    Private Function GeneratePassword(Name As String, LicCode As String, CustCode As String) As String
        Return $"DK-{Name}-Easy/{LicCode}\Synergy{CustCode}-DK"
    End Function
    ''' <summary>
    ''' Reverses Encrypt: it rebuilds the password from the identity, hashes it to the key,
    ''' Base64-decodes the input, decrypts it with AES and deserializes the resulting XML into a
    ''' LicenseFile.
    ''' </summary>
    Public Function Decrypt(Name As String, LicCode As String, CustCode As String, xml As String) As LicenseFile

        Dim key = GeneratePassword(Name, LicCode, CustCode)
        Dim password = Generate256BitKey(key)
        ' Despite its name, the xml argument holds Base64 ciphertext; malformed Base64 throws a
        ' FormatException here before any decryption is attempted.
        Dim licBytes = Convert.FromBase64String(xml)
        Dim licXML = DecryptStringFromBytes(licBytes, password, IV)
        Return Serializers.Xml2Object(Of LicenseFile)(licXML)
    End Function
    Private Function DecryptStringFromBytes(ByVal cipherText() As Byte, ByVal key() As Byte, ByVal iv() As Byte) As String
        ' source https://docs.microsoft.com/en-gb/dotnet/visual-basic/programming-guide/language-features/strings/how-to-encrypt-and-decrypt-strings

        ' Create an Aes object
        ' with the specified key and IV.
        Using aesAlg As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create
            ' KeySize is set before Key; the 32-byte key from Generate256BitKey matches the
            ' 256-bit size.
            aesAlg.KeySize = 256
            aesAlg.Key = key
            aesAlg.IV = iv

            ' Create an decryptor to perform the stream transform.
            Dim decryptor As System.Security.Cryptography.ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for decryption.
            Using msDecrypt As New System.IO.MemoryStream(cipherText)

                ' In Read mode, bytes are decrypted as the reader pulls them from the memory
                ' stream, and StreamReader then decodes them as UTF-8 by default.
                Using csDecrypt As New System.Security.Cryptography.CryptoStream(msDecrypt, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)

                    Using srDecrypt As New System.IO.StreamReader(csDecrypt)

                        ' Read the decrypted bytes from the decrypting stream
                        ' and place them in a string.
                        Return srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Serializes the license to XML, derives the key from the license's own Name, LicenseCode and
    ''' CustomerCode, encrypts with AES and returns Base64 text. Decrypt must later receive the same
    ''' three values. A mismatched caller key throws UnauthorizedAccessException.
    ''' </summary>
    Public Function Encrypt(ByRef lic As LicenseFile, CallerKey As String) As String
        If CallerKey <> CALLER_KEY Then
            Throw New UnauthorizedAccessException
        End If
        Dim xml = GarlaTor.General.Serializers.Object2Xml(lic, True)
        Dim key = GeneratePassword(lic.Name, lic.LicenseCode, lic.CustomerCode)
        Dim password = Generate256BitKey(key)
        Dim encryptedMessage = EncryptStringToBytes(xml, password, IV)
        ' Base64 turns the binary ciphertext into text that can be stored as the setting
        ' GetLicense reads.
        Dim encodedMessage = Convert.ToBase64String(encryptedMessage)
        Return encodedMessage
    End Function

    Private Function EncryptStringToBytes(ByVal plainText As String, ByVal key() As Byte, ByVal iv() As Byte) As Byte()
        ' source https://docs.microsoft.com/en-gb/dotnet/visual-basic/programming-guide/language-features/strings/how-to-encrypt-and-decrypt-strings
        ' Create an Aes object
        ' with the specified key and IV.
        Using aesAlg As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            aesAlg.KeySize = 256
            aesAlg.Key = key
            aesAlg.IV = iv

            ' Create an encryptor to perform the stream transform.
            Dim encryptor As System.Security.Cryptography.ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for encryption.
            Using msEncrypt As New System.IO.MemoryStream()

                Using csEncrypt As New System.Security.Cryptography.CryptoStream(msEncrypt, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)

                    ' Disposing the writer closes the CryptoStream, which writes the final padded
                    ' block, so ToArray must come after this block or the last block would be
                    ' missing; ToArray still works on a closed MemoryStream.
                    Using swEncrypt As New System.IO.StreamWriter(csEncrypt)
                        'Write all data to the stream.
                        swEncrypt.Write(plainText)
                    End Using
                    Return msEncrypt.ToArray()
                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Builds the identity from the environment's license. If the encrypted setting is blank, it
    ''' returns that identity with an empty module list. Otherwise it decrypts the setting, removes
    ''' the calendar and email entries, and adds placeholder entries for the six other modules when
    ''' they are absent.
    ''' </summary>
    Public Function GetLicense() As LicenseFile
        Dim alic As New LicenseFile With {.CustomerCode = env.License.AccountCode, .Name = env.License.Name, .LicenseCode = env.License.Number, .Modules = New List(Of LicenseModule)}
        Dim lic0 = env.Setting(SettingType.Org, "AlreTorLicense")
        If String.IsNullOrWhiteSpace(lic0) Then
            Return alic
        End If

        ' The environment's own identity is the decryption input, so a setting encrypted for a
        ' different account or license number does not decrypt.
        Dim lic = Decrypt(alic.Name, alic.LicenseCode, alic.CustomerCode, lic0)
        If lic IsNot Nothing Then
            'Easy Calendar does not exist in our backoffice as a module
            If lic.Modules.Any(Function(x) x.ModuleID = Modules.EasyO365_Calendar) Then
                ' SingleOrDefault throws if more than one entry has this ID, so duplicate calendar
                ' entries make GetLicense fail; only one entry is ever removed.
                lic.Modules.Remove(lic.Modules.SingleOrDefault(Function(x) x.ModuleID = Modules.EasyO365_Calendar))
            End If
            'Easy Email does not exist in our backoffice as a module
            If lic.Modules.Any(Function(x) x.ModuleID = Modules.EasyO365_Email) Then
                lic.Modules.Remove(lic.Modules.SingleOrDefault(Function(x) x.ModuleID = Modules.EasyO365_Email))
            End If
            If lic.Modules Is Nothing Then lic = New LicenseFile
            ' Placeholders keep default dates (the minimum Date), so Status reports them as
            ' Expired: today is past EndDate. IsValid is therefore false until real dates are
            ' supplied.
            If Not lic.Modules.Any(Function(x) x.ModuleID = Modules.EasyList) Then
                lic.Modules.Add(New LicenseModule With {.ModuleID = Modules.EasyList, .InLicense = False})
            End If
            If Not lic.Modules.Any(Function(x) x.ModuleID = Modules.EasyScript) Then
                lic.Modules.Add(New LicenseModule With {.ModuleID = Modules.EasyScript, .InLicense = False})
            End If
            If Not lic.Modules.Any(Function(x) x.ModuleID = Modules.EasyVerify) Then
                lic.Modules.Add(New LicenseModule With {.ModuleID = Modules.EasyVerify, .InLicense = False})
            End If
            If Not lic.Modules.Any(Function(x) x.ModuleID = Modules.EasyWordMerge) Then
                lic.Modules.Add(New LicenseModule With {.ModuleID = Modules.EasyWordMerge, .InLicense = False})
            End If
            If Not lic.Modules.Any(Function(x) x.ModuleID = Modules.EasySign) Then
                lic.Modules.Add(New LicenseModule With {.ModuleID = Modules.EasySign, .InLicense = False})
            End If
            If Not lic.Modules.Any(Function(x) x.ModuleID = Modules.EasyO365) Then
                lic.Modules.Add(New LicenseModule With {.ModuleID = Modules.EasyO365, .InLicense = False})
            End If

        End If
        Return lic
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no license, no modules or no entry for the ID; duplicates of
    ''' the ID make SingleOrDefault throw.
    ''' </summary>
    Public Function GetLicenseModule(ModuleID As Modules) As LicenseModule

        Dim lic = GetLicense()

        If lic Is Nothing OrElse lic.Modules Is Nothing OrElse lic.Modules.Count = 0 OrElse Not lic.Modules.Any(Function(x) x.ModuleID = ModuleID) Then Return Nothing
        Return lic.Modules.SingleOrDefault(Function(x) x.ModuleID = ModuleID)
    End Function

    ''' <summary>
    ''' Returns Nothing for a valid module; otherwise a list of messages. A module that is present
    ''' but invalid, and neither Expired nor AboutToExpire, gets an empty list without the contact
    ''' line.
    ''' </summary>
    Public Function GetLicenseModuleErrors(licmodule As LicenseModule) As List(Of String)
        If licmodule IsNot Nothing AndAlso licmodule.IsValid Then Return Nothing

        Dim lst As New List(Of String)

        If licmodule IsNot Nothing Then
            If licmodule.Status = Status.Expired Then
                ' The two placeholders receive the formatted start and end dates of the expired
                ' module.
                Dim errMsg = String.Format(env.Term.String(34381, "The license was valid from {0} until {1}."), env.FormatDateTime(licmodule.StartDate,), env.FormatDateTime(licmodule.EndDate,))
                lst.Add(errMsg)
            ElseIf licmodule.Status = Status.AboutToExpire Then
                Dim days = (licmodule.EndDate - Date.Now.Date).Days
                Dim errMsg = String.Format(env.Term.String(39643, "Your license will expire in {0} days."), days)
                lst.Add(errMsg)
            End If
        Else
            Dim errMsg = env.Term.String(33393, "No valid license installed.")
            lst.Add(errMsg)
        End If

        ' The contact line is added only after a status message. A language of exactly "NL"
        ' selects the Dutch text, and any other language gets English.
        If lst.Count > 0 Then
            If env.Term.Language = "NL" Then
                lst.Add("Neem contact op met SymeNix via office@vendor.example of met uw Exact reseller als u deze tool wilt (blijven) gebruiken.")
            Else
                lst.Add("Please contact SymeNix at office@vendor.example or your Exact reseller if you'd like to use this tool.")
            End If
        End If

        Return lst
    End Function
End Class
