' Loads a stored list definition (SQL text, connection name, paging, sorting and parameter
' settings), checks the license and read rights, runs the query over the named connection, and
' then either fills a ListView web control with typed, formatted cells or serializes the rows to
' JSON. Callers run InitList first, which loads requestInfo, validates the query and connection
' and sets ReadData, and then InitListData, which applies paging and sorting, runs the query and
' builds the columns. The ListView later raises GetData, which List_OnGetData renders from the
' shared queryData. In HTML mode the result columns are renamed to positional names, and
' mOriginalColumnName keeps the aliases whose prefixes (URL, TERMID, CHKKEY, HTML, HID) steer
' rendering. Optional TotalsWorker totals add group, carry-forward, subtotal and grand-total rows
' to both outputs.
Imports Exact.Core
Imports Exact.Web.UI
Imports Exact.Web.UI.Controls
Imports Exact.Repository
Imports Exact.Workflow.UI.Controls
Imports Exact.Data
Imports Exact.Common
Imports Exact.Web.UI.Page
Imports GarlaTor.General.Models
Imports QuavaVan.General
Imports GarlaTor.General
Imports GarlaTor.General.Models.License
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.IO.Compression

''' <summary>
''' One instance serves one list request. requestInfo, queryData, the parameter cache and the totals
''' state persist between InitList, InitListData and the GetData event, so the same instance must
''' handle all three in that order.
''' </summary>
Public Class EasyListWorker

    ''' <summary>
    ''' Fixed widths chosen by data type in CreateColumns; they are collected in ColumnWidths and
    ''' written inline into cells when column headers are hidden.
    ''' </summary>
    Private Const COL_WIDTH_HID As String = "80px"
    Private Const COL_WIDTH_NUMBER As String = "100px"
    Private Const COL_WIDTH_DATE As String = "125px"
    Private Const COL_WIDTH_GUID As String = "150px"

    ''' <summary>
    ''' Prefix for ListView column IDs, so several lists on one page get distinct IDs. For HID 42 it
    ''' becomes "col42", and the first visible column's ID is "col421".
    ''' </summary>
    Private COL_NAME_PREFIX As String = "col"

    ReadOnly Property ColumnNamePrefix As String
        Get
            Return COL_NAME_PREFIX
        End Get
    End Property

    ''' <summary>
    ''' _ID and _HID identify the list definition; either may be supplied, and
    ''' ReadRequestInformation looks up the other from it.
    ''' </summary>
    Private _ID As String
    Private _HID As Integer
    ''' <summary>
    ''' True means every row is rendered without paging; InitList_HandleGetData decides the value.
    ''' </summary>
    Private _ShowAll As Boolean = False
    Private _WidgetID As String

    ''' <summary>
    ''' Stays Nothing until ReadRequestInformation succeeds; most members assume it is set once
    ''' InitList has returned True.
    ''' </summary>
    Private requestInfo As RequestInformation = Nothing
    ''' <summary>
    ''' Set by InitLicenseInfo when no valid license module is found; it limits the rendered rows
    ''' and adds notice rows.
    ''' </summary>
    Private demoMode As Boolean = False

    ''' <summary>
    ''' Result of GetDataEasy; only its first table is read, sorted and rendered.
    ''' </summary>
    Dim queryData As DataSet = Nothing
    ''' <summary>
    ''' Gate for running the query: InitLicenseInfo sets it True, and later validation failures in
    ''' InitList_RequestInformation set it False, so GetData and CreateColumns then do nothing.
    ''' </summary>
    Dim ReadData As Boolean = False

    ''' <summary>
    ''' Set by ShowNoDataFound when the message belongs inside the list; List_OnGetData writes it as
    ''' one spanning row.
    ''' </summary>
    Dim sNoDataErrorMessageInList As String

    Dim ReadOnly env As Environment
    Dim ReadOnly conn As EDLConnection
    Dim ReadOnly term As Term

    ''' <summary>
    ''' Declared WithEvents so List_OnGetData can handle the control's GetData event.
    ''' </summary>
    WithEvents List As ListView
    Dim ReadOnly errNoDataFound As BCErrorMessages
    Dim ReadOnly errLicense As BCErrorMessages
    Dim ReadOnly IsExporting As Boolean
    Dim ReadOnly IsPrinting As Boolean
    Dim ReadOnly IsPostBack As Boolean
    Dim ReadOnly InWidget As Boolean = False
    Dim ReadOnly IsModal As Boolean
    ''' <summary>
    ''' Switches to the JSON path: no paging setup, no ListView columns, and result columns keep
    ''' their query aliases.
    ''' </summary>
    Property IsJson As Boolean
    Dim ReadOnly IsJavascript As Boolean
    Dim mNeedSQLParameters As Boolean = False

    ''' <summary>
    ''' One width per non-helper result column in creation order, including the checkbox column;
    ''' List_OnGetData indexes it with a running colNr on the first row.
    ''' </summary>
    Private ColumnWidths As List(Of String)
    ''' <summary>
    ''' IDs of numeric columns, used by GetCSSAlignment to build a right-align rule.
    ''' </summary>
    Private ColumnAlignRight As List(Of String)

    Dim easyMenu As ConnectionStringHelper = Nothing
    Dim useConn As ConnectionString = Nothing

    Dim checkboxColumn As ListViewCheckBoxColumn = Nothing

    ''' <summary>
    ''' Totals state: the definition is loaded per request ID in InitList_RequestInformation, the
    ''' runtime is resolved against the real columns in GetData, and the segments are rebuilt on
    ''' each render.
    ''' </summary>
    Dim totalsDef As TotalsWorker.TotalsDefinition = Nothing
    Dim totalsRt As TotalsWorker.Runtime = Nothing
    Dim totalsSegments As List(Of List(Of TotalsWorker.Segment)) = Nothing
    Dim mVisibleColumns As List(Of TotalsWorker.ColumnInfo) = Nothing

    ''' <summary>
    ''' When True, GetDataAsJson inserts total rows, and GetData also sorts by group columns in JSON
    ''' mode so that groups are contiguous.
    ''' </summary>
    Property AppendTotalsToJson As Boolean = False

    Public ReadOnly Property VisibleColumns As List(Of TotalsWorker.ColumnInfo)
        Get
            Return mVisibleColumns
        End Get
    End Property

    Public ReadOnly Property NeedSQLParameters As Boolean
        Get
            Return mNeedSQLParameters
        End Get
    End Property

    ''' <summary>
    ''' Returns True while no request is loaded; in that state the setter does nothing.
    ''' </summary>
    Public Property ShowColumnHeaders As Boolean
        Get
            If requestInfo IsNot Nothing Then
                Return requestInfo.ShowColumnHeaders
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If requestInfo IsNot Nothing Then
                requestInfo.ShowColumnHeaders = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only if at least one parameter definition is not a separator.
    ''' </summary>
    Public ReadOnly Property HasParametersDefined As Boolean
        Get
            If requestInfo Is Nothing OrElse requestInfo.Parameters_Info Is Nothing Then
                Return False
            Else
                Return requestInfo.Parameters_Info.Any(Function(x) Not x.ParamType = ParameterInfo.ParamTypes.Seperator)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only stores collaborators and flags and derives the column prefix; no data access happens
    ''' until InitList. The pIsJason value becomes IsJson.
    ''' </summary>
    Sub New(ByRef env As Environment, ByRef term As Term,
        ByRef List As ListView, ByRef errNoDataFound As BCErrorMessages,
        ByRef errLicense As BCErrorMessages,
        IsExporting As Boolean, IsPrinting As Boolean, IsPostBack As Boolean,
        pHID As Integer, pID As String, pInWidget As Boolean, pIsModal As Boolean, pIsJason As Boolean,
        WidgetID As String, IsJavascript As Boolean)

        Me.env = env
        Me.conn = env.Connection
        Me.List = List
        Me.term = term
        Me.errNoDataFound = errNoDataFound
        Me.errLicense = errLicense
        Me.IsExporting = IsExporting
        Me.IsPrinting = IsPrinting
        Me.IsPostBack = IsPostBack
        Me.IsJavascript = IsJavascript

        _HID = pHID
        _ID = pID

        _WidgetID = WidgetID

        Me.InWidget = pInWidget
        Me.IsModal = pIsModal
        Me.IsJson = pIsJason

        ' The widget ID takes precedence only inside a widget; otherwise the HID is used. InitList
        ' repeats this rule after the HID may have been resolved.
        If pInWidget AndAlso Not String.IsNullOrWhiteSpace(WidgetID) Then
            COL_NAME_PREFIX = String.Format("col{0}", WidgetID)
        Else
            COL_NAME_PREFIX = String.Format("col{0}", pHID)
        End If

    End Sub

    ''' <summary>
    ''' First step for callers. The user setting AlreTorListRequestType must be zero or more; if it
    ''' is not, a widget just returns False and a page redirects to the settings page, which ends
    ''' the response. False also means the definition is unreadable or required parameters are
    ''' missing.
    ''' </summary>
    Public Function InitList() As Boolean

        If env.Setting(SettingType.User, "AlreTorListRequestType", -1) < 0 Then
            If InWidget Then
                Return False
            Else
                HttpContext.Current.Response.Redirect("SelvoRioettings.aspx", True)
            End If
        End If

        If Not InitList_RequestInformation() Then
            Return False
        End If

        ' Recomputed because ReadRequestInformation may have filled _HID from an ID lookup. A
        ' worker built with only an ID started with "col0" and now gets "col" plus the real HID.
        If InWidget AndAlso Not String.IsNullOrWhiteSpace(_WidgetID) Then
            COL_NAME_PREFIX = String.Format("col{0}", _WidgetID)
        Else
            COL_NAME_PREFIX = String.Format("col{0}", _HID)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Second step, run after InitList has returned True. It returns False when the query was not
    ''' run or produced no rows.
    ''' </summary>
    Public Function InitListData()

        If Not InitList_HandleGetData() Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds one CSS rule for all numeric columns. For example, {"col421", "col423"} gives
    ''' "#col421, #col423 { text-align: right; }". With no numeric columns it returns "", which
    ''' List_OnGetData treats as nothing to write.
    ''' </summary>
    Function GetCSSAlignment() As String
        Dim result As String

        result = ""

        If ColumnAlignRight Is Nothing OrElse ColumnAlignRight.Count = 0 Then
            Return result
        End If

        For Each colName As String In ColumnAlignRight

            If result.Length > 0 Then
                result = result & ", "
            End If

            result = result & String.Format("#{0}", colName)

        Next

        result = result & " { text-align: right; }"

        Return result
    End Function

    ''' <summary>
    ''' Returns an empty string rather than a JSON array when there is no table or no rows.
    ''' Otherwise it serializes the first table's rows, with total rows inserted when
    ''' AppendTotalsToJson is set.
    ''' </summary>
    Function GetDataAsJson() As String
        If queryData Is Nothing OrElse queryData.Tables Is Nothing OrElse queryData.Tables.Count = 0 OrElse queryData.Tables(0).Rows.Count = 0 Then
            Return ""
        End If

        Dim js As New JavaScriptSerializer

        Dim listData As List(Of Dictionary(Of String, Object)) = DataTableToList(queryData.Tables(0))
        If AppendTotalsToJson Then
            listData = AppendTotalRows(listData)
        End If

        Return js.Serialize(listData)

    End Function

    ''' <summary>
    ''' Produces one dictionary per row, keyed by column name, in table order. Non-null Date values
    ''' become "yyyy-MM-ddTHH:mm:ss" strings, so JavaScriptSerializer does not apply its own date
    ''' encoding to them.
    ''' </summary>
    Public Function DataTableToList(table As DataTable) As List(Of Dictionary(Of String, Object))
        Dim result As List(Of Dictionary(Of String, Object))
        Dim cell As Object

        result = New List(Of Dictionary(Of String, Object))

        For Each vRow As DataRow In table.Rows

            Dim ListRow As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

            For Each vColumn As DataColumn In table.Columns

                cell = vRow(vColumn)

                If vColumn.DataType Is GetType(Date) AndAlso Not IsDBNull(cell) Then
                    cell = CDate(cell).ToString("yyyy-MM-ddTHH:mm:ss")
                End If

                ListRow(vColumn.ColumnName) = cell

            Next
            result.Add(ListRow)

        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns False only when the definition cannot be read or when required parameter values are
    ''' missing. Other problems (no SQL, a commit-tran pattern, an unusable connection) add messages
    ''' to errLicense and clear ReadData, but still return True so the page can show the messages.
    ''' These checks must follow InitLicenseInfo, because that call sets ReadData back to True.
    ''' </summary>
    Private Function InitList_RequestInformation() As Boolean

        If Not ReadRequestInformation() OrElse requestInfo Is Nothing Then
            Return False
        End If

        InitLicenseInfo()

        totalsDef = TotalsWorker.GetDefinition(env, conn, requestInfo.ID)


        If Not String.IsNullOrWhiteSpace(requestInfo.SQLQuery) Then

            ' Lower-cases the query and turns each line break into one space: CRLF first becomes
            ' CR, stray LFs are dropped, and CRs become spaces. "COMMIT\r\nTRAN" therefore becomes
            ' "commit tran".
            Dim CheckQuery As String = requestInfo.SQLQuery.ToLower()
            CheckQuery = CheckQuery.Replace(vbCrLf, vbCr)
            CheckQuery = CheckQuery.Replace(vbLf, "")
            CheckQuery = CheckQuery.Replace(vbCr, " ")

            Dim inx As Integer
            ' This is a plain substring search: "commit" followed anywhere later by "tran" rejects
            ' the query, not only when the two are adjacent words.
            inx = CheckQuery.IndexOf("commit")
            If inx > -1 AndAlso CheckQuery.IndexOf("tran", inx) > -1 Then

                If errLicense IsNot Nothing Then
                    errLicense.Errors.Add(term.ConstructTerm(16188, "Not supported", 0, ":commit tran"))
                End If
                ReadData = False
            End If

        Else

            If errLicense IsNot Nothing Then
                errLicense.Errors.Add(term.ConstructTerm(9019, "The following data is missing", 0, ":SQL Query"))
            End If
            ReadData = False

        End If

        ' Must exist before the connection check below, which looks up the connection string
        ' through it.
        easyMenu = New ConnectionStringHelper()
        If Not IsValidConnectionStringNameAndInitEasyConnection() Then
            ReadData = False

            If errLicense IsNot Nothing Then
                errLicense.Errors.Add(term.ConstructTerm(9019, "The following data is missing", 0, ":Connection String"))
            End If
        End If

        If requestInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(requestInfo.SQLQuery) Then

            ' A case-insensitive "@p1" in the SQL is the only signal that parameters are needed.
            ' Without it, the request is switched to never ask for parameters.
            If requestInfo.SQLQuery.ToLower().Contains("@p1") Then
                mNeedSQLParameters = True

                ' Filling the parameter cache here means InitList reports failure until values are
                ' available. A Nothing or empty result stops initialisation.
                Dim tParams() As Object = GetParams()
                If tParams Is Nothing OrElse tParams.Count = 0 Then
                    ReadData = False

                    Return False
                End If

            Else
                requestInfo.AskParameter = RequestInformation.AskParameters.No
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' For HTML output it configures paging and sorting on the ListView, then runs GetData, builds
    ''' columns, shows totals warnings and sets the record-count caption. JSON output always shows
    ''' all rows and skips the ListView setup. Paging is turned off while exporting or printing, and
    ''' the page size falls back to 50 when RecordsPerPage is 0 or less.
    ''' </summary>
    Private Function InitList_HandleGetData() As Boolean

        _ShowAll = True
        If IsJson Then
            _ShowAll = True
        Else
            If requestInfo.AllowPaging AndAlso Not IsExporting AndAlso Not IsPrinting Then
                _ShowAll = False
                If requestInfo.RecordsPerPage > 0 Then
                    List.PageSize = requestInfo.RecordsPerPage
                Else
                    List.PageSize = 50
                End If
                With List
                    .ShowPageSize = True
                    .Paging.ShowPageNumber = True
                    .Paging.ValidationAs = Controls.ValidationAs.Valid
                End With
            Else
                With List
                    .ShowPageSize = False
                    .Paging.ShowPageNumber = False
                    .Paging.ValidationAs = Controls.ValidationAs.Valid
                End With
            End If

            If requestInfo.AllowSorting Then
                List.AutoPostBack = True
                ' The default sort column uses the same prefix plus 1-based visible-column number
                ' that GetData compares with List.SortColumn. With prefix "col42" and
                ' DefaultSortColumn 3, it becomes "col423".
                List.DefaultSortColumn = COL_NAME_PREFIX & CStr(requestInfo.DefaultSortColumn)
                List.DefaultSortDescending = (requestInfo.DefaultSortDirection = RequestInformation.SortDirections.DESC)

                ' Inside a widget the setting name combines HID and widget ID, so each widget
                ' instance gets its own key.
                If InWidget Then
                    List.Setting = String.Format("CSWel{0}{1}", _HID, _WidgetID)
                Else
                    List.Setting = String.Format("CSel{0}", _HID)
                End If
                List.EnableSetting = True
            Else
                List.EnableSetting = False
            End If
        End If

        ' Must run before CreateColumns, which reads the renamed columns and mOriginalColumnName
        ' filled here.
        Dim bDataFound As Boolean = GetData()

        If Not IsJson Then

            CreateColumns()

            ShowTotalsWarnings()

            ' Counts every row of the first table, not only the rows of the current page.
            If requestInfo.ShowRecordCount Then
                Dim nrRecords As Integer = 0
                If queryData IsNot Nothing AndAlso queryData.Tables.Count > 0 Then
                    nrRecords = queryData.Tables(0).Rows.Count
                End If
                List.Caption = String.Format("{0}: {1}", requestInfo.RecordCountLabel, nrRecords.ToString)
            End If

        End If

        Return bDataFound
    End Function

    Public ReadOnly Property EasyListRequestInfo As RequestInformation
        Get
            Return requestInfo
        End Get
    End Property

    ''' <summary>
    ''' Both branches set ReadData True, so a missing or invalid license still runs the query. It
    ''' switches on demoMode, adds a demo notice and any module errors to errLicense, and a blocked
    ''' license also turns the messages into warning mode.
    ''' </summary>
    Private Sub InitLicenseInfo()

        Dim easyLicense As GarlaTor.General.LicenseHelper = New GarlaTor.General.LicenseHelper(env)
        Dim licObject As LicenseModule = easyLicense.GetLicenseModule(Modules.EasyList)
        Dim errors As List(Of String)

        If licObject IsNot Nothing AndAlso licObject.IsValid Then
            demoMode = False
            ReadData = True
        Else
            demoMode = True
            ReadData = True

            If errLicense IsNot Nothing Then
                errLicense.Errors.Add(term.String(508, "Demo license"))
            End If

            If errLicense IsNot Nothing Then
                errors = easyLicense.GetLicenseModuleErrors(licObject)
                If errors IsNot Nothing Then
                    For Each err As String In errors
                        errLicense.Errors.Add(err)
                    Next
                End If
            End If
        End If

        If licObject IsNot Nothing AndAlso licObject.Status = License.Status.Blocked AndAlso errLicense IsNot Nothing Then
            errLicense.Mode = Controls.BCErrorMessages.BCErrorMessagesMode.Warning
        End If

    End Sub


    ''' <summary>
    ''' Maps the connection's type to requestInfo.DataSource: Synergy, Globe and Custom map to
    ''' Synergy, Globe and SQL. A blank name, an unknown name or any other type returns False. The
    ''' name is trimmed only at its end.
    ''' </summary>
    Private Function IsValidConnectionStringNameAndInitEasyConnection() As Boolean
        If String.IsNullOrWhiteSpace(requestInfo.ConnectionStringName) Then
            Return False
        End If

        useConn = easyMenu.GetConnectionStringByName(env, requestInfo.ConnectionStringName.TrimEnd())
        If useConn Is Nothing Then Return False
        If useConn.ConnectionType = ConnectionString.ConnectionTypes.Synergy Then
            requestInfo.DataSource = RequestInformation.DataSources.Synergy
            Return True
        ElseIf useConn.ConnectionType = ConnectionString.ConnectionTypes.Globe Then
            requestInfo.DataSource = RequestInformation.DataSources.Globe
            Return True
        ElseIf useConn.ConnectionType = ConnectionString.ConnectionTypes.Custom Then
            requestInfo.DataSource = RequestInformation.DataSources.SQL
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Resolves the ID/HID pair from the Absences table, limited to rows whose Type equals the
    ''' user's request-type setting, then loads the definition and checks read permission. Given an
    ''' ID, it re-reads that ID under the type filter and then its HID. Given only an HID, it looks
    ''' up the ID and keeps the HID.
    ''' </summary>
    Private Function ReadRequestInformation() As Boolean

        If String.IsNullOrWhiteSpace(_ID) AndAlso _HID <= 0 Then
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(_ID) Then
            _ID = GetSingleValue("Absences", "ID", "ID", _ID, "Type", env.Setting(SettingType.User, "AlreTorListRequestType", -1))
            _HID = GetSingleValue("Absences", "HID", "ID", _ID)
        ElseIf _HID > 0 Then
            _ID = GetSingleValue("Absences", "ID", "HID", _HID, "Type", env.Setting(SettingType.User, "AlreTorListRequestType", -1))
        End If

        ' An ID that is not found under the type filter leaves _ID empty, and the HID lookup with
        ' Nothing gives 0, so this check returns False.
        If String.IsNullOrWhiteSpace(_ID) AndAlso _HID <= 0 Then
            Return False
        End If

        requestInfo = RequestInformationHelper.RequestInformationForID(env, conn, _ID)

        If requestInfo Is Nothing Then
            Return False
        End If

        If Not RequestInformationHelper.UserMayRead(env, conn, requestInfo) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Cache of parameter values built once by GetParams and reset by ClearParams; it holds an
    ''' Object() array.
    ''' </summary>
    Dim mQueryParams As Object = Nothing

    ''' <summary>
    ''' Builds a SELECT of one column with one or two parameterized WHERE conditions. Each parameter
    ''' number is the value's 1-based position in QueryParams, so the second condition gets 2. A
    ''' Nothing Value returns Nothing without a query, and the query option also yields Nothing when
    ''' no row matches.
    ''' </summary>
    Private Function GetSingleValue(TableName As String, ColumnName As String, ColumnNameValue As String, Value As Object, Optional ColumnNameValue2 As String = Nothing, Optional Value2 As Object = Nothing) As Object

        If Value Is Nothing Then
            Return Nothing
        End If

        Dim QueryParams As New List(Of Object)

        Dim qb As QueryBuilder = New QueryBuilder(conn)
        With qb
            .Select = ColumnName
            .From = TableName

            QueryParams.Add(Value)
            .AppendWhereParameter(ColumnNameValue, QueryParams.Count)

            If Not String.IsNullOrWhiteSpace(ColumnNameValue2) Then
                QueryParams.Add(Value2)
                .AppendWhereParameter(ColumnNameValue2, QueryParams.Count)
            End If

        End With

        Return conn.Query(qb, QueryParams.ToArray, EDLQueryOptions.ReturnNullIfNoData)
    End Function

    ''' <summary>
    ''' Sort expressions are joined with ", ", so a column whose name contains a comma is renamed to
    ''' "sortcol" plus a counter, and the original name is kept in renamed for GetData to restore.
    ''' For example, "Total, net" becomes "sortcol1". Names without a comma, names that match no
    ''' column, and names already renamed (looked up case-insensitively) are returned without a new
    ''' rename.
    ''' </summary>
    Private Function SortSafeColumnName(ByRef table As DataTable, columnName As String, ByRef renamed As Dictionary(Of DataColumn, String)) As String

        If String.IsNullOrEmpty(columnName) OrElse columnName.IndexOf(","c) < 0 Then
            Return columnName
        End If

        For Each kvp In renamed
            If String.Equals(kvp.Value, columnName, StringComparison.OrdinalIgnoreCase) Then Return kvp.Key.ColumnName
        Next

        Dim column As DataColumn = table.Columns(columnName)
        If column Is Nothing Then Return columnName
        renamed.Add(column, columnName)

        column.ColumnName = "sortcol" & renamed.Count.ToString
        Return column.ColumnName

    End Function

    ''' <summary>
    ''' Maps positional names such as "col2" to the query aliases. It is filled only in HTML mode,
    ''' and CreateColumns and List_OnGetData index it for every column.
    ''' </summary>
    Dim mOriginalColumnName As Dictionary(Of String, String)
    ''' <summary>
    ''' Runs the query, renames columns (HTML only), finds the user's sort column, resolves totals,
    ''' sorts by group columns and then the user column, and restores any comma-name columns. It
    ''' returns True only when the first table has rows.
    ''' </summary>
    Private Function GetData() As Boolean

        If Not ReadData Then
            Return False
        End If

        GetDataEasy()

        mOriginalColumnName = New Dictionary(Of String, String)
        If queryData IsNot Nothing AndAlso queryData.Tables.Count > 0 Then
            Dim dt As DataTable = queryData.Tables(0)

            Dim sSortRaw As String = Nothing
            If Not IsJson Then
                ' colNr is increased before use, so the first column is named "col2". With aliases
                ' Name, URLNx and Amount, the names become col2, col3 and col4, while sort numbers
                ' count only Name (1) and Amount (2). Those numbers match the ListView IDs
                ' prefix+1 and prefix+2 that CreateColumns assigns.
                Dim sortColNr As Integer = 1
                Dim colNr As Integer = 1
                For Each col As DataColumn In dt.Columns
                    colNr += 1
                    Dim newName As String = "col" & colNr.ToString
                    mOriginalColumnName.Add(newName, col.ColumnName)
                    col.ColumnName = newName
                    ' URL and TERMID helper columns get no ListView column, so they are skipped in
                    ' the numbering to keep sort numbers in step with CreateColumns.
                    If Not IsHiddenHelperColumn(mOriginalColumnName(col.ColumnName)) Then
                        If sSortRaw Is Nothing AndAlso
                                requestInfo.AllowSorting AndAlso
                                Not List Is Nothing AndAlso
                                List.SortColumn = COL_NAME_PREFIX & CStr(sortColNr) Then

                            ' Only the first matching column is taken; the result is a DataView
                            ' sort term such as "col4 DESC".
                            sSortRaw = col.ColumnName & IIf(List.SortDescending, " DESC", " ASC")
                        End If
                        sortColNr += 1
                    End If
                Next
                ' In HTML mode, TotalsWorker sees the original aliases through the lookup; in JSON
                ' mode the names are already the aliases.
                mVisibleColumns = TotalsWorker.VisibleColumns(dt,
                    Function(c As DataColumn) mOriginalColumnName(c.ColumnName))
            Else
                mVisibleColumns = TotalsWorker.VisibleColumns(dt,
                    Function(c As DataColumn) c.ColumnName)
            End If

            totalsRt = TotalsWorker.Resolve(totalsDef, mVisibleColumns)

            Dim groupSort As New List(Of String)
            Dim renamed As New Dictionary(Of DataColumn, String)
            ' Group keys come first, ascending and in group order, so each group's rows are
            ' contiguous for segment building. With a group on X and a user sort of "col5 DESC",
            ' the result is "[X] ASC, col5 DESC".
            If totalsRt IsNot Nothing AndAlso totalsRt.HasGroups Then

                If Not IsJson OrElse AppendTotalsToJson Then
                    For Each grp As TotalsWorker.ResolvedGroup In totalsRt.Groups
                        groupSort.Add("[" & SortSafeColumnName(dt,
                            grp.Column.InternalName, renamed) & "] ASC")
                    Next
                End If

            End If

            If sSortRaw IsNot Nothing Then
                Dim userSortColumn As String = sSortRaw.Split(" "c)(0)
                ' The user sort is dropped when its column is already a group key, since the
                ' bracketed group term would repeat it.
                If Not groupSort.Exists(Function(p) p.StartsWith("[" & userSortColumn & "]")) Then
                    groupSort.Add(sSortRaw)
                End If
            End If

            ' The sorted copy from DataView.ToTable is merged back into the cleared original
            ' table, so queryData keeps referring to the same DataTable object.
            If groupSort.Count > 0 Then
                Dim dv As DataView = dt.DefaultView
                dv.Sort = String.Join(", ", groupSort)
                Dim sorted As DataTable = dv.ToTable()
                dt.Clear()
                dt.Merge(sorted)
                sorted.Dispose()
            End If

            ' Restores the names that were changed only for the sort expression, so later lookups
            ' by alias still work.
            For Each kvp In renamed
                kvp.Key.ColumnName = kvp.Value
            Next
        End If

        If queryData IsNot Nothing AndAlso queryData.Tables.Count > 0 AndAlso queryData.Tables(0).Rows.Count > 0 Then

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' A parameter supplied by hosting code: Number is its position, Value is used as given, and
    ''' Source picks the value as WebpartParamValue shows.
    ''' </summary>
    Private Class WebpartParam
        Property Number As Integer
        Property Value As Object
        Property Source As Integer
    End Class

    ''' <summary>
    ''' When non-empty, it replaces all other parameter sources in GetParams.
    ''' </summary>
    Private mAddWebpartParam As List(Of WebpartParam) = Nothing
    Private mMissingUrlParams As New List(Of Integer)

    ''' <summary>
    ''' Clears the added parameters, the cached values and the missing list, so the next GetParams
    ''' call rebuilds everything.
    ''' </summary>
    Public Sub ClearParams()
        mAddWebpartParam = Nothing
        mQueryParams = Nothing
        mMissingUrlParams.Clear()
    End Sub

    ''' <summary>
    ''' Adds the value at the next position with Source 1, which WebpartParamValue returns
    ''' unchanged.
    ''' </summary>
    Public Sub AddWebpartParam(Value As Object)
        Me.AddWebpartParam(0, Value, 1)
    End Sub
    Public Sub AddWebpartParam(ParamNumber As Integer, Value As Object, Source As Integer)
        If mAddWebpartParam Is Nothing Then
            mAddWebpartParam = New List(Of WebpartParam)
        End If

        ' A number of 0 or less means the next position: after two additions the third gets 3.
        ' Duplicate numbers are not checked, and GetParams orders by Number.
        If ParamNumber <= 0 Then
            ParamNumber = mAddWebpartParam.Count + 1
        End If

        mAddWebpartParam.Add(New WebpartParam() With {.Number = ParamNumber, .Value = Value, .Source = Source})
    End Sub

    ''' <summary>
    ''' Filled while GetParams resolves Source 7 parameters. Because GetParams caches, the list
    ''' reflects the first computation until ClearParams.
    ''' </summary>
    ReadOnly Property MissingUrlParams As List(Of Integer)
        Get
            Return mMissingUrlParams
        End Get
    End Property

    ''' <summary>
    ''' Source 7 reads "P" plus the number from the query string, Source 0 reads the current value
    ''' of the matching non-separator parameter definition, and any other source returns the stored
    ''' Value.
    ''' </summary>
    Private Function WebpartParamValue(wp As WebpartParam) As Object
        If wp.Source = 7 Then
            Dim value As String
            value = HttpContext.Current.Request.QueryString("P" & wp.Number)

            If String.IsNullOrWhiteSpace(value) Then
                ' A blank or absent URL value is recorded once by number and gives Nothing, so a
                ' parameter missing from the URL is both reported and passed as empty.
                If Not mMissingUrlParams.Contains(wp.Number) Then mMissingUrlParams.Add(wp.Number)
                Return Nothing
            Else
                Return value
            End If
        Else
            If wp.Source = 0 Then
                If requestInfo IsNot Nothing AndAlso requestInfo.Parameters_Info IsNot Nothing Then
                    Dim pi As ParameterInfo
                    pi = requestInfo.Parameters_Info.FirstOrDefault(Function(x) x.ParamType <> ParameterInfo.ParamTypes.Seperator And x.ParamNumber = wp.Number)
                    If pi IsNot Nothing Then
                        Return pi.CurrentValue
                    End If
                End If
                Return Nothing
            End If
        End If
        Return wp.Value
    End Function

    ''' <summary>
    ''' Returns cached values when present. Otherwise added parameters win. Next come the request's
    ''' parameter definitions in ParamNumber order, which return Nothing without caching when a
    ''' mandatory one has no value, so a later call retries. Last come posted or URL fields P1 to
    ''' P99.
    ''' </summary>
    Public Function GetParams() As Object()
        Dim ParamValue As String
        Dim name As String

        If mQueryParams Is Nothing Then
            If mAddWebpartParam Is Nothing OrElse mAddWebpartParam.Count = 0 Then
                Dim queryParams As List(Of Object) = New List(Of Object)

                If requestInfo.Parameters_Info IsNot Nothing AndAlso requestInfo.Parameters_Info.Count > 0 Then
                    If requestInfo.Parameters_Info.Exists(Function(x) x.ParamType <> ParameterInfo.ParamTypes.Seperator And x.Mandatory = True And x.CurrentValue Is Nothing) Then
                        Return Nothing
                    End If


                    For Each param As ParameterInfo In (From x In requestInfo.Parameters_Info Where x.ParamType <> ParameterInfo.ParamTypes.Seperator Order By x.ParamNumber)
                        queryParams.Add(param.CurrentValue)
                    Next
                Else

                    ' Normally it stops at the first absent name: P1 and P2 present gives two
                    ' values. While printing or exporting it does not stop, so the array always
                    ' holds 99 entries, with Nothing for absent ones.
                    For counter As Integer = 1 To 99

                        name = "P" & CStr(counter)

                        ' A request that asks for parameters above the list reads them from the
                        ' posted form; any other request reads them from the query string.
                        If requestInfo.AskParameter = RequestInformation.AskParameters.AboveEasyList Then
                            ParamValue = HttpContext.Current.Request.Form(name)
                        Else
                            ParamValue = HttpContext.Current.Request.QueryString(name)
                        End If
                        If ParamValue Is Nothing AndAlso Not IsPrinting AndAlso Not IsExporting Then Exit For
                        ' An empty string is stored as Nothing, just like an absent value in print
                        ' or export mode.
                        If ParamValue = "" Then ParamValue = Nothing
                        queryParams.Add(ParamValue)

                    Next
                End If

                mQueryParams = queryParams.ToArray
            Else
                Dim queryParams As List(Of Object) = New List(Of Object)

                For Each param As WebpartParam In (From x In mAddWebpartParam Order By x.Number)
                    queryParams.Add(WebpartParamValue(param))
                Next

                mQueryParams = queryParams.ToArray
            End If
        End If

        Return CType(mQueryParams, Object())
    End Function

    ''' <summary>
    ''' Builds the query command with CommitTransaction off. Synergy and Globe connections get
    ''' positional parameter values; other connections get named parameters P1 to Pn. A failure is
    ''' caught and shown in errNoDataFound as an error, and queryData keeps its previous value
    ''' (Nothing on first use).
    ''' </summary>
    Private Sub GetDataEasy()

        Dim exeQuery As New ConnectionStringHelper.ExecuteQueryCommand With {.Connection = useConn, .Sql = requestInfo.SQLQuery, .CommitTransaction = False}
        Dim Params() As Object = GetParams()

        If useConn.ConnectionType = ConnectionString.ConnectionTypes.Synergy OrElse
            useConn.ConnectionType = ConnectionString.ConnectionTypes.Globe Then
            exeQuery.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.ExactTransaction
            If Not Params Is Nothing AndAlso Params.Length > 0 Then
                exeQuery.ParamValues = New List(Of Object)
                Dim lst As List(Of Object) = exeQuery.ParamValues
                lst.AddRange(Params)
            End If
        Else
            exeQuery.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction
            If Not Params Is Nothing AndAlso Params.Length > 0 Then
                Dim names As New List(Of String)
                Dim values As New List(Of Object)
                Dim i As Integer = 0
                For Each param In Params
                    i = i + 1
                    ' Nothing and empty strings become DBNull for named parameters. Values {"", 5}
                    ' become P1 = DBNull and P2 = 5.
                    If param Is Nothing Then
                        param = DBNull.Value
                    ElseIf param.GetType.Name = "String" AndAlso param.ToString.Length = 0 Then
                        param = DBNull.Value
                    End If
                    names.Add("P" & i)
                    values.Add(param)
                Next
                exeQuery.ParamNames = names
                exeQuery.ParamValues = values
            End If
        End If

        Try
            queryData = easyMenu.GetDataSet(env, exeQuery)
        Catch ex As Exception
            If errNoDataFound IsNot Nothing Then
                errNoDataFound.Errors.Add(ex.Message)
                errNoDataFound.Mode = BCErrorMessages.BCErrorMessagesMode.Error
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Any non-zero ShowNoDataFound setting uses the definition's own message; zero falls back to
    ''' the standard term.
    ''' </summary>
    Public Function GetNoDataFoundMessage() As String
        If requestInfo.ShowNoDataFound <> 0 Then
            Return requestInfo.NoDataFoundMessage
        Else
            Return term.String(14278, "Nothing found")
        End If
    End Function

    ''' <summary>
    ''' Does nothing when the setting is No. In-list mode stores the message for List_OnGetData and,
    ''' when there is no table at all, adds an empty placeholder column. Otherwise the message goes
    ''' to errNoDataFound.
    ''' </summary>
    Private Sub ShowNoDataFound(NoDataAtAll As Boolean)
        If requestInfo.ShowNoDataFound = RequestInformation.NoDataFound.No Then Exit Sub

        Dim message As String = GetNoDataFoundMessage()

        If requestInfo.ShowNoDataFoundInResultList Then
            If NoDataAtAll Then
                Dim newList As New ListViewColumn
                With newList
                    .Caption = ""
                    .ID = COL_NAME_PREFIX & "NoData"
                End With
                List.Columns.Add(newList)
            End If

            sNoDataErrorMessageInList = message
            Exit Sub
        End If

        If errNoDataFound IsNot Nothing Then
            errNoDataFound.Errors.Add(message)
        End If

    End Sub

    ''' <summary>
    ''' Builds the ListView columns from the first table. Helper columns are skipped, the first
    ''' CHKKEY column becomes a checkbox column, and width comes from the data type or from a size
    ''' in the alias, with numeric columns right-aligned. With OpenLinkIfOneRecordResult and exactly
    ''' one row, the first URL column's value redirects the browser instead.
    ''' </summary>
    Private Sub CreateColumns()
        checkboxColumn = Nothing

        If ReadData Then
            If queryData Is Nothing OrElse queryData.Tables Is Nothing OrElse queryData.Tables.Count = 0 Then

                ShowNoDataFound(True)

            Else

                ColumnWidths = New List(Of String)
                ColumnAlignRight = New List(Of String)

                Dim OpenLinkIfSingleRecord As Boolean
                OpenLinkIfSingleRecord = False
                If requestInfo.OpenLinkIfOneRecordResult AndAlso queryData.Tables(0).Rows.Count = 1 Then OpenLinkIfSingleRecord = True

                Dim colNr As Integer = 1
                Dim columns As DataColumnCollection = queryData.Tables(0).Columns
                Dim sizeMatch As String = Nothing

                ' Hiding headers here also makes List_OnGetData write widths inline on the first
                ' row.
                If Not requestInfo.ShowColumnHeaders Then
                    List.HideCaption = True
                    List.HideHeader = True
                End If

                For Each col As DataColumn In columns
                    ' Every column has an entry, because GetData renamed them all in HTML mode.
                    Dim sOriginalColumnName = mOriginalColumnName(col.ColumnName)
                    If IsHiddenHelperColumn(sOriginalColumnName) Then
                        If IsURLColumn(sOriginalColumnName) Then
                            If OpenLinkIfSingleRecord Then
                                Dim Link = queryData.Tables(0).Rows(0)(col.ColumnName).ToString
                                If Not String.IsNullOrWhiteSpace(Link) Then
                                    HttpContext.Current.Response.Redirect(Link, True)
                                    Exit Sub
                                Else
                                    ' An empty link stops any later URL column from triggering the
                                    ' single-row redirect.
                                    OpenLinkIfSingleRecord = False
                                End If
                            End If
                        End If
                        Continue For
                    End If

                    ' Hier komt de standaard kolomevaluatie
                    Dim functionPart As String
                    Dim decimalsOverride As Integer
                    ' Splits the alias into the caption part, a decimals override and an optional
                    ' size. A non-blank size overrides the type-based width below.
                    TotalsWorker.ParseAlias(sOriginalColumnName, functionPart, decimalsOverride, sizeMatch)

                    Dim newList As IListViewColumn
                    Dim bIsNumeric As Boolean

                    ' Only the first CHKKEY column becomes a checkbox column, with ID
                    ' prefix+"chk"; later CHKKEY columns become text columns. colNr still
                    ' increases for it, so text IDs keep their positions.
                    If IsCheckboxColumn(functionPart) AndAlso checkboxColumn Is Nothing Then
                        checkboxColumn = New ListViewCheckBoxColumn With {.ID = COL_NAME_PREFIX & "chk", .Width = "10px", .Type = ListViewColumnType.NonDisplay, .SelectAllPrefix = COL_NAME_PREFIX & "chk"}
                        newList = checkboxColumn
                    Else
                        Dim textNewList As New ListViewColumn With {.Caption = TotalsWorker.ColumnCaption(term, functionPart, decimalsOverride), .ID = COL_NAME_PREFIX & CStr(colNr)}
                        newList = textNewList
                        bIsNumeric = False

                        ' HID-style columns get the HID width whatever their type, and they are
                        ' not added to the right-aligned set.
                        If IsHIDColumn(sOriginalColumnName) Then
                            newList.Width = COL_WIDTH_HID
                        ElseIf _
                            col.DataType Is GetType(Integer) OrElse col.DataType Is GetType(Short) OrElse
                            col.DataType Is GetType(Int32) OrElse col.DataType Is GetType(Long) OrElse
                            col.DataType Is GetType(Int64) OrElse col.DataType Is GetType(UInt32) OrElse
                            col.DataType Is GetType(UInt64) OrElse col.DataType Is GetType(UInt16) OrElse
                            col.DataType Is GetType(UInteger) OrElse col.DataType Is GetType(ULong) OrElse
                            col.DataType Is GetType(UShort) OrElse col.DataType Is GetType(Short) Then
                            newList.Width = COL_WIDTH_NUMBER
                            bIsNumeric = True
                        ElseIf _
                            col.DataType Is GetType(Double) OrElse col.DataType Is GetType(Decimal) OrElse
                            col.DataType Is GetType(Single) Then
                            newList.Width = COL_WIDTH_NUMBER
                            bIsNumeric = True
                        ElseIf _
                            col.DataType Is GetType(Boolean) OrElse col.DataType Is GetType(Byte) OrElse
                            col.DataType Is GetType(SByte) Then
                            newList.Width = COL_WIDTH_NUMBER
                        ElseIf _
                            col.DataType Is GetType(DateTime) OrElse col.DataType Is GetType(Date) Then
                            newList.Width = COL_WIDTH_DATE
                        ElseIf col.DataType Is GetType(Guid) Then
                            newList.Width = COL_WIDTH_GUID
                        ElseIf col.DataType Is GetType(Byte()) Then
                            newList.Width = COL_WIDTH_NUMBER
                            bIsNumeric = True
                        End If

                        If requestInfo.AllowSorting Then
                            newList.Sorting = Controls.Sorting.Automatic
                        End If
                    End If

                    If Not String.IsNullOrWhiteSpace(sizeMatch) Then
                        newList.Width = sizeMatch
                    End If
                    ' Exactly one entry per created column, so List_OnGetData must step its colNr
                    ' once per such column to stay aligned.
                    ColumnWidths.Add(newList.Width)
                    List.Columns.Add(newList)

                    If bIsNumeric Then
                        ColumnAlignRight.Add(newList.ID)
                    End If

                    colNr += 1
                Next

                'kijken of data gevonden is
                If queryData.Tables(0).Rows Is Nothing OrElse queryData.Tables(0).Rows.Count = 0 Then
                    ShowNoDataFound(False)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Totals are drawn only in HTML rendering; the JSON path uses AppendTotalRows with its own
    ''' checks.
    ''' </summary>
    Private ReadOnly Property TotalsActive() As Boolean
        Get
            Return totalsRt IsNot Nothing AndAlso totalsRt.IsActive AndAlso Not IsJson AndAlso List IsNot Nothing AndAlso mVisibleColumns IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shows totals configuration warnings to administrators only, switching errLicense to warning
    ''' mode and prefixing each line.
    ''' </summary>
    Private Sub ShowTotalsWarnings()
        If totalsRt Is Nothing OrElse totalsRt.Warnings.Count = 0 Then
            Exit Sub
        End If
        If errLicense Is Nothing Then
            Exit Sub
        End If
        If Not env.IsAdmin Then
            Exit Sub
        End If

        errLicense.Mode = Controls.BCErrorMessages.BCErrorMessagesMode.Warning
        For Each warningLine In totalsRt.Warnings
            errLicense.Errors.Add("Totalen: " & warningLine)
        Next
    End Sub

    ''' <summary>
    ''' Group segments are rebuilt on every render, limited to lastIndex so demo mode does not total
    ''' rows it hides. The grand total needs no segments.
    ''' </summary>
    Private Sub InitTotalsSegments(lastIndex As Integer)
        totalsSegments = Nothing
        If Not TotalsActive OrElse Not totalsRt.HasGroups Then
            Exit Sub
        End If
        totalsSegments = TotalsWorker.BuildSegments(queryData.Tables(0), totalsRt, lastIndex)
    End Sub

    ''' <summary>
    ''' At the top of a later page, each group whose segment began before startRow gets a
    ''' carry-forward row from the segment start up to the row before the page, outer groups first.
    ''' A segment over rows 40 to 60 and a page starting at 50 give a carry forward over rows 40 to
    ''' 49.
    ''' </summary>
    Private Function RenderTransportRows(rowNr As Integer, startRow As Integer) As Integer
        If totalsSegments Is Nothing Then
            Return rowNr
        End If

        For i As Integer = 0 To totalsRt.Groups.Count - 1
            Dim carryForward As TotalsWorker.Segment = TotalsWorker.SegmentAt(totalsSegments(i), startRow)
            If carryForward Is Nothing OrElse carryForward.StartIndex >= startRow Then
                Continue For
            End If
            rowNr = RenderTotalRow(rowNr, carryForward.Group,
                carryForward.StartIndex, startRow - 1, term.String(4144, "Carry forward") & ": ", True)
        Next

        Return rowNr
    End Function

    ''' <summary>
    ''' At the bottom of a page, each group whose segment continues past endRow gets a subtotal from
    ''' the segment start to endRow, inner groups first. A segment over 40 to 60 and a page ending
    ''' at 49 give a subtotal over 40 to 49.
    ''' </summary>
    Private Function RenderSubtotalRows(rowNr As Integer, endRow As Integer) As Integer
        If totalsSegments Is Nothing Then
            Return rowNr
        End If

        For i As Integer = totalsRt.Groups.Count - 1 To 0 Step -1
            Dim subtotal As TotalsWorker.Segment = TotalsWorker.SegmentAt(totalsSegments(i), endRow)
            If subtotal Is Nothing OrElse subtotal.EndIndex <= endRow Then
                Continue For
            End If
            rowNr = RenderTotalRow(rowNr, subtotal.Group,
                subtotal.StartIndex, endRow, term.String(7114, "Subtotal") & ": ", False)
        Next

        Return rowNr
    End Function

    ''' <summary>
    ''' After data row i, each group whose segment ends exactly at i gets a total row, inner groups
    ''' first, and a blank row follows the outermost group's total. With outer A and inner B both
    ''' ending at row 9, the order is B total, A total, blank.
    ''' </summary>
    Private Function RenderGroupTotalsEndingAt(i As Integer, rowNr As Integer) As Integer
        If totalsSegments Is Nothing Then
            Return rowNr
        End If

        For j As Integer = totalsRt.Groups.Count - 1 To 0 Step -1
            Dim active As TotalsWorker.Segment = TotalsWorker.SegmentAt(totalsSegments(j), i)
            If active Is Nothing OrElse active.EndIndex <> i Then
                Continue For
            End If
            rowNr = RenderTotalRow(rowNr, active.Group, active.StartIndex, active.EndIndex, "", False)
            If j = 0 Then
                rowNr = RenderBlankRow(rowNr)
            End If
        Next

        Return rowNr
    End Function

    Private Function RenderBlankRow(rowNr As Integer) As Integer
        Dim lv As ListView = List
        lv.RowStart(rowNr)
        lv.RowCell("&nbsp;", String.Format("colspan=""{0}""", List.ColSpan), False)
        lv.RowEnd()
        Return rowNr + 1
    End Function

    ''' <summary>
    ''' Always sums from row 0 to lastIndex, whichever page is shown; nothing is drawn without a
    ''' grand total definition or with no rows.
    ''' </summary>
    Private Function RenderGrandTotalRow(rowNr As Integer, lastIndex As Integer) As Integer
        If totalsRt.GrandTotal Is Nothing OrElse lastIndex < 0 Then
            Return rowNr
        End If
        Return RenderTotalRow(rowNr, totalsRt.GrandTotal, 0, lastIndex, "", False)
    End Function

    Private Const TOTAL_ROW_STYLE As String = "font-weight: bold; border-top: 1px solid #999;"
    Private Const TRANSPORT_ROW_STYLE As String = "font-style: italic; border-bottom: 1px solid #999;"

    ''' <summary>
    ''' Aggregates rows fromIndex to toIndex inclusive, so 3 to 7 counts 5 rows. Aggregated columns
    ''' get right-aligned values. The caption goes in the group column, or for a grand total in the
    ''' first visible column that is neither aggregated nor a checkbox, and it spans the
    ''' non-aggregated columns after it. Remaining cells are empty.
    ''' </summary>
    Private Function RenderTotalRow(rowNr As Integer,
                                    group As TotalsWorker.ResolvedGroup,
                                    fromIndex As Integer, toIndex As Integer,
                                    prefix As String, isTransport As Boolean) As Integer

        Dim data As DataTable = queryData.Tables(0)
        Dim values As List(Of TotalsWorker.AggregateValue) = TotalsWorker.Aggregate(data, fromIndex, toIndex, totalsRt.Columns)
        Dim rowCount As Integer = toIndex - fromIndex + 1
        Dim caption As String = prefix & TotalsWorker.FormatCaption(env, term, group, data, fromIndex, rowCount, mVisibleColumns)
        Dim rowStyle As String = If(isTransport, TRANSPORT_ROW_STYLE, TOTAL_ROW_STYLE)

        Dim captionRawIndex As Integer = 0
        If group IsNot Nothing AndAlso group.Column IsNot Nothing Then
            captionRawIndex = group.Column.Nr
        Else
            For Each firstText In mVisibleColumns
                If totalsRt.IsAggregated(firstText.Nr) OrElse firstText.IsCheckbox Then Continue For
                captionRawIndex = firstText.Nr
                Exit For
            Next
        End If

        Dim lv As ListView = List
        lv.RowStart(rowNr)
        Dim i As Integer = 0
        Do While i < mVisibleColumns.Count
            Dim column As TotalsWorker.ColumnInfo = mVisibleColumns(i)
            Dim runCol As TotalsWorker.ResolvedColumn = totalsRt.GetColumn(column.Nr)

            If runCol IsNot Nothing Then
                Dim valueRow As TotalsWorker.AggregateValue = values.Find(Function(v) v.Column Is runCol)
                lv.RowCell(TotalsWorker.FormatAggregate(env, term, valueRow),
                             String.Format("style=""text-align: right; {0}""", rowStyle), True)
                i += 1
                Continue Do
            End If

            If column.Nr = captionRawIndex Then
                Dim span As Integer = 1
                ' With visible columns Name, Region, Amount, only Amount aggregated and Name as
                ' caption column, the caption cell gets colspan 2.
                Do While i + span < mVisibleColumns.Count AndAlso
                        totalsRt.GetColumn(mVisibleColumns(i + span).Nr) Is Nothing
                    span += 1
                Loop

                lv.RowCell(caption,
                             String.Format("colspan=""{0}"" style=""{1}""", span, rowStyle), True)

                i += span
                Continue Do
            End If

            lv.RowCell("", String.Format("style=""{0}""", rowStyle), True)
            i += 1
        Loop
        lv.RowEnd()
        lv = Nothing

        Return rowNr + 1
    End Function

    ''' <summary>
    ''' JSON counterpart of the HTML totals, without paging: segments cover all rows up to maxIndex.
    ''' After each row come totals for the segments ending there, inner first, with a blank entry
    ''' after the outermost, and the grand total goes last. The input is returned unchanged when
    ''' totals are inactive.
    ''' </summary>
    Private Function AppendTotalRows(listData As List(Of Dictionary(Of String, Object))) As List(Of Dictionary(Of String, Object))
        If totalsRt Is Nothing OrElse Not totalsRt.IsActive OrElse mVisibleColumns Is Nothing OrElse listData Is Nothing Then
            Return listData
        End If

        Dim data As DataTable = queryData.Tables(0)
        ' Bounded by the shorter of the table and the list, so an index never runs past either
        ' one.
        Dim maxIndex As Integer = Math.Min(data.Rows.Count, listData.Count) - 1
        Dim segments As List(Of List(Of TotalsWorker.Segment)) = TotalsWorker.BuildSegments(data, totalsRt, maxIndex)
        Dim result As New List(Of Dictionary(Of String, Object))

        For rowIndex As Integer = 0 To maxIndex
            result.Add(listData(rowIndex))

            If segments Is Nothing Then
                Continue For
            End If

            For segmentIndex As Integer = segments.Count - 1 To 0 Step -1
                Dim state As TotalsWorker.Segment = TotalsWorker.SegmentAt(segments(segmentIndex), rowIndex)
                If state Is Nothing OrElse state.EndIndex <> rowIndex Then
                    Continue For
                End If

                result.Add(BuildTotalDictionary(data, state.Group, state.StartIndex, state.EndIndex))
                If segmentIndex = 0 Then
                    result.Add(BuildBlankDictionary(data))
                End If
            Next
        Next

        If totalsRt.GrandTotal IsNot Nothing AndAlso maxIndex >= 0 Then
            result.Add(BuildTotalDictionary(data, totalsRt.GrandTotal, 0, maxIndex))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Gives every table column a key set to Nothing, so a total entry has the same shape as a data
    ''' row. It then fills raw aggregates by column name and puts the caption in the group column if
    ''' that column is text, otherwise in the first visible text column that is neither aggregated
    ''' nor a checkbox. The "__easylisttotal" flag marks the entry as a total.
    ''' </summary>
    Private Function BuildTotalDictionary(table As DataTable,
                                          group As TotalsWorker.ResolvedGroup,
                                          fromIndex As Integer, toIndex As Integer) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)

        For Each column As DataColumn In table.Columns
            result(column.ColumnName) = Nothing
        Next

        For Each value In TotalsWorker.Aggregate(table, fromIndex, toIndex, totalsRt.Columns)
            result(value.Column.Column.InternalName) = TotalsWorker.RawAggregate(value)
        Next

        Dim caption As String = TotalsWorker.FormatCaption(env, term, group, table, fromIndex, toIndex - fromIndex + 1, mVisibleColumns)
        Dim captionColumn As TotalsWorker.ColumnInfo = Nothing
        If group IsNot Nothing AndAlso group.Column IsNot Nothing AndAlso group.Column.IsText Then
            captionColumn = group.Column
        End If

        If captionColumn Is Nothing Then
            For Each firstText In mVisibleColumns
                If Not firstText.IsText OrElse totalsRt.IsAggregated(firstText.Nr) OrElse firstText.IsCheckbox Then Continue For
                captionColumn = firstText
                Exit For
            Next
        End If

        If captionColumn IsNot Nothing Then
            result(captionColumn.InternalName) = caption
        End If

        result("__easylisttotal") = True

        Return result
    End Function

    Private Function BuildBlankDictionary(table As DataTable) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        For Each column As DataColumn In table.Columns
            result(column.ColumnName) = Nothing
        Next
        Return result
    End Function

    ''' <summary>
    ''' Renders the current page. With no rows it writes only the stored in-list message. Otherwise
    ''' it picks the row range from paging or demo limits, draws carry-forward rows, writes each row
    ''' with cells formatted by type and alias prefix, adds group totals after rows, and ends with a
    ''' subtotal, the grand total and demo notices.
    ''' </summary>
    Private Sub List_OnGetData(sender As Object, e As EventArgs) Handles List.GetData

        If queryData Is Nothing OrElse queryData.Tables Is Nothing OrElse queryData.Tables.Count = 0 OrElse queryData.Tables(0).Rows.Count = 0 Then
            If Not String.IsNullOrWhiteSpace(sNoDataErrorMessageInList) Then
                List.RowStart(0)
                List.RowCell(sNoDataErrorMessageInList, String.Format("colspan=""{0}""", List.ColSpan), True)
                List.RowEnd()
            End If

            Exit Sub
        End If
        Dim lv As ListView = List


        Dim rowNr As Integer
        Dim MaxRecords As Integer = 0
        Dim TermID As Integer = 0
        Dim ReloadPage As Boolean

        rowNr = 0

        ReloadPage = requestInfo.RefreshAfterPopup
        If demoMode Then
            ' Demo mode shows 10 rows, or half the rows when there are fewer than 10. The Double
            ' result is rounded to even on assignment, so 7 rows give 4 and 5 rows give 2.
            MaxRecords = 10
            If queryData.Tables(0).Rows.Count < 10 Then MaxRecords = queryData.Tables(0).Rows.Count / 2
        End If

        Dim startIndex As Integer = 0
        If lv.Paging.PageNumber > 1 AndAlso Not _ShowAll Then
            ' Page 3 with PageSize 50 starts at row 100; with 120 rows, endIndex is clipped from
            ' 149 to 119.
            startIndex = lv.PageSize * (lv.Paging.PageNumber - 1)
        End If

        Dim endIndex As Integer
        If demoMode Then
            startIndex = 0
            ' This bound is one past the last demo row; the exit check at the end of the loop
            ' stops after MaxRecords rows, so 20 rows render rows 0 to 9.
            endIndex = MaxRecords
        ElseIf _ShowAll Then
            endIndex = queryData.Tables(0).Rows.Count - 1
        Else
            endIndex = (startIndex + lv.PageSize) - 1
        End If

        If endIndex > queryData.Tables(0).Rows.Count - 1 Then
            endIndex = queryData.Tables(0).Rows.Count - 1
        End If

        If Not _ShowAll Then
            ' While paging, the control's Data holds the row indexes 0 to endIndex.
            lv.Data = New Object(endIndex, 0) {}
            For x As Integer = 0 To endIndex
                CType(lv.Data, Object(,))(x, 0) = x
            Next
        End If

        InitTotalsSegments(If(demoMode, endIndex, queryData.Tables(0).Rows.Count - 1))
        If TotalsActive AndAlso Not _ShowAll AndAlso Not demoMode AndAlso startIndex > 0 Then
            rowNr = RenderTransportRows(rowNr, startIndex)
        End If


        Dim bFirstRow As Boolean = True
        Dim columnWidth As String = ""
        Dim colStyle As String = ""
        Dim addColStyleToColumn As Boolean = False

        ' Without headers, widths go inline into the cells of the first row only, indexed by colNr
        ' into ColumnWidths.
        If Not requestInfo.ShowColumnHeaders Then
            addColStyleToColumn = True
        End If

        Dim colNr As Integer = 0

        For i As Integer = startIndex To endIndex
            ' The shared right-align style block is written once, before the first rendered row.
            If IsJavascript AndAlso i = startIndex Then

                Dim commonCssStyles As String = GetCSSAlignment()

                If Not String.IsNullOrEmpty(commonCssStyles) Then
                    commonCssStyles = String.Format("<style>{0}</style>", commonCssStyles)
                    lv.Write(commonCssStyles)
                End If

            End If

            Dim row As DataRow = queryData.Tables(0).Rows(i)
            lv.RowStart(rowNr)
            ' Per-row state: URL and TERMID helper columns are read before the visible column they
            ' apply to, and the state is reset after the next regular column. A URL column must
            ' therefore come directly before the column it should link in the SELECT list.
            Dim hasUrl As Boolean = False
            Dim sLinkName As String = ""
            Dim URLNType As URLTargets = URLTargets.none
            Dim htmlEncode As Boolean = True
            Dim hasTermId As Boolean = False

            For Each column As DataColumn In queryData.Tables(0).Columns
                columnWidth = ""
                colStyle = ""
                Dim columnName As String = mOriginalColumnName(column.ColumnName)
                If IsCheckboxColumn(columnName) Then
                    ' Checkbox columns have a ColumnWidths entry but get no inline width; colNr
                    ' still steps on the first row to stay aligned.
                    If addColStyleToColumn AndAlso bFirstRow Then
                        colNr += 1
                    End If
                    If row.IsNull(column.ColumnName) Then
                        lv.RowCell("", "", True)
                    Else
                        checkboxColumn.RowCellCheck(row(column.ColumnName).ToString)
                    End If
                ElseIf IsURLColumn(columnName) Then
                    hasUrl = True

                    ' The letter after "URL" picks the link target; see GetURLTarget.
                    URLNType = GetURLTarget(columnName)
                    If row.IsNull(column.ColumnName) Then
                        sLinkName = ""
                    Else
                        sLinkName = row(column.ColumnName).ToString
                    End If
                ElseIf IsTermIDColumn(columnName) Then
                    hasTermId = True

                    ' A null or non-numeric TERMID gives 0, which is passed to the term lookup for
                    ' the next text column.
                    If row.IsNull(column.ColumnName) Then
                        TermID = 0
                    ElseIf Not IsNumeric(row(column.ColumnName)) Then
                        TermID = 0
                    Else
                        TermID = CInt(row(column.ColumnName))
                    End If
                Else
                    Dim retVal As Object

                    'ophalen van de tekst
                    If row.IsNull(column.ColumnName) Then

                        ' A null cell becomes an empty space cell, still carrying the width on the
                        ' first row.
                        If addColStyleToColumn Then

                            If bFirstRow Then
                                columnWidth = "width: " & ColumnWidths(colNr) & ";"
                                colNr += 1
                                colStyle = String.Format("style=""{0}""", columnWidth)
                            End If

                        End If

                        lv.RowCellSpace(1, colStyle)
                    Else
                        retVal = row(column.ColumnName)
                        If _
                            column.DataType Is GetType(Integer) OrElse
                            column.DataType Is GetType(Short) OrElse
                            column.DataType Is GetType(Int32) OrElse
                            column.DataType Is GetType(Long) OrElse
                            column.DataType Is GetType(Int64) OrElse
                            column.DataType Is GetType(UInt32) OrElse
                            column.DataType Is GetType(UInt64) OrElse
                            column.DataType Is GetType(UInt16) OrElse
                            column.DataType Is GetType(UInteger) OrElse
                            column.DataType Is GetType(ULong) OrElse
                            column.DataType Is GetType(UShort) OrElse
                            column.DataType Is GetType(Short) Then

                            If addColStyleToColumn Then

                                If bFirstRow Then
                                    columnWidth = "width: " & ColumnWidths(colNr) & ";"
                                    colNr += 1
                                End If

                            End If

                            ' HID-style integer columns are shown in human ID format, without
                            ' right alignment.
                            If IsHIDColumn(columnName) Then
                                If hasUrl AndAlso Not String.IsNullOrWhiteSpace(sLinkName) Then
                                    WriteURL(sLinkName, Exact.Core.Tools.FormatHumanID(retVal), URLNType, String.Format("style=""{0}""", columnWidth), True, ReloadPage)
                                Else

                                    colStyle = String.Format("style=""{0}""", columnWidth)
                                    lv.RowCell(Exact.Core.Tools.FormatHumanID(retVal), colStyle, True)
                                End If

                            Else
                                If hasUrl AndAlso Not String.IsNullOrWhiteSpace(sLinkName) Then
                                    ' Integers are shown with 0 decimals and Double, Decimal and
                                    ' Single values with 2, whether linked or not.
                                    WriteURL(sLinkName, env.FormatNumber(retVal, 0, True, False, Nothing), URLNType, String.Format("style=""text-align: right; {0}""", columnWidth), True, ReloadPage)
                                Else

                                    colStyle = String.Format("style=""text-align: right;{0}""", columnWidth)
                                    lv.RowCellNumber(retVal, 0, colStyle)
                                End If
                            End If

                        ElseIf _
                            column.DataType Is GetType(Double) OrElse
                            column.DataType Is GetType(Decimal) OrElse
                            column.DataType Is GetType(Single) Then

                            If addColStyleToColumn Then

                                If bFirstRow Then
                                    columnWidth = "width: " & ColumnWidths(colNr) & ";"
                                    colNr += 1
                                End If

                            End If

                            If hasUrl AndAlso Not String.IsNullOrWhiteSpace(sLinkName) Then
                                WriteURL(sLinkName, env.FormatNumber(retVal, 2, True, False, Nothing), URLNType, String.Format("style=""text-align: right; {0}""", columnWidth), True, ReloadPage)

                            Else

                                colStyle = String.Format("style=""text-align: right;{0}""", columnWidth)
                                lv.RowCellNumber(retVal, 2, colStyle)
                            End If


                        ElseIf _
                            column.DataType Is GetType(Boolean) OrElse
                            column.DataType Is GetType(Byte) OrElse
                            column.DataType Is GetType(SByte) Then

                            If addColStyleToColumn Then

                                If bFirstRow Then
                                    columnWidth = "width: " & ColumnWidths(colNr) & ";"
                                    colNr += 1

                                    colStyle = String.Format("style=""{0}""", columnWidth)
                                End If

                            End If

                            ' A linked Boolean shows a check or cross image, so the link is
                            ' written without encoding; an unlinked one uses the control's
                            ' checkmark cell.
                            If hasUrl AndAlso Not String.IsNullOrWhiteSpace(sLinkName) Then

                                Dim sImg As String

                                If CBool(retVal) Then
                                    sImg = "Check.svg"
                                Else
                                    sImg = "Cross.svg"
                                End If

                                sImg = String.Format("<img src=""images/{0}"" border=""0"" />", sImg)
                                WriteURL(sLinkName, sImg, URLNType, colStyle, False, ReloadPage)

                            Else

                                lv.RowCellCheck(CBool(retVal), Exact.Web.UI.Page.Base.Checkmark.rcChecked, colStyle)
                            End If

                        ElseIf column.DataType Is GetType(Date) OrElse column.DataType Is GetType(DateTime) Then
                            Dim d As Date = CDate(retVal)
                            Dim sFormatD As String = ""
                            ' A year of 1899 is treated as a time-only value, midnight as a
                            ' date-only value, and anything else as date and time without seconds.
                            If d.Year = 1899 Then
                                sFormatD = env.FormatDateTime(d, DateTimeFormat.Time)
                            ElseIf d.Hour = 0 AndAlso d.Minute = 0 Then
                                sFormatD = env.FormatDateTime(d, DateTimeFormat.Date)
                            Else
                                sFormatD = env.FormatDateTime(d, DateTimeFormat.DatesWithoutSeconds)
                            End If

                            If addColStyleToColumn Then

                                If bFirstRow Then
                                    columnWidth = "width: " & ColumnWidths(colNr) & ";"
                                    colNr += 1
                                    colStyle = String.Format("style=""{0}""", columnWidth)
                                End If

                            End If

                            If hasUrl AndAlso Not String.IsNullOrWhiteSpace(sLinkName) Then

                                WriteURL(sLinkName, sFormatD, URLNType, colStyle, True, ReloadPage)
                            Else
                                lv.RowCell(sFormatD, colStyle, True)
                            End If

                        ElseIf column.DataType Is GetType(Guid) Then

                            If addColStyleToColumn Then

                                If bFirstRow Then
                                    columnWidth = "width: " & ColumnWidths(colNr) & ";"
                                    colNr += 1
                                    colStyle = String.Format("style=""{0}""", columnWidth)
                                End If

                            End If

                            If hasUrl AndAlso Not String.IsNullOrWhiteSpace(sLinkName) Then
                                ' Format "B" writes the Guid in braces.
                                WriteURL(sLinkName, CType(retVal, Guid).ToString("B"), URLNType, colStyle, True, ReloadPage)

                            Else

                                lv.RowCell(CType(retVal, Guid).ToString("B"), colStyle, True)
                            End If

                        ElseIf column.DataType Is GetType(Byte()) Then
                            ' Binary values are never shown; a fixed "Not supported" term takes
                            ' their place.
                            colNr += 1
                            If hasUrl AndAlso Not String.IsNullOrWhiteSpace(sLinkName) Then
                                WriteURL(sLinkName, term.String(16188, "Not supported"), URLNType, colStyle, True, ReloadPage)
                            Else
                                lv.RowCellTerm(16188, "Not supported")
                            End If

                        Else
                            Try

                                ' A preceding TERMID column turns the text into a term lookup,
                                ' with the cell text as the fallback.
                                If hasTermId Then
                                    retVal = term.String(TermID, CStr(retVal))
                                End If

                                ' Columns with an HTML alias prefix are written without encoding.
                                If Not IsHTMLColumn(columnName) Then
                                    htmlEncode = True
                                Else
                                    htmlEncode = False
                                End If

                                If addColStyleToColumn Then
                                    If bFirstRow Then
                                        columnWidth = "width: " & ColumnWidths(colNr) & ";"
                                        colNr += 1
                                        colStyle = String.Format("style=""{0}""", columnWidth)

                                    End If
                                End If

                                If hasUrl AndAlso Not String.IsNullOrWhiteSpace(sLinkName) Then
                                    WriteURL(sLinkName, CStr(retVal), URLNType, colStyle, htmlEncode, ReloadPage)
                                Else
                                    lv.RowCell(CStr(retVal), colStyle, htmlEncode)
                                End If

                            Catch ex As Exception
                                ' A conversion failure shows the exception message in the cell
                                ' instead of stopping the render.
                                lv.RowCell(ex.Message, "", True)
                            End Try

                        End If
                    End If

                    ' Resets the link and term state so it applies to exactly one regular column.
                    sLinkName = ""
                    hasUrl = False
                    hasTermId = False
                    TermID = 0
                End If
            Next

            lv.RowEnd()

            bFirstRow = False

            rowNr += 1
            ' Group totals follow the last row of each group, even mid-page.
            If TotalsActive Then
                rowNr = RenderGroupTotalsEndingAt(i, rowNr)
            End If
            If demoMode AndAlso (i - startIndex) + 1 >= MaxRecords Then
                Exit For
            End If

        Next

        If TotalsActive Then
            ' A subtotal is drawn only when the page ends before the last row; the grand total is
            ' drawn on every page.
            If Not _ShowAll AndAlso Not demoMode AndAlso endIndex < queryData.Tables(0).Rows.Count - 1 Then
                rowNr = RenderSubtotalRows(rowNr, endIndex)
            End If
            rowNr = RenderGrandTotalRow(rowNr, If(demoMode, endIndex, queryData.Tables(0).Rows.Count - 1))
        End If

        ' Adds the demo notice rows; it does nothing outside demo mode.
        DemoModeRowCount(rowNr, queryData.Tables(0).Rows.Count)

        ' Tells the control where the shown rows end while further rows remain.
        If Not _ShowAll AndAlso endIndex < queryData.Tables(0).Rows.Count - 1 Then
            lv.Paging.Value = endIndex
        End If

        lv = Nothing

    End Sub


    ''' <summary>
    ''' The popup target is handled here with an onClick handler that passes 1 or 0 for reloading,
    ''' because GetURLTargetString throws for popup. Modal lists get "&amp;IsModal=1" appended to
    ''' the link. Encoded values go through RowCellRef; unencoded values build a raw anchor, so
    ''' DisplayValue can carry markup such as the check image.
    ''' </summary>
    Private Sub WriteURL(sUrl As String, DisplayValue As String, urlTarget As URLTargets, sStyle As String, isHtmlEncoded As Boolean, ReloadPage As Boolean)
        Dim sTarget As String

        If urlTarget = URLTargets.popup Then
            sTarget = "onClick=""return ShowEasyPopUp(this, " & IIf(ReloadPage, 1, 0) & ");"""
        Else
            sTarget = GetURLTargetString(urlTarget)
        End If

        If IsModal Then
            sUrl &= "&IsModal=1"
        End If

        If isHtmlEncoded Then
            List.RowCellRef(DisplayValue, sUrl, sStyle, sTarget)
        Else

            List.RowCell(String.Format("<a href=""{0}"" {1}>{2}</a>", sUrl, sTarget, DisplayValue), sStyle, False)
        End If
    End Sub

    ''' <summary>
    ''' All prefix checks compare case-insensitively by upper-casing the alias.
    ''' </summary>
    Private Function IsCheckboxColumn(ColumnName As String) As Boolean
        Return ColumnName.ToUpper.StartsWith("CHKKEY")
    End Function

    Private Function IsURLColumn(ColumnName As String) As Boolean
        Return ColumnName.ToUpper.StartsWith("URL")
    End Function

    Private Function IsTermIDColumn(ColumnName As String) As Boolean
        Return ColumnName.ToUpper.StartsWith("TERMID")
    End Function

    Private Enum URLTargets
        blank
        top
        parent
        mainwindow
        popup
        none
    End Enum

    ''' <summary>
    ''' The letter after "URL" selects the target: N new window, T top, P parent, M main window, W
    ''' popup; any other letter gives none. For example, "urlWDetail" gives popup.
    ''' </summary>
    Private Function GetURLTarget(ColumnName As String) As URLTargets
        ColumnName = ColumnName.ToUpper
        If ColumnName.StartsWith("URL") Then
            If ColumnName.StartsWith("URLN") Then
                Return URLTargets.blank
            ElseIf ColumnName.StartsWith("URLT") Then
                Return URLTargets.top
            ElseIf ColumnName.StartsWith("URLP") Then
                Return URLTargets.parent
            ElseIf ColumnName.StartsWith("URLM") Then
                Return URLTargets.mainwindow
            ElseIf ColumnName.StartsWith("URLW") Then
                Return URLTargets.popup
            Else
                Return URLTargets.none
            End If
        Else
            Return URLTargets.none
        End If
    End Function

    ''' <summary>
    ''' Throws for popup, which only WriteURL renders, and for any value not listed.
    ''' </summary>
    Private Function GetURLTargetString(target As URLTargets) As String
        If target = URLTargets.blank Then
            Return "target=""_blank"""
        ElseIf target = URLTargets.top Then
            Return "target=""_top"""
        ElseIf target = URLTargets.parent Then
            Return "target=""_parent"""
        ElseIf target = URLTargets.mainwindow Then
            Return "target=""MainWindow"""
        ElseIf target = URLTargets.popup Then
            Throw New Exception("PopUp is not an target")
        ElseIf target = URLTargets.none Then
            Return ""
        Else
            Throw New Exception("Not implemented: " & target.ToString)
        End If
    End Function

    ''' <summary>
    ''' Matches when the alias's function part, upper-cased, starts or ends with "HID". Both
    ''' "OrderHID" and "HIDDEN" count.
    ''' </summary>
    Private Function IsHIDColumn(ColumnName As String) As Boolean
        Dim functionPart As String = Nothing
        Dim decimalsOverride As Integer = 0
        Dim sizeMatch As String = Nothing
        TotalsWorker.ParseAlias(ColumnName, functionPart, decimalsOverride, sizeMatch)
        functionPart = If(functionPart, "").ToUpperInvariant
        Return functionPart = "HID" OrElse functionPart.StartsWith("HID") OrElse functionPart.EndsWith("HID")
    End Function

    Private Function IsHTMLColumn(ColumnName As String) As Boolean
        Return ColumnName.ToUpper.StartsWith("HTML")
    End Function

    ''' <summary>
    ''' Only in demo mode, and only when rowNr does not exceed the row count, it writes three red
    ''' rows spanning all columns: the demo notice, the total record count, and a contact line in
    ''' Dutch or English depending on the term language.
    ''' </summary>
    Private Sub DemoModeRowCount(rowNr As Integer, rowCount As Integer)
        Dim lv As ListView = List

        If demoMode AndAlso rowNr <= rowCount Then
            Dim styleP As String = "colspan=""" & lv.Columns.Count & """"

            lv.RowStart(rowNr)
            lv.RowCell(term.String(508, "Demo license"), styleP & " style=""color: red; font-weight: bold;""", True)
            lv.RowEnd()

            rowNr += 1

            lv.RowStart(rowNr)
            lv.RowCell(term.String(4130, "Total number of records") & ": " & rowCount, styleP & " style=""color: red; font-weight: bold;""", True)
            lv.RowEnd()

            rowNr += 1

            lv.RowStart(rowNr)

            Dim sLang As String
            If env.Term.Language = "NL" Then
                sLang = "Neem contact op met SymeNix via office@vendor.example of met uw Exact reseller als u deze tool wilt (blijven) gebruiken."
            Else
                sLang = "Please contact SymeNix at office@vendor.example or your Exact reseller if you'd like to use this tool."
            End If

            lv.RowCell(sLang, styleP & " style=""color: red; font-weight: bold;""", True)
            lv.RowEnd()

        End If

        lv = Nothing

    End Sub

    ''' <summary>
    ''' Aliases that never get a ListView column but feed the next column's link or term lookup.
    ''' </summary>
    Private Function IsHiddenHelperColumn(rawColumnName As String) As Boolean
        Return IsURLColumn(rawColumnName) OrElse IsTermIDColumn(rawColumnName)
    End Function

End Class
