' Holds the setting and field names shared by the other modules, reads the version from the
' embedded resources, and adds licence messages to a page's message collection.
Imports System.Web
Imports Exact.Core
Imports Exact.Web.UI.Controls

Public Module Settings

    Private Const DEBUGMODE As Boolean = False

    ''' <summary>
    ''' EasyListExtension reads the application setting with this name to find the request type it
    ''' skips.
    ''' </summary>
    Public Const SETTING_REQUEST_TYPE As String = "AlreTorListRequestType"
    Public Const CATEGORY_FIELD As String = "FreeTextField_11"

    Public Function GetVersion() As String
        Return My.Resources.Version
    End Function

    Public Sub ShowLicenseErrors(ByRef env As Environment, ByRef ErrorMsg As BCErrorMessages)
        Dim licHelper As New GarlaTor.General.LicenseHelper(env)
        Dim licenseModule = licHelper.GetLicenseModule(GarlaTor.General.Models.License.Modules.EasyList)
        Dim errors As List(Of String) = licHelper.GetLicenseModuleErrors(licenseModule)
        ' A non-null list, even an empty one, adds the demo heading before the individual errors.
        If errors IsNot Nothing Then
            ErrorMsg.Errors.Add(env.Term.String(508, "Demo license"))
            For Each licenseError As String In errors
                ErrorMsg.Errors.Add(licenseError)
            Next
        End If
    End Sub

    Public Function HasEasyVerifyLicense(ByRef env As Environment) As Boolean
        Try
            ' The licence counts as present only when the check reports no demo mode. Any
            ' exception is logged and treated as no licence.
            Return Not QuavaVan.General.Settings.CheckLicense_InDemoMode(env)
        Catch ex As Exception
            env.LogError(HttpContext.Current, "EasyList: de EasyVerify-licentie kon niet worden gecontroleerd: " & ex.Message)
            Return False
        End Try
    End Function

    Public Sub ShowEasyVerifyLicenseInfo(ByRef env As Environment, ByRef InfoMsg As BCErrorMessages)
        If Not HasEasyVerifyLicense(env) Then
            ' Switching the collection to Information mode shows the notice as information rather
            ' than as an error.
            InfoMsg.Mode = BCErrorMessages.BCErrorMessagesMode.Information
            InfoMsg.Errors.Add("EasyVerify zit niet in de licentie. " &
                    "Bulkacties worden uitgevoerd met EasyVerify; daarom werkt deze functionaliteit niet: " &
                    "de actieknoppen worden niet op de EasyList getoond en de acties worden niet uitgevoerd.")
        End If
    End Sub

End Module
