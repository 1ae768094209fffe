' Handles the page where administrators view and replace the application's license file. On load,
' UpdateLicense runs first and saves any uploaded file, then ShowCurrent reads the stored license
' back and fills the form and the currentLicense field. The module grid's data callback,
' ModulesOnGetData, reads that field to build one row per module. Option Compare Text makes string
' comparisons case-insensitive, so the "NL" language check also matches lowercase codes.
Option Compare Text

Imports GarlaTor.General

Public Class GarlaTorLicense
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Stays Nothing until ShowCurrent runs. ModulesOnGetData depends on ShowCurrent having filled
    ''' it first.
    ''' </summary>
    Private currentLicense As GarlaTor.General.Models.License.LicenseFile = Nothing

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.MultiBrowserSupport = True
        Me.AppSecurityLevel = 10
        Me.AppUserLicenseType = Exact.Common.UserLicenseType.Unlimited
        Me.IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Hiding the controls only changes what non-admins see. UpdateLicense checks env.IsAdmin
        ' again before saving anything.
        If (Not env.IsAdmin) Then
            btnSave.Visible = False
            crUpdate.Visible = False
        End If

        hdrProps.InnerHTML = $"<b>{term.String(3823, "Version")}:</b> {General.Consts.GetVersion()}"

        ' The order matters. Updating before showing means a license saved in this postback is the
        ' one read back and displayed.
        Me.UpdateLicense()
        Me.ShowCurrent()
    End Sub

    ''' <summary>
    ''' Saves an uploaded license only on an admin postback. Any failure to read or decrypt the file
    ''' is reported as an invalid license, and in that case nothing is stored.
    ''' </summary>
    Private Sub UpdateLicense()
        If IsPostBack AndAlso env.IsAdmin Then
            If NewLicFile.Value IsNot Nothing Then
                Dim file = Me.Request.Files("NewLicFile")
                Dim fileSize As Integer
                ' If no file was posted, fileSize stays 0, so a missing upload gets the same
                ' "mandatory" message as an empty file.
                If Not IsNothing(file) Then
                    fileSize = file.ContentLength
                End If
                If fileSize = 0 Then
                    errLicense.Errors.Add($"{ term.String(1795, "Mandatory")}: {term.String(8586, "File")}")
                Else
                    Try
                        ' VB array bounds are inclusive, so fileSize - 1 gives exactly fileSize
                        ' bytes. For example, a 512-byte upload gives indexes 0 to 511.
                        Dim fileData As Byte() = New Byte(fileSize - 1) {}
                        file.InputStream.Read(fileData, 0, fileSize)
                        Dim sLicense As String = System.Text.Encoding.UTF8.GetString(fileData)
                        ' Test file
                        Dim licHelper = New General.LicenseHelper(Me.env)
                        ' The decrypted result is not used. The call acts as a validity test: if
                        ' it throws, the catch below reports an invalid file and the setting line
                        ' is never reached.
                        Dim license = licHelper.Decrypt(Me.env.License.Name, Me.env.License.Number, Me.env.License.AccountCode, sLicense)
                        ' Save the file to database
                        Me.env.Setting(Exact.Core.SettingType.Global, "AlreTorLicense") = sLicense
                        errLicense.Errors.Add(Me.term.String(43486, "License update successful"))
                        errLicense.Mode = Exact.Web.UI.Controls.BCErrorMessages.BCErrorMessagesMode.Information

                        ' Remove all sessions
                        Try
                            ' Clears every item in the current session. Errors here are swallowed
                            ' so that a saved license still reports success.
                            Session.Clear()
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        errLicense.Errors.Add(Me.term.String(43673, "Invalid license file."))
                    End Try

                End If
            End If

        End If
    End Sub

    Private Sub ShowCurrent()
        Dim licHelper = New General.LicenseHelper(Me.env)
        ' The license comes from the helper's stored copy, which includes a file saved earlier in
        ' this same request.
        currentLicense = licHelper.GetLicense()

        If Me.term.Language = "NL" Then
            RequestLicense.Value = $"Vraag een licentie aan door bovenstaande informatie te mailen aan office@vendor.example"
        Else
            RequestLicense.Value = $"Request a license by sending the above information by mail to office@vendor.example"
        End If

        ' With no stored license, the form shows the environment's own license identity, and the
        ' request panel is shown so the user can ask for a license.
        If currentLicense Is Nothing Then
            AccountCode.Value = Me.env.License.AccountCode
            LicenseCode.Value = Me.env.License.Number
            LicenseName.Value = Me.env.License.Name
            cfRequestLicense.Visible = True
        Else
            AccountCode.Value = currentLicense.CustomerCode
            LicenseCode.Value = currentLicense.LicenseCode
            LicenseName.Value = currentLicense.Name
            'Make sure we have at least all modules
            If currentLicense.Modules Is Nothing OrElse currentLicense.Modules.Count = 0 Then
                currentLicense.Modules = New List(Of GarlaTor.General.Models.License.LicenseModule) From
                {
                    New GarlaTor.General.Models.License.LicenseModule With {.ModuleID = GarlaTor.General.Models.License.Modules.EasyList},
                    New GarlaTor.General.Models.License.LicenseModule With {.ModuleID = GarlaTor.General.Models.License.Modules.EasyScript},
                    New GarlaTor.General.Models.License.LicenseModule With {.ModuleID = GarlaTor.General.Models.License.Modules.EasyVerify},
                    New GarlaTor.General.Models.License.LicenseModule With {.ModuleID = GarlaTor.General.Models.License.Modules.EasyWordMerge},
                    New GarlaTor.General.Models.License.LicenseModule With {.ModuleID = GarlaTor.General.Models.License.Modules.EasySign},
                    New GarlaTor.General.Models.License.LicenseModule With {.ModuleID = GarlaTor.General.Models.License.Modules.EasyO365}
                }
            End If

            ' The request panel is hidden only when at least one module is Active or Unlimited.
            ' Otherwise its visibility is left unchanged here.
            If currentLicense.Modules.Any(Function(x) x.Status = GarlaTor.General.Models.License.Status.Active OrElse x.Status = GarlaTor.General.Models.License.Status.Unlimited) Then
                cfRequestLicense.Visible = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Grid data callback. It writes nothing when no license is loaded or the module list is empty.
    ''' </summary>
    Protected Sub ModulesOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        If currentLicense IsNot Nothing Then
            If currentLicense.Modules IsNot Nothing AndAlso currentLicense.Modules.Count > 0 Then

                Dim idx = 0
                For Each module1 In currentLicense.Modules
                    With lvModules
                        ' idx is the zero-based row number, and it goes up by one for each module
                        ' in list order.
                        .RowStart(idx)
                        .RowCell(module1.Name, "", True)
                        .RowCellDate(module1.StartDate, Exact.Common.DateTimeFormat.Date, "")
                        .RowCellDate(module1.EndDate, Exact.Common.DateTimeFormat.Date, "")
                        ' The check column is ticked for Active or Unlimited status, matching the
                        ' rule ShowCurrent uses to hide the request panel.
                        If module1.Status = GarlaTor.General.Models.License.Status.Active OrElse module1.Status = GarlaTor.General.Models.License.Status.Unlimited Then
                            .RowCellCheck(True, Nothing, "")
                        Else
                            .RowCellCheck(False, Nothing, "")
                        End If

                        Dim dllVersion = GetDLLVersionForModule(module1.ModuleID)
                        ' A blank version, including the empty string returned for an unmapped
                        ' module, is shown as the translated "Not installed" text.
                        If String.IsNullOrWhiteSpace(dllVersion) Then
                            dllVersion = term.String(9077, "Not installed")
                        End If

                        .RowCell(dllVersion, "", True)

                        .RowEnd()

                        idx += 1
                    End With
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps each known module to one assembly file in the bin folder one level above this page, and
    ''' returns that file's version text. Any other module value falls through to an empty string.
    ''' </summary>
    Private Function GetDLLVersionForModule(m As GarlaTor.General.Models.License.Modules) As String
        ' The path is resolved relative to the page, so for EasyList it becomes the physical bin
        ' path followed by the assembly name below.
        Dim ws = Server.MapPath("./../bin/")
        If m = GarlaTor.General.Models.License.Modules.EasyList Then
            Return GarlaTor.General.GetEasyVersion.GetVersionFromDLL(ws & "SelvoRio.General.dll")
        ElseIf m = GarlaTor.General.Models.License.Modules.EasyScript Then
            Return GarlaTor.General.GetEasyVersion.GetVersionFromDLL(ws & "BribeNo.General.dll")
        ElseIf m = GarlaTor.General.Models.License.Modules.EasyVerify Then
            Return GarlaTor.General.GetEasyVersion.GetVersionFromDLL(ws & "QuavaVan.General.dll")
        ElseIf m = GarlaTor.General.Models.License.Modules.EasyWordMerge Then
            Return GarlaTor.General.GetEasyVersion.GetVersionFromDLL(ws & "RalnoNo.General.dll")
        ElseIf m = GarlaTor.General.Models.License.Modules.EasySign Then
            Return GarlaTor.General.GetEasyVersion.GetVersionFromDLL(ws & "SelmeRo.Synergy.General.dll")
        ElseIf m = GarlaTor.General.Models.License.Modules.EasyO365 Then
            Return GarlaTor.General.GetEasyVersion.GetVersionFromDLL(ws & "GarlaLix.General.dll")
        End If

        Return ""
    End Function

End Class
