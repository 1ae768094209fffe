' Holds serializable data for document merging: selection fields that describe user criteria,
' output format settings, save information for a generated document, and template documents with
' attachments. Topics and output formats arrive as single database characters. Assigning those
' string properties maps them at once to enum values and throws on an unknown character. Selection
' values arrive as one delimited string, which is parsed into a list on each assignment. The enum
' and list forms are XML-ignored, so only the string forms pass through XML and are re-parsed by
' their setters on deserialization.
Imports RalnoNo.Actions
Imports Exact.Web.UI.Controls
Imports System.Xml.Serialization
Imports Exact.Data
Imports GarlaTor.General
Imports RalnoNo.General
Imports Exact.Documents.Common

<Serializable()>
Public Class SelectionField
    ''' <summary>
    ''' Fields start enabled and are only disabled by an explicit assignment.
    ''' </summary>
    Public Sub New()
        Enabled = True
    End Sub
    Public Enum Topics
        Project
        ParentProject
        Debtor
        Creditor
        Account
        ContactPerson
        Assortment
        Item
        Employee
        SalesForecast
        Request
        [Date]
        DateRange
        YesNo
        Text
        [Integer]
        [Double]
        Quotation
    End Enum
    ''' <summary>
    ''' Keeps the character exactly as assigned, so the getter returns the stored text rather than
    ''' rebuilding it from Topic.
    ''' </summary>
    Private mTopicAsDatabaseChar As String
    ''' <summary>
    ''' Not serialized, and setting it directly leaves TopicAsDatabaseChar unchanged, so the two can
    ''' disagree if only Topic is assigned.
    ''' </summary>
    <XmlIgnore()>
    Public Property Topic() As Topics
        Get
            Return _Topic
        End Get
        Set(Value As Topics)
            _Topic = Value
        End Set
    End Property
    Public Property TopicAsDatabaseChar() As String
        Get
            Return mTopicAsDatabaseChar
        End Get
        Set(Value As String)
            InitTopic(Value)
        End Set
    End Property
    ''' <summary>
    ''' The raw character is stored before the mapping, so an unknown code stays in
    ''' mTopicAsDatabaseChar even though the exception propagates. Matching is case-sensitive: "B"
    ''' gives Date but "b" throws. Nothing also falls through to Case Else and throws.
    ''' </summary>
    Private Sub InitTopic(topicChar As String)
        mTopicAsDatabaseChar = topicChar
        Select Case topicChar
            Case "4" : Me.Topic = Topics.Account
            Case "6" : Me.Topic = Topics.Assortment
            Case "5" : Me.Topic = Topics.ContactPerson
            Case "3" : Me.Topic = Topics.Creditor
            Case "B" : Me.Topic = Topics.Date
            Case "C" : Me.Topic = Topics.DateRange
            Case "2" : Me.Topic = Topics.Debtor
            Case "G" : Me.Topic = Topics.Double
            Case "8" : Me.Topic = Topics.Employee
            Case "F" : Me.Topic = Topics.Integer
            Case "7" : Me.Topic = Topics.Item
            Case "1" : Me.Topic = Topics.ParentProject
            Case "0" : Me.Topic = Topics.Project
            Case "A" : Me.Topic = Topics.Request
            Case "9" : Me.Topic = Topics.SalesForecast
            Case "E" : Me.Topic = Topics.Text
            Case "D" : Me.Topic = Topics.YesNo
            Case "H" : Me.Topic = Topics.Quotation
            Case Else
                Throw New NotImplementedException("Unknown Selectionfield topic: " & topicChar)
        End Select
    End Sub
    Private mSelectionValuesAsString As String
    Public Property SelectionValuesAsString As String
        Get
            Return mSelectionValuesAsString
        End Get
        Set(Value As String)
            InitSelectionValues(Value)
        End Set
    End Property
    ''' <summary>
    ''' Entries are separated by ";" and each entry has the form "value,caption,termID". For
    ''' example, "1,Yes,123;0" gives Value "1", Caption "Yes", CaptionTermID 123, and then Value
    ''' "0", Caption "0", CaptionTermID 0. Parts after the third are ignored.
    ''' </summary>
    Private Sub InitSelectionValues(selectionValuesText As String)
        mSelectionValuesAsString = selectionValuesText
        ' The list is replaced on every assignment, so null or blank text leaves an empty list,
        ' not Nothing. Before the first assignment, SelectionValues is Nothing.
        Me.SelectionValues = New List(Of SelectionValue)
        If (selectionValuesText Is Nothing) OrElse (selectionValuesText.Trim().Length = 0) Then Return
        Dim values = selectionValuesText.Split(";"c)
        For Each value In values
            ' Skips empty entries, such as the one after a trailing ";".
            If value.Trim().Length = 0 Then Continue For
            Dim v = New SelectionValue
            Dim parts = value.Split(","c)
            v.Value = parts(0).Trim()
            v.Caption = v.Value
            ' A missing or blank caption falls back to the value itself.
            If parts.Length > 1 AndAlso parts(1).Trim().Length > 0 Then v.Caption = parts(1).Trim()
            If parts.Length > 2 Then
                ' A term ID that is not numeric results in 0.
                If Int32.TryParse(parts(2).Trim(), v.CaptionTermID) = False Then v.CaptionTermID = 0
            End If
            Me.SelectionValues.Add(v)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilt from SelectionValuesAsString on each assignment of that string. Editing this list
    ''' does not update the string, so the edits are lost on XML serialization.
    ''' </summary>
    <XmlIgnore>
    Public Property SelectionValues As List(Of SelectionValue)
    Public Property ID As String
    Public Property DisplayOrder As Integer
    Private _Topic As Topics
    Public Property Caption As String
    Public Property CaptionID As Integer
    Public Property SelectionCriteria As String
    Public Property ColumnName As String
    Public Property LinkToSelection As SelectionField
    Public Property Enabled As Boolean

End Class
' SaveInformation Voor een bestaand document
<Serializable()>
Public Class OutputFormatSaveInformation
    Public Sub New()

    End Sub
    ' Basis gegevens:
    Public Property FileName As String

    Public Property Subject As String

    Public Property DocumentType As Integer

    Public Property Version As String

    Public Property Owner As Integer

    Public Property OwnerType As Integer
    ' val-pn
    Public Property OwnerTypeValue As String

    ' Kolomregels
    Public Property Column_ProjectNr As Column

    Public Property Column_Assortment As Column

    ' Kolomregels, optie voor muntiek
    Public Property Column_ItemCode As Column

    Public Property Column_Associate As Column

    Public Property Column_ContactID As Column

    Public Property Column_SecurityLevel As Column

    Public Property Column_Resource As Column

    Public Property Column_Opportunity As Column

    ' Tags
    Public Property Tags As List(Of String)

End Class
<Serializable()>
Public Class OutputFormat
    Public Property ID As String
    ' NOT used! Wordt in Session opgeslagen
    ' Document is als var hier niet set. En als je deze niet NULL maakt, wordt hij ook niet gesaved. Dan is het document verscheurd. 
    Public Property Document As OutputFormatSaveInformation = Nothing

    Public Property IsDefault As Boolean

    Public Property FormatDatabaseChar As String
        Get
            Return mFormatDatabaseChar
        End Get
        Set(value As String)
            InitFormat(value)
        End Set
    End Property
    Private mFormatDatabaseChar As String
    ''' <summary>
    ''' "0" maps to Docx, "1" to PDF and "2" to HTML. Any other character, including Nothing, throws
    ''' after the raw value has already been stored.
    ''' </summary>
    Private Sub InitFormat(formatChar As String)
        mFormatDatabaseChar = formatChar
        Select Case formatChar
            Case "0" : Me.Format = Actions.Enums.DocumentFormat.Docx
            Case "1" : Me.Format = Actions.Enums.DocumentFormat.PDF
            Case "2" : Me.Format = Actions.Enums.DocumentFormat.HTML
            Case Else
                Throw New Exception("Unknown Outputformat: " & formatChar)
        End Select
    End Sub
    ''' <summary>
    ''' Not serialized. Only FormatDatabaseChar travels through XML and sets this property through
    ''' InitFormat.
    ''' </summary>
    <XmlIgnore()>
    Public Property Format As Actions.Enums.DocumentFormat
    ''' <summary>
    ''' Returns an empty string for a format outside the three known ones, whereas ContentType
    ''' throws for the same case.
    ''' </summary>
    <XmlIgnore()>
    Public ReadOnly Property FormatByName As String
        Get
            If Format = Actions.Enums.DocumentFormat.Docx Then
                Return "docx"
            ElseIf Format = Actions.Enums.DocumentFormat.PDF Then
                Return "pdf"
            ElseIf Format = Actions.Enums.DocumentFormat.HTML Then
                Return "html"
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives the MIME type that matches Format. Unknown formats throw with the numeric enum value
    ''' in the message.
    ''' </summary>
    <XmlIgnore()>
    Public ReadOnly Property ContentType As String
        Get
            If Format = Actions.Enums.DocumentFormat.Docx Then
                Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            ElseIf Format = Actions.Enums.DocumentFormat.PDF Then
                Return "Application/pdf"
            ElseIf Format = Actions.Enums.DocumentFormat.HTML Then
                Return "text/html"
            Else
                Throw New Exception("Not implemented: ContenType for format " & CInt(Format))
            End If
        End Get
    End Property

End Class
<Serializable()>
Public Class TemplateDocument
    Public Property ID As String
    Public Property HID As Integer
    Public Property Title As String
    Public Property FileName As String
    Public Property Extension As String
    Public Property Document As Byte()
    Public Property AttachmentList As List(Of TemplateAttachment)
End Class
<Serializable()>
Public Class SelectionValue
    ''' <summary>
    ''' Initializes every member so that a parsed entry never has a Nothing Value or Caption.
    ''' </summary>
    Public Sub New()
        Me.Value = ""
        Me.Caption = ""
        Me.CaptionTermID = 0
    End Sub
    Public Property Value As String
    Public Property Caption As String
    Public Property CaptionTermID As Integer
End Class
