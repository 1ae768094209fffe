Imports Exact.Common
Imports Exact.Web.UI.Controls
Imports GarlaTor.General
Imports GarlaTor.General.Models.License

''' <summary>
''' PageAccessRoles is module level, so it is built once and shared by all callers.
''' </summary>
Public Module Security

#Region "  Variables  "

  Private PageAccessRoles As List(Of Integer) = Nothing

#End Region

#Region "Page Access"

  ''' <summary>Returns true if the logged in user has access to the page.</summary>
  ''' <remarks>Each logged in user requires one of the following roles, (or be an admin, which includes logon application management user), to have access to the page.</remarks>
  Public Function HasPageAccess(ByRef env As Exact.Core.Environment) As Boolean

    'admin include logon application management user
    If env.IsAdmin Then Return True
    Const RoleAdministrateLogonApp As Integer = 93
    ' A user who is not an admin must hold this role and also one of the roles listed below.
    If Not env.IsUserInRole(CType(RoleAdministrateLogonApp, LicensedRole)) Then Return False

    'other required roles

    If PageAccessRoles Is Nothing Then
      PageAccessRoles = New List(Of Integer) From {92, 91, 90, 74}
    End If

    For Each r As Integer In PageAccessRoles
      If env.IsUserInRole(r) Then Return True
    Next
    Return False

  End Function

#End Region 'Page Access

  ''' <summary>Return true if allowed to add/modify/delete, false otherwise.</summary>
  Public Function HasDefinitionEditRights(ByRef env As Exact.Core.Environment) As Boolean

    'All process categories and tasks with write access
    If Not HasPageAccess(env) Then Return False
    ' Admins skip the edit-rights check but must still pass HasPageAccess.
    If env.IsAdmin Then Return True
    If Not Consts.UserHasEditRights(env) Then Return False

    Return True

  End Function

  Public Function HasWordMergeAccess(ByRef env As Exact.Core.Environment, ByRef ErrorMsg As BCErrorMessages) As Boolean

    Dim oLicense As LicenseHelper = New LicenseHelper(env)
    Dim oLicensingModule As LicenseModule = oLicense.GetLicenseModule(Modules.EasyWordMerge)
    Dim Errors As List(Of String) = oLicense.GetLicenseModuleErrors(oLicensingModule)
    Dim HasAccess As Boolean = False

    ' Errors are collected only when the caller passes ErrorMsg, under a "Demo license" heading
    ' first.
    If Errors IsNot Nothing AndAlso ErrorMsg IsNot Nothing Then
      ErrorMsg.Errors.Add(env.Term.String(508, "Demo license"))
      For Each e As String In Errors
        ErrorMsg.Errors.Add(e)
      Next
    End If


    ' Access depends only on IsValid, not on whether errors were reported; a missing module gives
    ' False.
    If oLicensingModule IsNot Nothing AndAlso oLicensingModule.IsValid Then HasAccess = True

    Return HasAccess

  End Function

End Module
