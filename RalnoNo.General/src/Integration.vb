' Derives, from a web page's file name, which entity the page shows, along with the table and key
' column that hold that entity, the key's data type, the page's button bar and hidden input, and
' the page's registered ID. The constructor stores the environment and connection, InitPageData
' fills the page fields by a case-insensitive name match, and then the page ID is looked up if it
' is still empty. All read-only properties return those fields unchanged. GetDescriptionForKey
' reads display text for a key on some card pages, and every database read goes through one
' DataHelper that is created on first use.
Imports Exact
Imports Exact.Data

''' <summary>
''' After construction no member writes the page fields again, although ColumnTypeInfo hands out the
''' live list.
''' </summary>
Public Class Integration
    ''' <summary>
    ''' The environment and connection are kept so that DataHelper and QueryBuilder can be built
    ''' from them later.
    ''' </summary>
    Private env As Core.Environment
    Private conn As EDLConnection

    ''' <summary>
    ''' pageName is a page file name such as "ProCard.aspx". A Nothing name throws
    ''' NullReferenceException in InitPageData, and an unmatched name throws
    ''' NotImplementedException, so construction never ends with PagesEnum.Unknown.
    ''' </summary>
    Public Sub New(pageName As String, ByRef env As Core.Environment, ByRef conn As EDLConnection)
        ' env and conn must be assigned before InitPageData, because the account and contact
        ' branches already query through DataHelper, which is built from these two fields on first
        ' access.
        Me.env = env
        Me.conn = conn
        _pageName = pageName
        InitPageData()
        ' Card pages whose ID was already resolved by InitPageData skip this lookup. Any other
        ' page must be registered in RalnoNoASPXSupported under its own name, or
        ' NotSupportedException is thrown.
        If _page <> PagesEnum.Unknown AndAlso (_IsSearchPage OrElse Not String.IsNullOrEmpty(_entityValueHiddenInput)) Then
            ' If the lookup done in InitPageData returned Nothing, the name the caller passed is
            ' also tried before NotSupportedException is thrown.
            If _pageID Is Nothing Then
                _pageID = DataHelper.SingleValue("RalnoNoASPXSupported", "PageName", pageName, "ID")
                If _pageID Is Nothing Then Throw New NotSupportedException()
            End If
            _pageName = pageName
        End If
    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, so these defaults are set before
    ''' InitPageData overwrites them and are not reset afterwards.
    ''' </summary>
    Private _pageID As Object = Nothing
    Private _pageName As String = Nothing
    Private _page As PagesEnum = PagesEnum.Unknown
    ''' <summary>
    ''' Empty for search pages and a control name for card pages; the constructor reads it together
    ''' with _IsSearchPage to decide whether the ID lookup runs.
    ''' </summary>
    Private _entityValueHiddenInput As String = Nothing
    Private _keyColumnName As String = Nothing
    Private _tableName As String = Nothing
    ''' <summary>
    ''' Holds "String", "Guid" or "Integer", the type of the key column's values.
    ''' </summary>
    Private _datatypeName As String = Nothing
    Private _buttonBarName As String = Nothing
    Private _IsSearchPage As Boolean = False

    Private Sub InitPageData()
        ' Lowercasing makes the match case-insensitive, so "ProCard.aspx" and "procard.aspx"
        ' behave the same; every Case string must therefore be written in lowercase.
        Dim PageName As String = _pageName.ToLower
        Select Case PageName
            Case "procard.aspx"
                _page = PagesEnum.ProCard
                _entityValueHiddenInput = "Project"
                _tableName = "PrProject"
                _keyColumnName = "ProjectNr"
                _datatypeName = "String"
                _buttonBarName = "Buttons"
            ' Two names share one configuration, and the ID is read under the fixed name
            ' "CRMAccountCard.aspx", so "crmaccountref.aspx" gets the same registered ID as the
            ' card itself.
            Case "crmaccountcard.aspx", "crmaccountref.aspx"
                _page = PagesEnum.CRMAccountCard
                _entityValueHiddenInput = "ID"
                _tableName = "cicmpy"
                _keyColumnName = "cmp_wwn"
                _datatypeName = "Guid"
                _buttonBarName = "Buttons"
                _pageID = DataHelper.SingleValue("RalnoNoASPXSupported", "PageName", "CRMAccountCard.aspx", "ID")
            ' Both contact page names take their ID from "CRMContactCard.aspx", in the same way as
            ' the account pages.
            Case "crmcontactcard.aspx", "crmcontactcardgeneral.aspx"
                _page = PagesEnum.CRMContactCard
                _entityValueHiddenInput = "ContactID"
                _tableName = "cicntp"
                _keyColumnName = "cnt_id"
                _datatypeName = "Guid"
                _buttonBarName = "btnBar"
                _pageID = DataHelper.SingleValue("RalnoNoASPXSupported", "PageName", "CRMContactCard.aspx", "ID")
            ' Shares table, key and data type with the account card, but has its own PagesEnum
            ' value and no ID set here, so the constructor looks up its ID under its own name.
            Case "crmpersonaccountcard.aspx"
                _page = PagesEnum.CRMPersonAccountCard
                _entityValueHiddenInput = "ID"
                _tableName = "cicmpy"
                _keyColumnName = "cmp_wwn"
                _datatypeName = "Guid"
                _buttonBarName = "Buttons"
            Case "wflrequest.aspx"
                _page = PagesEnum.WflRequest
                _entityValueHiddenInput = "RequestID"
                _tableName = "Absences"
                _keyColumnName = "ID"
                _datatypeName = "Guid"
                _buttonBarName = "btnBar"
            ' Search pages leave the hidden input empty, set _IsSearchPage and add the column
            ' kinds they offer; crmsearch is the only one that adds two.
            Case "crmsearch.aspx"
                _page = PagesEnum.CRMSearch
                _entityValueHiddenInput = ""
                _tableName = "cicmpy"
                _keyColumnName = "cmp_wwn"
                _datatypeName = "Guid"
                _buttonBarName = "SearchBtn"
                _IsSearchPage = True
                _columnTypes.Add(New ColumnType With {.Caption = "Account", .CaptionID = 8, .Code = Enums.DEFCOLUMNTYPE_ACCOUNT})
                _columnTypes.Add(New ColumnType With {.Caption = "Contact person", .CaptionID = 8484, .Code = Enums.DEFCOLUMNTYPE_CONTACTPERSON})
            Case "wflsearch.aspx"
                _page = PagesEnum.WflSearch
                _entityValueHiddenInput = ""
                _tableName = "Absences"
                _keyColumnName = "ID"
                _datatypeName = "Guid"
                _buttonBarName = "SearchBtn"
                _IsSearchPage = True
                _columnTypes.Add(New ColumnType With {.Caption = "Request", .CaptionID = 16, .Code = Enums.DEFCOLUMNTYPE_REQUEST})
            Case "prosearch.aspx"
                _page = PagesEnum.ProSearch
                _entityValueHiddenInput = ""
                _tableName = "PrProject"
                _keyColumnName = "ProjectNr"
                _datatypeName = "String"
                _buttonBarName = "sbButton"
                _IsSearchPage = True
                _columnTypes.Add(New ColumnType With {.Caption = "Project", .CaptionID = 8657, .Code = Enums.DEFCOLUMNTYPE_PROJECT})
            Case "hrmresourcesearch.aspx"
                _page = PagesEnum.HRMResourceSearch
                _entityValueHiddenInput = ""
                _tableName = "humres"
                _keyColumnName = "res_id"
                _datatypeName = "Integer"
                _buttonBarName = "sbButton"
                _IsSearchPage = True
                _columnTypes.Add(New ColumnType With {.Caption = "Resource", .CaptionID = 12, .Code = Enums.DEFCOLUMNTYPE_RESOURCE})
            Case "hrmresourcecard.aspx"
                _page = PagesEnum.HRMResourceCard
                _entityValueHiddenInput = "ID"
                _tableName = "humres"
                _keyColumnName = "res_id"
                _datatypeName = "Integer"
                _buttonBarName = "Buttonbar1"
            Case "logsearch.aspx"
                _page = PagesEnum.LogSearch
                _entityValueHiddenInput = ""
                _tableName = "Items"
                _keyColumnName = "ItemCode"
                _datatypeName = "String"
                _buttonBarName = "SearchButtonBar"
                _IsSearchPage = True
                _columnTypes.Add(New ColumnType With {.Caption = "Item", .CaptionID = 8702, .Code = Enums.DEFCOLUMNTYPE_ITEM})
            Case "logitemcard.aspx"
                _page = PagesEnum.LogItemCard
                _entityValueHiddenInput = "Item"
                _tableName = "Items"
                _keyColumnName = "ItemCode"
                _datatypeName = "String"
                _buttonBarName = "Buttons"
            Case "crmoppsearch.aspx"
                _page = PagesEnum.CRMOppSearch
                _entityValueHiddenInput = ""
                _tableName = "Opportunities"
                _keyColumnName = "ID"
                _datatypeName = "Integer"
                _buttonBarName = "btnbar"
                _IsSearchPage = True
                _columnTypes.Add(New ColumnType With {.Caption = "Opportunity", .CaptionID = 34831, .Code = Enums.DEFCOLUMNTYPE_OPPORTUNITY})
            Case "crmopportunitycard.aspx"
                _page = PagesEnum.CRMOpportunityCard
                _entityValueHiddenInput = "ID"
                _tableName = "Opportunities"
                _keyColumnName = "ID"
                _datatypeName = "Integer"
                _buttonBarName = "Buttons"
            Case "crmquotationmaint.aspx"
                _page = PagesEnum.CRMQuotationMaint
                _entityValueHiddenInput = "ID"
                _tableName = "QuotationHeaders"
                _keyColumnName = "ID"
                _datatypeName = "Integer"
                _buttonBarName = "btnMain"
            Case "logassortment.aspx"
                _page = PagesEnum.LogAssortment
                _entityValueHiddenInput = "Assortment"
                _tableName = "ItemAssortment"
                _keyColumnName = "Assortment"
                _datatypeName = "Integer"
                _buttonBarName = "btnbar"
            ' Any name not listed stops construction here, before the page ID lookup.
            Case Else
                Throw New NotImplementedException("InitPageData for page: " & _pageName)
        End Select
    End Sub

    Public ReadOnly Property PageID As Object
        Get
            Return _pageID
        End Get
    End Property

    Public ReadOnly Property PageName As String
        Get
            Return _pageName
        End Get
    End Property

    Public ReadOnly Property Page As PagesEnum
        Get
            Return _page
        End Get
    End Property

    Public ReadOnly Property EntityValueHiddenInput As String
        Get
            Return _entityValueHiddenInput
        End Get
    End Property

    Public ReadOnly Property TableName As String
        Get
            Return _tableName
        End Get
    End Property

    Public ReadOnly Property KeyColumnName As String
        Get
            Return _keyColumnName
        End Get
    End Property

    Public ReadOnly Property DatatypeName As String
        Get
            Return _datatypeName
        End Get
    End Property


    Public ReadOnly Property ButtonBarName As String
        Get
            Return _buttonBarName
        End Get
    End Property

    Public ReadOnly Property IsSearchPage As Boolean
        Get
            Return _IsSearchPage
        End Get
    End Property

    Private _columnTypes As New List(Of ColumnType)
    ''' <summary>
    ''' Returns the list itself rather than a copy, so items a caller adds or removes change what
    ''' this instance reports; card pages leave it empty.
    ''' </summary>
    Public ReadOnly Property ColumnTypeInfo As List(Of ColumnType)
        Get
            Return _columnTypes
        End Get
    End Property

    ''' <summary>
    ''' Get 'description' by specified key value
    ''' </summary>
    ''' <param name="KeyValue">The key value to get description for</param>
    ''' <returns>The description</returns>
    Public Function GetDescriptionForKey(KeyValue As Object) As String
        Dim QB As New QueryBuilder(conn)
        Dim Description As String
        Dim HID As Integer
        ' Each case reads one column from the row whose key column equals KeyValue; both account
        ' page kinds read cmp_name from cicmpy.
        Select Case Page
            Case PagesEnum.CRMAccountCard, PagesEnum.CRMPersonAccountCard
                Description = DataHelper.SingleValue("cicmpy", "cmp_wwn", KeyValue, "cmp_name")
            Case PagesEnum.CRMQuotationMaint
                Description = DataHelper.SingleValue("QuotationHeaders", "ID", KeyValue, "QuotationNo")
            Case PagesEnum.CRMContactCard
                Description = DataHelper.SingleValue("cicntp", "cnt_id", KeyValue, "fullname")
            Case PagesEnum.LogAssortment
                Description = DataHelper.SingleValue("ItemAssortment", "Assortment", KeyValue, "Description")
            Case PagesEnum.ProCard
                Description = DataHelper.SingleValue("PrProject", "ProjectNr", KeyValue, "Description")
            Case PagesEnum.WflRequest
                ' HID is read separately from the description, and CInt turns a Nothing result
                ' into 0. For example, HID 17 with description "Holiday" gives the formatted 17
                ' followed by " - Holiday".
                HID = CInt(DataHelper.SingleValue("Absences", "ID", KeyValue, "HID"))
                Description = DataHelper.SingleValue("Absences", "ID", KeyValue, "Description")
                Description = Core.Tools.FormatHumanID(HID) & " - " & Description
            ' Search pages and the resource, item and opportunity cards have no description lookup
            ' and return Nothing rather than an empty string.
            Case Else
                Return Nothing
        End Select

        Return Description
    End Function

    ''' <summary>
    ''' WMIntegration.aspx Pages
    ''' </summary>
    Public Enum PagesEnum
        ''' <summary>
        ''' Unknown is 0 and each later member takes the next integer in declaration order, so
        ''' inserting a member shifts the numbers of all members after it.
        ''' </summary>
        Unknown = 0
        ProCard
        CRMAccountCard
        CRMContactCard
        CRMPersonAccountCard
        WflRequest
        CRMSearch
        WflSearch
        ProSearch
        HRMResourceSearch
        HRMResourceCard
        LogSearch
        LogItemCard
        CRMOppSearch
        CRMOpportunityCard
        CRMQuotationMaint
        LogAssortment
    End Enum

    ''' <summary>
    ''' One column kind offered by a search page: Code holds a DEFCOLUMNTYPE_* code, Caption an
    ''' English label and CaptionID a number stored with that label.
    ''' </summary>
    Public Class ColumnType
        Public Property Code As String
        Public Property Caption As String
        Public Property CaptionID As Integer
    End Class

    Private mDataHelper As DataHelper = Nothing
    ''' <summary>
    ''' Created on first access and reused for every later query, so all lookups made by one
    ''' instance share a single DataHelper.
    ''' </summary>
    Private ReadOnly Property DataHelper As DataHelper
        Get
            If mDataHelper Is Nothing Then mDataHelper = New DataHelper(conn, env)
            Return mDataHelper
        End Get
    End Property

End Class
