' Checks licensing, contact data and a signing dossier before use. SelmeRoIsLicensed reports
' license problems into a message list that the caller supplies. DossierIsValid gathers every
' dossier problem into one text and throws it as a single exception, using IsValidPhoneNumber for
' SMS signers. SettingsOK only checks that a usable connection row exists, and IsValidEmail checks
' the shape around "@" and ".".
Imports Exact.Core
Imports Exact.Web.UI.Controls
Imports GarlaTor.General
Imports SelmeRo.Models.Create
Imports SelmeRo.Models.Enums

Public Module Validators
    ''' <summary>
    ''' Returns True only when the module exists, is valid and is in the license. Otherwise it
    ''' returns False. If errMsg is given and the helper reports at least one error, it also adds a
    ''' "Demo license" line followed by each error.
    ''' </summary>
    Public Function SelmeRoIsLicensed(ByRef env As Environment, ByRef errMsg As BCErrorMessages) As Boolean
        Dim licenseHelper As LicenseHelper = New LicenseHelper(env:=env)
        Dim license As GarlaTor.General.Models.License.LicenseModule = licenseHelper.GetLicenseModule(GarlaTor.General.Models.License.Modules.EasySign)
        If license IsNot Nothing AndAlso license.IsValid AndAlso license.InLicense Then
            Return True
        Else
            If errMsg IsNot Nothing Then
                Dim Errors As List(Of String) = licenseHelper.GetLicenseModuleErrors(license)
                If Errors IsNot Nothing Then
                    If Errors.Count > 0 Then
                        errMsg.Errors.Add(env.Term.String(508, "Demo license"))
                        For Each LicenseMsg In Errors
                            errMsg.Errors.Add(LicenseMsg)
                        Next
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Public Function IsValidPhoneNumber(Number As String) As Boolean
        If String.IsNullOrWhiteSpace(Number) Then
            Return False
        End If
        ' The raw length is checked first, and again after cleanup, because turning "+" into "00"
        ' adds a character.
        If Number.Length > 20 Then Return False
        If Number.StartsWith("+") Then
            ' Example: "+31 (6) 12-34" becomes "0031 (6) 12-34", then "003161234" after stripping,
            ' which is 9 digits and passes.
            Number = "00" & Number.Substring(1) '00 is international start number
        End If
        Number = Number.Replace("(", "")
        Number = Number.Replace(")", "")
        Number = Number.Replace("-", "")
        Number = Number.Replace("/", "")
        Number = Number.Replace(" ", "")
        Number = Number.Trim
        If Number.Length < 3 Then Return False
        If Number.Length > 20 Then Return False
        Dim Digit As Integer
        ' Every remaining character must parse as a digit, so letters or other punctuation such as
        ' "." fail.
        For i As Integer = 0 To Number.Length - 1
            If Not Integer.TryParse(Number.Substring(i, 1), Digit) Then
                Return False
            End If
        Next
        Return True
    End Function
    Public Function IsValidEmail(Mail As String) As Boolean
        If String.IsNullOrWhiteSpace(Mail) Then Return False
        Dim pos As Integer = Mail.IndexOf("@")
        ' The result is -1 when "@" is missing and 0 when it is the first character; both are
        ' rejected.
        If pos < 1 Then Return False
        If pos + 3 > Mail.Length OrElse Mail.IndexOf(".", pos + 3) < 1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns normally when the dossier is valid. Otherwise it throws one exception whose message
    ''' lists every problem on its own line under a "Validation error" heading.
    ''' </summary>
    Public Sub DossierIsValid(ByRef env As Environment, ByRef dossier As Dossier)
        Dim Message As String = ""
        If String.IsNullOrWhiteSpace(dossier.Title) Then
            Message &= vbCrLf & env.Term.ConstructTerm(1795, "Mandatory", 4243, ":Description")
        End If
        If dossier.Signers Is Nothing OrElse dossier.Signers.Count = 0 Then
            Message &= vbCrLf & env.Term.ConstructTerm(1795, "Mandatory", 0, ":Ondertekenaars")
        Else
            If Not dossier.Signers.Exists(Function(x) x.Role = SignerRoles.Signer) Then
                Message &= vbCrLf & env.Term.ConstructTerm(1795, "Mandatory", 0, ":Role ondertekenaar")
            End If
            ' When any approver exists, or any signer may add fields, the signing sequence must be
            ' Sequential.
            If (dossier.Signers.Exists(Function(x) x.Role = SignerRoles.Approver) OrElse dossier.Signers.Exists(Function(x) x.AllowAddFields)) And dossier.SigningSequence <> SigningSequences.Sequential Then
                Message &= vbCrLf & env.Term.ConstructTerm(1795, "Mandatory", 0, ":Volgorde van ondertekenaars moet gelijk zijn aan Sequential")
            End If

            If dossier.Signers IsNot Nothing Then
                ' Only signers with the Signer role count toward the limit of 10; other roles are
                ' not capped here.
                If dossier.Signers.Where(Function(x) x.Role = SignerRoles.Signer).Count > 10 Then
                    Message &= vbCrLf & env.Term.String(0, "Aantal ondertekenaars mag maximaal 10 zijn")
                End If
                For Each signer In dossier.Signers.Where(Function(x) x.Role = SignerRoles.Signer)
                    ' A signer passes when allowed to add fields or when having at least one
                    ' Signature field. The loop stops at the first signer that fails, so this
                    ' message appears at most once.
                    Dim HasSignaureField As Boolean = False
                    If signer.AllowAddFields Then
                        HasSignaureField = True
                    End If
                    If Not HasSignaureField AndAlso signer.Fields IsNot Nothing Then
                        For Each Field In signer.Fields
                            If Field.Type = FieldTypes.Signature Then
                                HasSignaureField = True
                                Exit For
                            End If
                        Next
                    End If
                    If Not HasSignaureField Then
                        Message &= vbCrLf & env.Term.ConstructTerm(1795, "Mandatory", 0, ":Gebruik handtekening")
                        Exit For
                    End If
                Next
            End If
            Dim AllMails As New List(Of String)
            For Each Signer In dossier.Signers
                If String.IsNullOrWhiteSpace(Signer.Email) Then
                    Message &= vbCrLf & env.Term.String(0, "E-mail adres ontbreekt bij: " & Signer.Name)
                End If
                ' A missing address counts as "", and lowercasing makes the duplicate check
                ' case-insensitive.
                Dim SignerMail As String = If(Signer.Email, "").ToLower
                If Not AllMails.Contains(SignerMail) Then AllMails.Add(SignerMail)

                ' Phone numbers are only checked for Signer-role signers who authenticate by SMS.
                If Signer.Role = SignerRoles.Signer AndAlso Signer.AuthenticationMethod = AuthenticationMethods.SMS Then
                    If String.IsNullOrWhiteSpace(Signer.Phone) Then
                        Message &= vbCrLf & env.Term.String(0, "Telefoon ontbreekt bij: " & Signer.Name)
                    Else
                        If Signer.Phone.Length > 20 Then
                            Message &= vbCrLf & env.Term.String(0, "Telefoonnummer te lang bij: " & Signer.Name)
                        ElseIf Not IsValidPhoneNumber(Signer.Phone) Then
                            Message &= vbCrLf & env.Term.String(0, "Telefoonnummer ongeldig bij: " & Signer.Name)
                        End If
                    End If
                End If
            Next
            If AllMails.Count <> dossier.Signers.Count Then
                Message &= vbCrLf & env.Term.String(0, "Alle e-mail adressen moeten uniek zijn.")
            End If


        End If
        If dossier.Documents Is Nothing OrElse dossier.Documents.Count = 0 Then
            Message &= vbCrLf & env.Term.ConstructTerm(1795, "Mandatory", 7226, ":Document")
        Else
            For Each Doc In dossier.Documents
                ' Each document with an empty body adds the same line, so this message can repeat.
                If Doc.Body Is Nothing OrElse Doc.Body.Length = 0 Then
                    Message &= vbCrLf & env.Term.ConstructTerm(1795, "Mandatory", 7226, ":Document")
                End If
            Next
        End If

        If Message.Length > 0 Then
            Message = env.Term.String(33814, "Validation error") & vbCrLf & Message
            Throw New Exception(Message)
        End If
    End Sub

    Public Function SettingsOK(ByRef env As Environment) As Boolean
        ' The query yields Nothing when no row has a positive ClientId and a non-null Secret; any
        ' single matching row is enough.
        If env.Connection.QueryUnsecure("select top 1 1 from [dbo].[SelmeRoConnections] where [ClientId] > 0 and [Secret] is not null") Is Nothing Then
            Return False
        End If
        Return True
    End Function
End Module
