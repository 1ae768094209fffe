Option Explicit On
Option Strict On

Namespace Models
Public Class Verification

    Public Property ID As Guid
    Public Property Description As String
    Public Property Remarks As String
    Public Property CategoryID As Guid
    Public Property PageID As Guid
    Public Property Active As Boolean
    Public Property SortOrder As Integer
    Public Property Criteria As String
    Public Property Message As String
    ''' <summary>
    ''' Each enum property has a _Value string companion marked XmlIgnore; only the enum is
    ''' serialized, and nothing here keeps the two in sync.
    ''' </summary>
    Public Property MessageFormat As Formats = Formats.Text
    <Xml.Serialization.XmlIgnore()>
    Public Property MessageFormat_Value As String
    Public Property MessageTiming As Timings = Timings.Display
    <Xml.Serialization.XmlIgnore()>
    Public Property MessageTiming_Value As String
    Public Property MessageType As Types = Types.Information
    <Xml.Serialization.XmlIgnore()>
    Public Property MessageType_Value As String
    Public Property Modified As DateTime
    <Xml.Serialization.XmlIgnore()>
    Public Property Action_Value As String
    ''' <summary>
    ''' Unlike ActionData.Action, this Action is serialized, with Message as the default.
    ''' </summary>
    Public Property Action As Actions = Actions.Message

    ''' <summary>
    ''' Containing any parameters for the action to run.RESERVED FOR FUTURE USE
    ''' </summary>
    Public Property ActionData As String

    ''' <summary>
    ''' Used for the ExecuteTable action
    ''' </summary>
    Public Property ExecuteTable As List(Of String)

    Public Property Connection As String

    ''' <summary>
    ''' V2 actiondata
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property ActionDataObject As ActionData


    ''' <summary>
    ''' Produces text like "Check stock (Qty &gt; 0)" from Description and Criteria.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Description} ({Criteria})"
    End Function

    ''' <summary>
    ''' XmlSerializer writes enum members by name, so renaming a member in this or the following
    ''' enums breaks reading previously stored XML.
    ''' </summary>
    Public Enum Formats
        Text
        Html
    End Enum
    Public Enum Timings
        Display
        AfterSave
    End Enum
    Public Enum Types
        Information
        [Error]
        PopUp
    End Enum

    ''' <summary>
    ''' Member numeric values follow declaration order from 0, so inserting or reordering members
    ''' changes the values stored by anything that persists them as numbers.
    ''' </summary>
    Public Enum Actions
        Message
        Orbis
        StoredProcedure
        ExecuteTable
        AccessDenied
        EasyWordMerge
        N8n
    End Enum

End Class
End Namespace
