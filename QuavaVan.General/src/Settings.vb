' Holds the setting names, session keys and one-letter codes shared across the solution, plus
' helpers that read per-user settings from the Environment. Flag settings are stored as integers
' with a default of 0, so a missing setting means off. The two license checks save their result in
' the ASP.NET session, so the license is looked up once per session. Without a session, they look
' it up on every call.
Imports GarlaTor.General.Models.License
Imports QuavaVan.Orbis.Models
Imports Exact.Core
Imports Exact.Data
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState

Public Module Settings

    Public Enum ExecuteTableAction
        [New]
        Edit
        Delete
        NewOrEdit
    End Enum

    Public Enum ExecuteTableStatus
        [New]
        Success
        [Error]
    End Enum

    ''' <summary>
    ''' Names of per-user settings, each read through env.Setting with SettingType.User.
    ''' </summary>
    Public Const SETTING_DISABLED As String = "QuavaVanDisabled"
    Public Const SETTING_ORBIS_ENABLED As String = "QuavaVanOrbisEnabled"
    Public Const SETTING_ORBIS_SERVER As String = "QuavaVanOrbisServer"
    Public Const SETTING_ORBIS_USERNAME As String = "QuavaVanOrbisUsername"
    Public Const SETTING_ORBIS_PASSWORD As String = "QuavaVanOrbisPassword"
    Public Const SETTING_N8N_ENABLED As String = "QuavaVanN8nEnabled"
    Public Const SETTING_N8N_CONNECTIONS As String = "QuavaVanN8nConnections"
    Public Const SETTING_N8N_TIMEOUT As String = "QuavaVanN8nTimeout"
    Public Const N8N_CONNECTION_COUNT As Integer = 5
    ''' <summary>
    ''' Used both as the default when the setting is missing and as the fallback for values that are
    ''' not positive.
    ''' </summary>
    Public Const N8N_TIMEOUT_DEFAULT As Integer = 30
    Public Const SETTING_UI_VERIFICATIONS_FILTER_CATEGORY As String = "QuavaVanUIFilterCat"
    Public Const SETTING_UI_VERIFICATIONS_FILTER_PAGE As String = "QuavaVanUIFilterPage"
    Public Const SETTING_UI_VERIFICATIONS_FILTER_ACTIVE As String = "QuavaVanUIFilterActive"
    Public Const SETTING_UI_VERIFICATIONS_FILTER_ACTION As String = "QuavaVanUIFilterAction"
    ''' <summary>
    ''' Letter codes stored in the QuavaVanVerifications columns. "S" and "T" appear twice but
    ''' belong to different columns, MessageTiming or MessageFormat versus Action.
    ''' </summary>
    Public Const MESSAGE_TIMING_DISPLAY As String = "D"
    Public Const MESSAGE_TIMING_SAVE As String = "S"
    Public Const MESSAGE_FORMAT_HTML As String = "H"
    Public Const MESSAGE_FORMAT_TEXT As String = "T"
    Public Const MESSAGE_TYPE_INFORMATION As String = "I"
    Public Const MESSAGE_TYPE_ERROR As String = "E"
    Public Const MESSAGE_TYPE_POPUP As String = "P"
    Public Const ACTION_MESSAGE As String = "M"
    Public Const ACTION_ORBIS As String = "O"
    Public Const ACTION_STORED_PROCEDURE As String = "S"
    Public Const ACTION_EXECUTE_TABLE As String = "T"
    Public Const ACTION_ACCESS_DENIED As String = "A"
    Public Const ACTION_EASYWORDMERGE As String = "W"
    Public Const ACTION_N8N As String = "N"
    Public Const SESSION_KEY_ORBISTASKS As String = "QuavaVanOrbisTasks"
    Public Const SESSION_KEY_STOREDPROCEDURES As String = "QuavaVanStoredProcedures"
    Public Const SESSION_KEY_EASYWORDMERGES As String = "QuavaVanWordMerges"
    Public Const SESSION_KEY_N8NCONNECTIONS As String = "QuavaVanN8nConnectionList"

    Public Function GetVersion() As String
        Return My.Resources.Version
    End Function

    Public Function SolutionDisabled(ByRef env As Environment) As Boolean
        ' Any nonzero integer counts as disabled; a missing setting falls back to 0, so the
        ' solution is on.
        Return CType(env.Setting(SettingType.User, Settings.SETTING_DISABLED, 0), Integer) <> 0
    End Function

    Public Function OrbisIntegrationEnabled(ByRef env As Environment) As Boolean
        Return CType(env.Setting(SettingType.User, Settings.SETTING_ORBIS_ENABLED, 0), Integer) <> 0
    End Function

    Public Function N8nIntegrationEnabled(ByRef env As Environment) As Boolean
        Return CType(env.Setting(SettingType.User, Settings.SETTING_N8N_ENABLED, 0), Integer) <> 0
    End Function

    Public Function GetN8nTimeoutSeconds(ByRef env As Environment) As Integer
        Dim timeout As Integer = CType(env.Setting(SettingType.User, Settings.SETTING_N8N_TIMEOUT, N8N_TIMEOUT_DEFAULT), Integer)
        ' A stored 0 or -5 becomes 30, so callers never get a zero or negative timeout.
        If timeout <= 0 Then timeout = N8N_TIMEOUT_DEFAULT
        Return timeout
    End Function

    Public Function EasyWordMergeIntegrationEnabled(ByRef env As Environment) As Boolean
        Dim session As HttpSessionState = Nothing
        If HttpContext.Current IsNot Nothing Then session = HttpContext.Current.Session
        ' The check runs when there is no session or no cached flag yet; once cached, later calls
        ' skip the license lookup.
        If session Is Nothing OrElse session("EasyVerifyWMEnabled") Is Nothing Then
            Dim license As LicenseModule = (New GarlaTor.General.LicenseHelper(env)).GetLicenseModule(Modules.EasyWordMerge)
            If license IsNot Nothing AndAlso license.IsValid Then
                ' With no session, the result is returned straight away, because there is nowhere
                ' to cache it.
                If session Is Nothing Then Return True
                session("EasyVerifyWMEnabled") = True
            Else
                If session Is Nothing Then Return False
                session("EasyVerifyWMEnabled") = False
            End If
        End If
        ' Reached only when a session exists and holds the flag, either cached before or set just
        ' above.
        Return CBool(session("EasyVerifyWMEnabled"))
    End Function

    Public Function GetOrbisConnectionInfo(ByRef env As Environment) As OrbisConnectionInfo
        ' Returns Nothing when Orbis is turned off, so callers must check for it before
        ' connecting.
        If Not OrbisIntegrationEnabled(env) Then Return Nothing
        ' Server, username and password are each stored encrypted and passed through
        ' DecryptOrbisValue. A missing setting passes Nothing into it.
        Dim server As String = OrbisHelper.DecryptOrbisValue(CType(env.Setting(SettingType.User, Settings.SETTING_ORBIS_SERVER, Nothing), String))
        Dim username As String = OrbisHelper.DecryptOrbisValue(CType(env.Setting(SettingType.User, Settings.SETTING_ORBIS_USERNAME, Nothing), String))
        Dim password As String = OrbisHelper.DecryptOrbisValue(CType(env.Setting(SettingType.User, Settings.SETTING_ORBIS_PASSWORD, Nothing), String))
        Return New OrbisConnectionInfo With {.Server = server, .Username = username, .Password = password}
    End Function

    ''' <summary>
    ''' The reverse of EasyWordMergeIntegrationEnabled: a missing or invalid EasyVerify license
    ''' means demo mode. The result is cached in the session under "EasyVerifyIsDemo" in the same
    ''' way.
    ''' </summary>
    Public Function CheckLicense_InDemoMode(ByRef env As Environment) As Boolean
        Dim session As HttpSessionState = Nothing
        If HttpContext.Current IsNot Nothing Then session = HttpContext.Current.Session
        If session Is Nothing OrElse session("EasyVerifyIsDemo") Is Nothing Then
            Dim license As LicenseModule = (New GarlaTor.General.LicenseHelper(env)).GetLicenseModule(Modules.EasyVerify)
            If license IsNot Nothing AndAlso license.IsValid Then
                If session Is Nothing Then Return False
                session("EasyVerifyIsDemo") = False
            Else
                If session Is Nothing Then Return True
                session("EasyVerifyIsDemo") = True
            End If
        End If
        Return CBool(session("EasyVerifyIsDemo"))
    End Function

End Module
