''' <summary>
''' Collects the string and integer codes used across the library, grouped in regions by the kind of
''' setting they describe, plus three helpers: two build new collections from fixed values and one
''' classifies chart types. Codes are only unique within one group. "D", for instance, is a
''' definition status, a selection topic, a button type, a binary type, an integer type and a chart
''' type, so a code must always be read together with the group it belongs to.
''' </summary>
Public Module Enums

#Region "Menu item types"

    ''' <summary>
    ''' Each definition status is a distinct single letter, so one character is enough to tell the
    ''' four apart.
    ''' </summary>
    Public Const Definition_Status_Development As String = "D"
    Public Const Definition_Status_Released As String = "R"
    Public Const Definition_Status_Test As String = "T"
    Public Const Definition_Status_Archived As String = "A"

#End Region

#Region "Selection topic types"

    ''' <summary>
    ''' Selection topics take one character each: digits 0 to 9 first, then letters A to H, giving
    ''' eighteen distinct codes.
    ''' </summary>
    Public Const SELECTION_TOPIC_PROJECT As String = "0"
    Public Const SELECTION_TOPIC_PARENT_PROJECT As String = "1"
    Public Const SELECTION_TOPIC_DEBTOR As String = "2"
    Public Const SELECTION_TOPIC_CREDITOR As String = "3"
    Public Const SELECTION_TOPIC_ACCOUNT As String = "4"
    Public Const SELECTION_TOPIC_CONTACTPERSON As String = "5"
    Public Const SELECTION_TOPIC_ASSORTMENT As String = "6"
    Public Const SELECTION_TOPIC_ITEM As String = "7"
    Public Const SELECTION_TOPIC_EMPLOYEE As String = "8"
    Public Const SELECTION_TOPIC_OPPORTUNITY As String = "9"
    Public Const SELECTION_TOPIC_REQUEST As String = "A"
    Public Const SELECTION_TOPIC_DATE As String = "B"
    Public Const SELECTION_TOPIC_DATE_RANGE As String = "C"
    Public Const SELECTION_TOPIC_YESNO As String = "D"
    Public Const SELECTION_TOPIC_TEXT As String = "E"
    Public Const SELECTION_TOPIC_INTEGER As String = "F"
    Public Const SELECTION_TOPIC_DOUBLE As String = "G"
    Public Const SELECTION_TOPIC_QUOTATION As String = "H"

#End Region

#Region "Template file extensions"

    ''' <summary>
    ''' Extensions are lowercase and have no leading dot, so a file's extension needs its dot
    ''' removed before it is compared with these.
    ''' </summary>
    Public Const TEMPLATE_FILE_EXTENSION_SUPPORTED_DOCX As String = "docx"
    Public Const TEMPLATE_FILE_EXTENSION_SUPPORTED_DOCM As String = "docm"

    ''' <summary>
    ''' Builds a new two-element array on every call, docm first and docx second, so a caller may
    ''' change it without affecting later calls; the elements are typed Object although both are
    ''' strings.
    ''' </summary>
    Public Function GetSupportedTemplateFileExtensions() As Object()
        Return New Object() {TEMPLATE_FILE_EXTENSION_SUPPORTED_DOCM, TEMPLATE_FILE_EXTENSION_SUPPORTED_DOCX}
    End Function

#End Region

#Region "Output formats"

    Public Const OUTPUT_FORMAT_DOCX As String = "0"
    Public Const OUTPUT_FORMAT_PDF As String = "1"
    Public Const OUTPUT_FORMAT_HTML As String = "2"

#End Region

    Public Const INTEGRATION_BUTTONTYPE_DEFINITION As String = "D"
    Public Const INTEGRATION_BUTTONTYPE_DEFINITIONS As String = "G"

    Public Const ACTION_MOMENT_SINGLE_DOCUMENT As String = "S"
    Public Const ACTION_MOMENT_MULTIPLE_DOCUMENT As String = "M"

#Region "Environment ids"

    Public Const ACTION_ENVIRONMENT_CURRENT_DATE As String = "0"
    Public Const ACTION_ENVIRONMENT_GENERATED_DOCUMENT As String = "1"
    Public Const ACTION_ENVIRONMENT_CURRENT_USER_ID As String = "2"
    Public Const ACTION_ENVIRONMENT_CURRENT_USER_NAME As String = "3"
    Public Const ACTION_ENVIRONMENT_CURRENT_USER_EMAIL As String = "4"

