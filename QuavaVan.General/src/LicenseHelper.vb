' Checks the EasyVerify license module, adding license messages to the caller's error list and
' returning False instead of throwing when the check fails.
Imports Exact.Common
Imports Exact.Core
Imports Exact.Web.UI.Controls
Imports GarlaTor.General

Public Module LicenseHelper
    Public Function HasValidLicense(ByRef env As Environment, ByRef errMsg As BCErrorMessages) As Boolean
        Try
            Dim license As New GarlaTor.General.LicenseHelper(env)
            Dim licenseModule As GarlaTor.General.Models.License.LicenseModule = license.GetLicenseModule(GarlaTor.General.Models.License.Modules.EasyVerify)
            Dim errors As List(Of String) = license.GetLicenseModuleErrors(licenseModule)
            ' A null error list counts as empty. Otherwise term 508 heads the messages, which are
            ' added even when the module is still valid.
            If errors?.Count > 0 Then
                errMsg.Errors.Add(env.Term.String(508, "Demo license"))
                For Each err As String In errors
                    errMsg.Errors.Add(err)
                Next
            End If
            Return licenseModule IsNot Nothing AndAlso licenseModule.IsValid
        Catch ex As Exception
            errMsg.Errors.Add(ex.Message)
            Return False
        End Try
    End Function
End Module
