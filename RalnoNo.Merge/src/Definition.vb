Imports Exact.Core
Imports Exact.Data
Imports Exact.Documents.Common
Imports Exact.Repository

''' <summary>
''' header structure
''' </summary>
''' <remarks>
'''  <TemplateDefinition xmlns = "">
'''  <ID>Scribe_Contract_Filters_Contracts__Paid</RalnoNo_ID>
'''  <Description>Contracten(en) genereren</Description>
'''  <SearchSQLQuery>SELECT 
''' 		g.cscllitID AS id 
'''		FROM cscallit AS g
''' 		WHERE g.cscllitID LIKE '%search%' </RalnoNo_SearchSQLQuery>
'''  <Query>SELECT 
''' 		g.cscllitID AS ID,
''' 		g.cscllitID AS Nummer,
'''		g.description AS Omschr,
'''		g.pfromdat AS GeldigVanaf,
'''		g.pdeflastdat AS GeldigTot,
'''		g.aamountunit AS Cascodeenh,
'''		CASE WHEN g.pcumunrece <= g.aamountunit THEN '1' ELSE '0' END AS Betaald
'''		FROM cscallit	AS g
''' 	WHERE 1 = 2</Query>
'''  <Columns>
'''    <Column Name="ID" Key="1"/>
'''    <Column Name="Nummer"/>
'''    <Column Name="Omschr"/>
'''    <Column Name="GeldigVanaf"/>
'''    <Column Name="GeldigTot"/>
'''    <Column Name="Cascodeenh"/>
'''    <Column Name="Betaald"/>
'''  </Columns>
'''  <SelectionFields>
'''    <SelectionField>
'''      <Name>Contractnummer</Name>
'''      <Description>Contractnummer</Description>
'''      <SQLQuery/>
'''      <SQLKey/>
'''      <SQLDescription/>
'''      <SourceColumn/>
'''      <SourceColumnKey/>
'''      <SourceColumnDescription/>
'''      <RecordSelectionSpecFetchTextsForField>Contractnummer</RecordSelectionSpecFetchTextsForField>
'''      <RecordSelectionSpecFetchTextsForTable/>
'''      <Type>0</Type>
'''      <Mandatory>false</Mandatory>
'''      <ShowInProcess>true</ShowInProcess>
'''      <ShowInSubmit>false</ShowInSubmit>
'''      <ValidationType>0</ValidationType>
'''      <ValidationValue/>
'''      <ValidationErrorMessage/>
'''      <Message/>
'''      <DocumentProperty/>
'''      <DefaultValue/>
'''    </SelectionField>
'''  </SelectionFields>
'''  <TemplateDocument>
'''    <FileName>Design.docx</FileName>
'''    <DocumentType>docx</DocumentType>
'''  </TemplateDocument>
'''  <SkipPreview>false</SkipPreview>
'''  <SkipResult>false</SkipResult>
'''  <SecurityRoles/>
'''  <SecurityFunctions/>
'''  <Lists/>
'''  <Charts/>
'''  <NewPagePerRecord>false</NewPagePerRecord>
'''  <FixedAttachments/>
'''</TemplateDefinition>
''' </remarks>
<Serializable()>
Public Class Definition

    Public Property ID As String
    Public Property HID As Integer
    Public Property Title As String
    Public Property Description As String
    Public Property Connection As String
    Public Property SkipAttachments As Boolean
    Public Property SkipPreview As Boolean
    Public Property SkipResult As Boolean
    ''' <summary>
    ''' This is persisted only through StatusAsString. Set that property rather than this one when
    ''' the status must survive serialization.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Property Status As DefinitionStatus
    Public Property RunInBackgroundJob As Boolean

    ' without fields we need to build the query from fragments
    Public Property SQLQuery_Select As String
    Public Property SQLQuery_From As String
    Public Property SQLQuery_Where As String
    Public Property SQLQuery_WhereFromSelection As String
    Public Property SQLQuery_OrderBy As String

    Public Property NewPagePerRecord As Boolean

    Public Property TemplateDocument As TemplateDocument

    Public Property Columns As List(Of Column)
    Public Property SelectionFields As List(Of SelectionField)
    Public Property OutputFormats As List(Of OutputFormat)
    Private mSelectedOutputFormat As OutputFormat = Nothing

    Public Property Lists As List(Of List)
    Public Property Charts As List(Of Chart)

    Public Property SecurityRoles As List(Of Integer)
    Public Property SecurityFunctions As List(Of Integer)

    Public Property FixedAttachments As List(Of FixedAttachment)

    Public Property Actions As List(Of Action)
    Public Property EnvVars As List(Of EnvVar)

    Public Property SynergyIntegration As List(Of IntegrationButton)

    Public Property ExportDate As Date?

    <Xml.Serialization.XmlIgnore()> Public Property ProcessLogName As String

    Dim mStatusAsString As String

    Public Property StatusAsString As String
        Get
            Return mStatusAsString
        End Get

        Set(value As String)
            ' Status is not serialized, so it is restored through this setter. Only "R", "T" and
            ' "A" are recognized. Any other value, including Nothing or an empty string, means
            ' Development.
            If value = "R" Then
                MyClass.Status = DefinitionStatus.Released
            ElseIf value = "T" Then
                MyClass.Status = DefinitionStatus.Test
            ElseIf value = "A" Then
                MyClass.Status = DefinitionStatus.Archived
            Else
                MyClass.Status = DefinitionStatus.Development
            End If

            ' The raw value is kept even when it was not recognized, so the getter returns what
            ' was set, not a code derived from Status.
            mStatusAsString = value
        End Set
    End Property

    Function SQLQuery(ByRef env As Exact.Core.Environment,
                      ConnectionName As String) As String
        Dim helpers = New General.SQLParserHelpers(env, ConnectionName)

        Dim q As String

        ' The query is assembled from the stored fragments plus the selection-driven where clause.
        q = helpers.BuildQueryExtraWhere(MyClass.SQLQuery_Select,
                                         MyClass.SQLQuery_From,
                                         MyClass.SQLQuery_Where,
                                         MyClass.SQLQuery_WhereFromSelection,
                                         MyClass.SQLQuery_OrderBy)

        ' A query that is empty or only whitespace is rejected rather than run.
        If q.Trim().Length = 0 Then
            Throw New Exception("Missing SQL Query")
        End If

        Return q

    End Function

    ' short cut
    <Xml.Serialization.XmlIgnore()>
    Property SelectedOutputFormat As OutputFormat
        Get
            ' OutputFormats must not be Nothing here. An empty list leaves the selection unset and
            ' returns Nothing.
            If mSelectedOutputFormat Is Nothing AndAlso Me.OutputFormats.Count > 0 Then
                ' The first format flagged IsDefault wins. If none is flagged, the first format in
                ' the list is used.
                mSelectedOutputFormat = OutputFormats.FirstOrDefault(Function(x) x.IsDefault)
                If mSelectedOutputFormat Is Nothing Then mSelectedOutputFormat = OutputFormats.First()
            End If

            Return mSelectedOutputFormat
        End Get
        Set(value As OutputFormat)
            ' Assigning Nothing clears the cached choice, so the next read picks the default
            ' again.
            mSelectedOutputFormat = value
        End Set
    End Property

    ''' <summary>
    ''' The values are implicit (Development = 0 up to Archived = 3). Reordering the members changes
    ''' their numbers.
    ''' </summary>
    Enum DefinitionStatus
        Development
        Test
        Released
        Archived
    End Enum

End Class
