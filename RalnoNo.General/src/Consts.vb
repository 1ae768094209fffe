' Holds shared constant codes and setting names, plus small helpers that read company settings
' through the environment. Each helper looks up one company setting by its constant name and turns
' the stored value into a yes/no answer.
Imports Exact.Core

Public Module Consts

    Public Const MAX_COLUMN_NAME_LENGTH = 128
    Public Const NAME_MAIN_QUERY = "Main"

    ''' <summary>
    ''' Single-letter codes for the version type, one per constant.
    ''' </summary>
    Public Const VERSION_TYPE_NONE As String = "N"
    Public Const VERSION_TYPE_MAJOR As String = "S"
    Public Const VERSION_TYPE_MAJORMINOR As String = "M"
    Public Const VERSION_TYPE_USERDEFINED As String = "U"

    Public Const SETTING_ROLE_MAINTAIN_DEFINITIONS As String = "RalnoNoMaintDefs"
    Public Const SETTING_OPEN_WORD_LINK As String = "RalnoNoOpenWordLink"
    Public Const SETTING_OPEN_SINGLE As String = "RalnoNoOpenSingle"
    Public Const SETTING_SKIP_PREVIEW As String = "RalnoNoSkipPreview"
    Public Const SETTING_SKIP_RESULT As String = "RalnoNoSkipResult"
    Public Const SETTING_REMOVE_UNUSED_FIELDS As String = "RalnoNoRemoveUnusedFields"
    Public Const SETTING_USE_NON_MERGEFIELDS As String = "RalnoNoUseNonMergefields"
    Public Const SETTING_USE_DISABLE_STANDARD_WORDMERGE As String = "RalnoNoDisableStdWM"

    Private Const DEBUGMODE As Boolean = False

    ' Check whether the user is in the usergroup which is allowed to maintain/edit Field Definitions.
    Public Function UserHasEditRights(ByRef env As Environment) As Boolean
        ' The company setting holds the role or roles allowed to maintain definitions, and the
        ' environment decides whether the current user is in one of them.
        Dim roles = env.[Setting](SettingType.Company_Setting, SETTING_ROLE_MAINTAIN_DEFINITIONS)

        Return env.IsUserInRole(roles)
    End Function

    Public Function GetVersion() As String
        Return My.Resources.Version
    End Function

    Public Function DisableStandardWordMerge(ByRef env As Environment) As Boolean
        ' Any stored value other than zero counts as disabled, so only zero keeps the standard
        ' merge.
        Return env.Setting(SettingType.Company_Setting, SETTING_USE_DISABLE_STANDARD_WORDMERGE) <> 0
    End Function
End Module