#End Region

    ''' <summary>
    ''' The merge-type letters M and F are also used by the BINARYTYPE_DOCUMENT_*ATTACHMENT and
    ''' BINARYACTION_* attachment codes below.
    ''' </summary>
    Public Const ATTACHMENT_TYPE_MERGE_ALWAYS As String = "A"
    Public Const ATTACHMENT_MERGETYPE_MERGEABLE As String = "M"
    Public Const ATTACHMENT_MERGETYPE_FILE As String = "F"
    ''' <summary>
    ''' Each column type is a distinct letter. The letters do not always follow the names (RESOURCE
    ''' is F, ITEM is J), so always use the constant. Integration stores every one of these except
    ''' NA in ColumnType.Code.
    ''' </summary>
    Public Const DEFCOLUMNTYPE_NA As String = "N"
    Public Const DEFCOLUMNTYPE_ACCOUNT As String = "A"
    Public Const DEFCOLUMNTYPE_CONTACTPERSON As String = "C"
    Public Const DEFCOLUMNTYPE_REQUEST As String = "R"
    Public Const DEFCOLUMNTYPE_PROJECT As String = "P"
    Public Const DEFCOLUMNTYPE_RESOURCE As String = "F"
    Public Const DEFCOLUMNTYPE_ITEM As String = "J"
    Public Const DEFCOLUMNTYPE_OPPORTUNITY As String = "O"

#Region "Attachment/Data type binary types"

    Public Const BINARYTYPE_PICTURE As String = "P"
    Public Const BINARYTYPE_DOCUMENT As String = "D"
    Public Const BINARYTYPE_DOCUMENT_MERGEABLEATTACHMENT As String = "M"
    Public Const BINARYTYPE_DOCUMENT_FILEATTACHMENT As String = "F"
    Public Const BINARYTYPE_DOCUMENT_EXISTING_DOCUMENT As String = "E"

#End Region

#Region "Attachment/Data type binary actions"

    Public Const BINARYACTION_INSERTDOCUMENT As String = "I"
    Public Const BINARYACTION_MERGEABLE_ATTACHMENT As String = "M"
    Public Const BINARYACTION_FIXED_ATTACHMENT As String = "F"

#End Region

#Region "Integer datatype topic types"

    ''' <summary>
    ''' The two String codes are one set and the four Integer constants 0 to 3 are a separate
    ''' numeric set, so values from the two sets cannot be compared with each other.
    ''' </summary>
    Public Const INTEGER_TYPE_USE_VALUE As String = "V"
    Public Const INTEGER_TYPE_DOCUMENT_ACTION As String = "D"
    Public Const INTEGER_TYPE_DOCUMENT_ACTION_NEW_DOCUMENT As Integer = 0
    Public Const INTEGER_TYPE_DOCUMENT_ACTION_NEW_DOCUMENT_VERSION As Integer = 1
    Public Const INTEGER_TYPE_DOCUMENT_ACTION_ADD_ATTACHMENT As Integer = 2
    Public Const INTEGER_TYPE_DOCUMENT_ACTION_UPDATE_ATTACHMENT As Integer = 3

#End Region

#Region "Environment variable level"

    Public Const ENVVAR_LEVEL_EMPLOYEE As String = "E"
    Public Const ENVVAR_LEVEL_MANAGER As String = "M"

#End Region

#Region "Document generation type"

    Public Const GENERATE_SOURCE_MENU As Integer = 1
    Public Const GENERATE_SOURCE_DEFINITION As Integer = 2

#End Region

#Region "Chart datatypes"

    ''' <summary>
    ''' Chart (Column) type
    ''' </summary>
    Public Const CHARTTYPE_COLUMN As String = "C"
    ''' <summary>
    ''' Chart (Stacked column) type
    ''' </summary>
    Public Const CHARTTYPE_COLUMN_STACKED As String = "S"
    ''' <summary>
    ''' Chart (Bar) type
    ''' </summary>
    Public Const CHARTTYPE_BAR As String = "B"
    ''' <summary>
    ''' Chart (Stacked bar) type
    ''' </summary>
    Public Const CHARTTYPE_BAR_STACKED As String = "T"
    ''' <summary>
    ''' Chart (Line) type
    ''' </summary>
    Public Const CHARTTYPE_LINE As String = "L"
    ''' <summary>
    ''' Chart (Area) type
    ''' </summary>
    Public Const CHARTTYPE_AREA As String = "A"
    ''' <summary>
    ''' Chart (Pie) type
    ''' </summary>
    Public Const CHARTTYPE_PIE As String = "P"
    ''' <summary>
    ''' Chart (Doughnut) type
    ''' </summary>
    Public Const CHARTTYPE_DOUGHNUT As String = "D"

    ''' <summary>
    ''' Returns a new list on each call holding "Integer" and "Double"; a name such as "String" or
    ''' "Guid" is not in it, so Contains gives False for those.
    ''' </summary>
    Public Function GetNumericChartDataTypes() As List(Of String)
        Return New List(Of String) From {"Integer", "Double"}
    End Function

    ''' <summary>
    ''' The legend letters B, T and L are also chart type codes, so a legend position and a chart
    ''' type must never share a field.
    ''' </summary>
    Public Const LEGENDPOSITION_TOP As String = "T"
    Public Const LEGENDPOSITION_BOTTOM As String = "B"
    Public Const LEGENDPOSITION_LEFT As String = "L"
    Public Const LEGENDPOSITION_RIGHT As String = "R"

    Public Const CHART_TAG_PREFIX As String = "Chart:"

    ''' <summary>
    ''' Check if a ChartType only supports one single Data Series
    ''' </summary>
    ''' <param name="ChartType">The chart type (CHARTTYPE_XXXX)</param>
    Public Function IsSingleSeriesChartType(ChartType As String) As Boolean
        ' Only pie and doughnut are single-series. Any other code, an unknown code, or Nothing
        ' (compared as an empty string) gives False; for example "P" gives True and "C" gives
        ' False.
        Return ChartType = CHARTTYPE_PIE OrElse ChartType = CHARTTYPE_DOUGHNUT
    End Function

#End Region

End Module
