Imports Exact.Core
Imports Exact.Web.UI.Controls
Imports GarlaTor.General.Models.License

''' <summary>
''' The Easy Office365 module of the GarlaTor licence: the scheduled jobs ask it before they run,
''' the settings pages show its messages.
''' </summary>
Public Module LicenseHelper
    Public Function HasValidLicense(ByRef env As Environment) As Boolean
        Dim licenseModule = New GarlaTor.General.LicenseHelper(env).GetLicenseModule(Modules.EasyO365CSSolution)
        Return licenseModule IsNot Nothing AndAlso licenseModule.IsValid
    End Function

    ''' <summary>
    ''' Returns the module's validity. Licence errors are added to errMsg, headed by a demo licence
    ''' message.
    ''' </summary>
    Public Function HasValidLicense(ByRef env As Environment, ByRef errMsg As BCErrorMessages) As Boolean
        Try
            Dim license As New GarlaTor.General.LicenseHelper(env)
            Dim licenseModule = license.GetLicenseModule(Modules.EasyO365CSSolution)
            Dim errors = license.GetLicenseModuleErrors(licenseModule)
            If errors?.Count > 0 Then
                errMsg.Errors.Add(env.Term.String(508, "Demo license"))
                For Each e As String In errors
                    errMsg.Errors.Add(e)
                Next
            End If
            Return licenseModule IsNot Nothing AndAlso licenseModule.IsValid
        Catch ex As Exception
            errMsg.Errors.Add(ex.Message)
            Return False
        End Try
    End Function
End Module
