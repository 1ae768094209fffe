''' <summary>
''' Shared setting keys, a connection-string count and single-letter term source codes, plus helpers
''' that return the version string from resources and read the two delegation switches from global
''' environment settings.
''' </summary>
Public Module Consts
    Private Const DEBUGMODE = False

    Public Const SETTING_LICENSE As String = "AlreTorLicense"
    Public Const SETTING_CONNECTION As String = "AlreTorConnection"
    Public Const SETTING_DELEGATION_ENABLED_PERSONALCARD As String = "AlreTorDelPCEnabled"
    Public Const SETTING_DELEGATION_ENABLED_PEOPLESEARCH As String = "AlreTorDelPSEnabled"
    Public Const CONNECTION_STRING_COUNT As Integer = 5
    Public Const TERM_SOURCE_DEFAULT As String = "D"
    Public Const TERM_SOURCE_REQUEST As String = "R"
    Public Const TERM_SOURCE_CUSTOMIZED As String = "C"
    Public Const TERM_SOURCE_CUSTOMSOLUTION As String = "S"

    Public Function GetVersion() As String
        Return My.Resources.Version
    End Function

    ''' <summary>
    ''' Returns True only when the global setting equals 1, and 1 is also passed as the third
    ''' argument of env.Setting; the people-search check below follows the same pattern.
    ''' </summary>
    Public Function DelegationEnabledPersonalCard(env As Exact.Core.Environment) As Boolean
        Return env.Setting(Exact.Core.SettingType.Global, SETTING_DELEGATION_ENABLED_PERSONALCARD, 1) = 1
    End Function

    Public Function DelegationEnabledPeopleSearch(env As Exact.Core.Environment) As Boolean
        Return env.Setting(Exact.Core.SettingType.Global, SETTING_DELEGATION_ENABLED_PEOPLESEARCH, 1) = 1
    End Function

End Module
