' Holds the settings of one list request: the query and connection, paging, sorting and display
' options, parameter prompting, bulk actions and totals. The XmlIgnore attributes keep
' Parameters_Info and DataSource out of XML serialization. As a result, parameters persist only
' through the Parameters_XMLData string, and DataSource is not persisted at all.
Imports System.Web.UI

Public Class RequestInformation

    Public Property ID As String
    Public Property HID As Integer
    Public Property Description As String
    Public Property EmpID As Integer
    Public Property ProjectNr As String
    Public Property RoleID As String
    Public Property SecurityLevel As Integer
    Public Property SQLQuery As String
    Public Property ConnectionStringName As String
    Public Property OpenLinkIfOneRecordResult As Boolean
    Public Property AllowPaging As Boolean
    Public Property RecordsPerPage As Integer
    Public Property ShowRecordCount As Boolean
    Public Property RecordCountLabel As String
    Public Property CustomPageTitle As String
    Public Property AllowSorting As Boolean
    ''' <summary>
    ''' With no value set, this is ASC, the enum's zero member.
    ''' </summary>
    Public Property DefaultSortDirection As SortDirections
    Public Property DefaultSortColumn As Integer
    Public Property ShowColumnHeaders As Boolean
    Public Property RefreshAfterPopup As Boolean
    ''' <summary>
    ''' With no value set, this is Yes, the enum's zero member, and not No.
    ''' </summary>
    Public Property ShowNoDataFound As NoDataFound
    Public Property ShowNoDataFoundInResultList As Boolean = False
    Public Property NoDataFoundMessage As String
    ''' <summary>
    ''' Guid.Empty is the starting value until a category is assigned.
    ''' </summary>
    Public Property CategoryID As Guid = Guid.Empty
    Public Property CategoryDescription As String
    Public Property AskParameter As AskParameters = AskParameters.No
    ''' <summary>
    ''' Starts at one column, with the section title shown.
    ''' </summary>
    Public Property ParametersNumberOfColumns As Integer = 1
    Public Property ParametersShowSectionTitle As Boolean = True
    Public Property AllowBulkActions As Boolean = False

    ''' <summary>
    ''' The string that is serialized for the parameter definitions. Parameters_Info is the ignored
    ''' list form of the same data.
    ''' </summary>
    Public Property Parameters_XMLData As String
    <Xml.Serialization.XmlIgnore>
    Public Property Parameters_Info As List(Of ParameterInfo)
    <Xml.Serialization.XmlIgnore()>
    Public Property DataSource As DataSources
    Public Property BulkActions As List(Of BulkActionWorker.BulkAction)
    Public Property Totals As TotalsWorker.TotalsDefinition


    Public Enum DataSources
        Synergy
        Globe
        SQL
    End Enum
    Public Enum SortDirections
        ASC
        DESC
    End Enum
    Public Enum NoDataFound
        Yes
        No
        Custom
    End Enum
    ''' <summary>
    ''' No, the zero member, is also the default of AskParameter, so parameters are not requested
    ''' unless this is set.
    ''' </summary>
    Public Enum AskParameters
        No
        AboveEasyList
        Button
    End Enum
End Class
