' Holds the add-on's configuration keys, status and direction codes, and small helpers for
' calendar and e-mail synchronisation. Every helper takes an Environment and reads system settings
' through env.Setting, passing a default for when a key is unset. The calendar and e-mail
' free-field helpers share two private lookups that turn the stored choice "1" to "5" into a
' column name or a property name. The demo-mode check caches its license result in the web session
' when one exists.
Imports Exact.Core
Imports Exact.Repository
Imports System.Reflection
Imports System.CodeDom.Compiler
Imports System.Web.SessionState
Imports System.Web


Public Module Settings

  ''' <summary>
  ''' Keys passed to env.Setting under SettingType.System; in this module only the two disabled keys
  ''' and the two users free-field keys are actually read.
  ''' </summary>
  Public Const SETTING_DISABLED_CALENDAR As String = "GarlaLixDisabledCalendar"
  Public Const SETTING_DISABLED_EMAIL As String = "GarlaLixDisabledEmail"
  Public Const SETTING_CALENDAR_SINCE As String = "GarlaLixCalendarSince"
  Public Const SETTING_CALENDAR_LOG_INFO As String = "GarlaLixCalendarLogInfo"
  Public Const SETTING_EMAIL_LOG_INFO As String = "GarlaLixEmailLogInfo"
  Public Const SETTING_CALENDAR_LOG_DEBUG As String = "GarlaLixCalendarLogDebug"
  Public Const SETTING_EMAIL_LOG_DEBUG As String = "GarlaLixEmailLogDebug"
  Public Const SETTING_EMAIL_OUTGOING_ENABLED As String = "GarlaLixEmailOutEnabled"
  Public Const SETTING_CALENDAR_DONT_CHANGE_TYPE As String = "GarlaLixCalendarDontChangeType"
  Public Const SETTING_CALENDAR_INCLUDE_REQUESTHID As String = "GarlaLixCalendarInclRequestHID"
  Public Const SETTING_USERS_FREEFIELD_CALENDAR As String = "GarlaLixUsersFreeFieldCalendar"
  Public Const SETTING_USERS_FREEFIELD_EMAIL As String = "GarlaLixUsersFreeFieldEmail"
  Public Const SETTING_CALENDAR_DEFAULT_TYPE As String = "GarlaLixCalendarDefType"
  Public Const SETTING_CALENDAR_DEFAULT_TYPE_FIELDNAME As String = "GarlaLixCalendarDefTypeField"
  Public Const SETTING_EMAIL_DOMEIN_CALENDAR As String = "GarlaLixCalEmailDomain"
  Public Const SETTING_EMAIL_DOMEIN_EMAIL As String = "GarlaLixEmailEmailDomain"
  Public Const SETTING_EMAIL_ROOT_FOLDER As String = "GarlaLixEmailRootFolder"
  Public Const SETTING_EMAIL_ROOT_FOLDER_OUT As String = "GarlaLixEmailRootFolderOut"

  Public Const SHOWAS_BUSY As String = "B"
  Public Const SHOWAS_WORKING_ELSEWHERE As String = "W"
  Public Const SHOWAS_OUT_OF_OFFICE As String = "O"

  ''' <summary>
  ''' Values stored in the users free-field settings; GetColumnName and GetPropertyName map them
  ''' positionally, so "1" gives freefield16 and YesNoField1.
  ''' </summary>
  Public Const SETTING_USERS_FREEFIELD_1 As String = "1"
  Public Const SETTING_USERS_FREEFIELD_2 As String = "2"
  Public Const SETTING_USERS_FREEFIELD_3 As String = "3"
  Public Const SETTING_USERS_FREEFIELD_4 As String = "4"
  Public Const SETTING_USERS_FREEFIELD_5 As String = "5"

  Public Const SETTING_LAST_CATEGORY_SYNCH As String = "GarlaLixLastCatSynch"

  Public Const API_ERROR_ITEM_NOT_FOUND As String = "ErrorItemNotFound"

  Public Const REQUEST_STATUS_OPEN As Integer = 0
  Public Const REQUEST_STATUS_APPROVED As Integer = 1
  Public Const REQUEST_STATUS_REJECTED As Integer = 2
  Public Const REQUEST_STATUS_PROCESSED As Integer = 3
  Public Const REQUEST_STATUS_REALIZED As Integer = 4
  Public Const REQUEST_STATUS_CONCEPT As Integer = 5

  Public Const CREATEREQUEST_MOMENT_INCOMING As String = "I"
  Public Const CREATEREQUEST_MOMENT_OUTGOING As String = "O"
  Public Const CREATEREQUEST_MOMENT_BOTH As String = "B"

  Public Const LOG_DIRECTION_QUE As String = "Q"
  Public Const LOG_DIRECTION_INCOMING As String = "I"
  Public Const LOG_DIRECTION_OUTGOING As String = "O"


  ''' <summary>
  ''' GetColour looks colours up by position, so the 25 entries accept codes 0 to 24, and inserting
  ''' or reordering entries changes the colour of every stored code after that point.
  ''' </summary>
  Private ReadOnly presetColors As String() = {"#DC626D", "#E8825D", "#FFCD8F", "#FDEE65", "#52CE90",
    "#57D2DA", "#B6D767", "#5CA9E5", "#B1AAEB", "#EE5FB7", "#C5CED1", "#4497A9", "#C3C5BB", "#9FADB1",
    "#8F8F8F", "#AC4E5E", "#DF8E64", "#BC8F6F", "#DAC257", "#4CA64C", "#4BB4B7", "#85B44C", "#4179A3",
    "#A589CB", "#C34E98"}

  Enum AccountAndContactFields
    CustomerID = 30
    CustomerContactID = 31
    FreeGuidField_01 = 72
    FreeGuidField_02 = 73
    FreeGuidField_03 = 74
    FreeGuidField_04 = 75
    FreeGuidField_05 = 76
    FreeGuidField_06 = 77
    FreeGuidField_07 = 78
    FreeGuidField_08 = 79
    FreeGuidField_09 = 80
    FreeGuidField_10 = 81
  End Enum

  Enum QueActions
    [New] = 0
    Update = 1
    Delete = 2
    Decline = 3
  End Enum

  ''' <summary>
  ''' Reads the version text from the project's embedded resources.
  ''' </summary>
  Public Function GetVersion() As String
    Return My.Resources.Version
  End Function

  ''' <summary>
  ''' The default 0 converts to False, so an unset key leaves the calendar side enabled.
  ''' </summary>
  Public Function SolutionDisabled_Calendar(ByRef env As Environment) As Boolean
    Return env.Setting(SettingType.System, SETTING_DISABLED_CALENDAR, 0)
  End Function

  Public Function SolutionDisabled_Email(ByRef env As Environment) As Boolean
    Return env.Setting(SettingType.System, SETTING_DISABLED_EMAIL, 0)
  End Function

  ''' <summary>
  ''' A cache miss or a missing session triggers a LicenseHelper lookup; a valid license module
  ''' means not demo. Without an HTTP context, as in background work, nothing is cached, so the
  ''' license is checked on every call.
  ''' </summary>
  Public Function CheckLicense_InDemoMode(ByRef env As Environment) As Boolean
    Dim varName As String = "EasyO365IsDemo"
    Dim session As HttpSessionState = Nothing
    If HttpContext.Current IsNot Nothing Then session = HttpContext.Current.Session
    If session Is Nothing OrElse session(varName) Is Nothing Then
      Dim helper As New GarlaTor.General.LicenseHelper(env)
      Dim licenseModule = helper.GetLicenseModule(GarlaTor.General.Models.License.Modules.EasyO365CSSolution)
      If licenseModule IsNot Nothing AndAlso licenseModule.IsValid Then
        ' Returns here because indexing a Nothing session would throw.
        If session Is Nothing Then Return False
        session(varName) = False
      Else
        If session Is Nothing Then Return True
        session(varName) = True
      End If
    End If
    ' Reached only when the session exists, and the cached Object converts back to Boolean.
    Return session(varName)
  End Function

  Public Function GetColour(ByVal code As Integer?) As String
    ' Example: code 3 gives "#FDEE65"; Nothing, -1 or 25 give "", so callers must handle an empty
    ' colour.
    If code IsNot Nothing AndAlso code >= 0 AndAlso code < presetColors.Length Then Return presetColors(code.Value)
    Return ""
  End Function

  ''' <summary>
  ''' Example: a setting of "3" gives "freefield18"; an unset key reads as "" and, like any value
  ''' outside "1" to "5", returns "".
  ''' </summary>
  Private Function GetColumnName(ByRef env As Environment, ByVal SettingName As String) As String
    Dim userFreeField = env.Setting(SettingType.System, SettingName, "")

    If userFreeField = SETTING_USERS_FREEFIELD_1 Then
      Return "freefield16"
    ElseIf userFreeField = SETTING_USERS_FREEFIELD_2 Then
      Return "freefield17"
    ElseIf userFreeField = SETTING_USERS_FREEFIELD_3 Then
      Return "freefield18"
    ElseIf userFreeField = SETTING_USERS_FREEFIELD_4 Then
      Return "freefield19"
    ElseIf userFreeField = SETTING_USERS_FREEFIELD_5 Then
      Return "freefield20"
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Uses the same "1" to "5" mapping as GetColumnName, giving YesNoField1 to YesNoField5, so a
  ''' column name and a property name read from the same setting match; unknown or unset values
  ''' return "".
  ''' </summary>
  Private Function GetPropertyName(ByRef env As Environment, ByVal SettingName As String) As String
    Dim userFreeField = env.Setting(SettingType.System, SettingName, "")

    If userFreeField = SETTING_USERS_FREEFIELD_1 Then
      Return "YesNoField1"
    ElseIf userFreeField = SETTING_USERS_FREEFIELD_2 Then
      Return "YesNoField2"
    ElseIf userFreeField = SETTING_USERS_FREEFIELD_3 Then
      Return "YesNoField3"
    ElseIf userFreeField = SETTING_USERS_FREEFIELD_4 Then
      Return "YesNoField4"
    ElseIf userFreeField = SETTING_USERS_FREEFIELD_5 Then
      Return "YesNoField5"
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' The calendar column and property helpers read the same setting, so their results pair up, and
  ''' both are "" when no field is configured.
  ''' </summary>
  Public Function GetColumnName_Calendar(ByRef env As Environment) As String
    Return GetColumnName(env, Settings.SETTING_USERS_FREEFIELD_CALENDAR)
  End Function

  Public Function GetPropertyName_Calendar(ByRef env As Environment) As String
    Return GetPropertyName(env, Settings.SETTING_USERS_FREEFIELD_CALENDAR)
  End Function


  ''' <summary>
  ''' The e-mail pair follows the calendar pair but reads its own setting, so the two features can
  ''' use different free fields.
  ''' </summary>
  Public Function GetColumnName_Email(ByRef env As Environment) As String
    Return GetColumnName(env, Settings.SETTING_USERS_FREEFIELD_EMAIL)
  End Function

  Public Function GetPropertyName_Email(ByRef env As Environment) As String
    Return GetPropertyName(env, Settings.SETTING_USERS_FREEFIELD_EMAIL)
  End Function

End Module
