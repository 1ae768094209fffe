Imports Exact.Repository
Imports Exact.Data
Imports Exact.Core
Imports RalnoNo.General

''' <summary>
''' Validation rules for a row that links an integration page button to a definition column. The
''' row's definition reference must exist, and its column name must resolve against the definition's
''' own FROM and WHERE. The column's data type must match the page, and its column type code must
''' fit the page.
''' </summary>
Public Class RalnoNoIntegrationPageDefs
    Inherits RalnoNoErcBase

    ''' <summary>
    ''' ButtonType and PageID are copied from the parent RalnoNoIntegrationPages row, found by
    ''' IntegrationID, through InitRalnoNoIntegrationPagesData. Both stay Nothing until that runs.
    ''' </summary>
    Private ButtonType As Object = Nothing
    Private PageID As Object = Nothing
    ''' <summary>
    ''' Backing field for SQLParserHelper, created on first access.
    ''' </summary>
    Private mSQLParserHelper As SQLParserHelpers = Nothing

    Private ReadOnly Property SQLParserHelper As SQLParserHelpers
        Get
            If mSQLParserHelper Is Nothing Then
                ' The helper uses the Connection value stored on the RalnoNoDefs row whose ID
                ' equals DefID. Later accesses reuse the same instance, even if DefID changes
                ' afterwards.
                Dim Connection = DataHelper.SingleValue("RalnoNoDefs", "ID", Me("DefID"), "Connection")
                mSQLParserHelper = New SQLParserHelpers(env, CStr(Connection))
            End If

            Return mSQLParserHelper
        End Get
    End Property

    ''' <summary>
    ''' Looks up ButtonType and PageID only while ButtonType is still Nothing and an IntegrationID
    ''' is set, so repeated validations normally skip the lookups. If the parent row stores a null
    ''' ButtonType, both lookups run again on the next call.
    ''' </summary>
    Private Sub InitRalnoNoIntegrationPagesData()
        If (ButtonType Is Nothing) AndAlso (Me("IntegrationID") IsNot Nothing) Then
            ButtonType = DataHelper.SingleValue("RalnoNoIntegrationPages", "ID", Me("IntegrationID"), "ButtonType")
            PageID = DataHelper.SingleValue("RalnoNoIntegrationPages", "ID", Me("IntegrationID"), "PageID")
        End If
    End Sub

    Public Overrides Function PerformValidate(PropName As String) As Boolean
        InitRalnoNoIntegrationPagesData()

        ' A DefID that is given must exist in RalnoNoDefs. A missing DefID is an error only when
        ' the parent button type is unknown or "D", so a "G" button may have no definition.
        If PropName = "DefID" Then
            If (Me("DefID") IsNot Nothing) Then
                If Not DataHelper.RecordExists("RalnoNoDefs", "ID", Me("DefID")) Then
                    AddError(PropName, term.ConstructTerm(20006, "Invalid", 421008, ":WordMerge Definition"))
                    Return False
                End If
            ElseIf (ButtonType Is Nothing) OrElse ((ButtonType IsNot Nothing) AndAlso (ButtonType = "D")) Then
                AddError(PropName, term.ConstructTerm(1795, "Mandatory", 421008, ":WordMerge Definition"))
                Return False
            End If
        ElseIf PropName = "DefColumnName" Then
            If (Me("DefColumnName") Is Nothing) Then
                AddError(PropName, term.String(1795, "Mandatory") & ": " & term.ConstructTerm(421027, "Definition", 22703, ":Column name"))
                Return False
            ElseIf Me("DefID") IsNot Nothing Then
                If Not IsValidColumnName(PropName) Then
                    Return False
                End If

                If Not IsValidDataType(PropName) Then
                    Return False
                End If
            End If
        ElseIf PropName = "DefColumnType" Then
            If (Me("DefColumnType") IsNot Nothing) AndAlso (Me("IntegrationID") IsNot Nothing) Then
                ' This local PageID is read fresh from the parent row and hides the cached field
                ' inside this block.
                Dim PageID = DataHelper.SingleValue("RalnoNoIntegrationPages", "ID", Me("IntegrationID"), "PageID")
                If PageID IsNot Nothing Then
                    Dim PageName = DataHelper.SingleValue("RalnoNoASPXSupported", "ID", PageID, "PageName")
                    If String.Compare(PageName, "CRMSearch.aspx", True) = 0 Then
                        If (Me("DefColumnType") <> "A") AndAlso (Me("DefColumnType") <> "C") Then
                            AddError(PropName, term.String(20006, "Invalid") & ": " & term.String(3801, "Type"))
                            Return False
                        End If
                    ElseIf String.Compare(PageName, "WflSearch.aspx", True) = 0 Then
                        If (Me("DefColumnType") <> "R") Then
                            AddError(PropName, term.String(20006, "Invalid") & ": " & term.String(3801, "Type"))
                            Return False
                        End If
                    ElseIf String.Compare(PageName, "ProSearch.aspx", True) = 0 Then
                        If (Me("DefColumnType") <> "P") Then
                            AddError(PropName, term.String(20006, "Invalid") & ": " & term.String(3801, "Type"))
                            Return False
                        End If
                    ElseIf String.Compare(PageName, "HRMResourceSearch.aspx", True) = 0 Then
                        If (Me("DefColumnType") <> "F") Then
                            AddError(PropName, term.String(20006, "Invalid") & ": " & term.String(3801, "Type"))
                            Return False
                        End If
                    ElseIf String.Compare(PageName, "LogSearch.aspx", True) = 0 Then
                        If (Me("DefColumnType") <> "J") Then
                            AddError(PropName, term.String(20006, "Invalid") & ": " & term.String(3801, "Type"))
                            Return False
                        End If
                    ElseIf String.Compare(PageName, "CRMOppSearch.aspx", True) = 0 Then
                        If (Me("DefColumnType") <> "O") Then
                            AddError(PropName, term.String(20006, "Invalid") & ": " & term.String(3801, "Type"))
                            Return False
                        End If
                    Else
                        If (Me("DefColumnType") <> "N") Then
                            AddError(PropName, term.String(20006, "Invalid") & ": " & term.String(3801, "Type"))
                            Return False
                        End If
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True at once when the name is already stored for this definition in
    ''' RalnoNoDefColumns. Otherwise it builds "SELECT &lt;name&gt;" over the definition's stored
    ''' FROM and WHERE and executes it. Any parse or database exception message becomes the field
    ''' error.
    ''' </summary>
    Private Function IsValidColumnName(PropName As String) As Boolean
        InitRalnoNoIntegrationPagesData()

        If (Me("DefID") Is Nothing) Then
            Return False
        ElseIf DataHelper.RecordExists("RalnoNoDefColumns", "DefID", Me("DefID"), "ColumnName", Me("DefColumnName")) Then
            Return True
        End If

        Dim ebr As New QueryBuilder(conn)
        ebr.Select = "SQLQueryFrom, SQLQueryWhere"
        ebr.From = "RalnoNoDefs"
        ebr.AppendWhereParameter("ID")
        ' Adds a condition on SQLQuerySelect using Operators.Empty. When no definition row
        ' matches, rsDef is Nothing and the name is reported as invalid.
        ebr.AppendWhere("SQLQuerySelect", Operators.Empty)
        ' rsDef(0) and rsDef(1) are the FROM and WHERE texts, in the order of the Select list.
        Dim rsDef = conn.Query(ebr, Me("DefID"), CType(32, EDLQueryOptions))

        If (rsDef Is Nothing) Then
            AddError(PropName, term.String(20006, "Invalid") & ": " & term.ConstructTerm(421027, "Definition", 22703, ":Column name"))
            Return False
        End If

        Dim outSQL As String = ""
        Try
            outSQL = SQLParserHelper.BuildQuery("SELECT " & Me("DefColumnName"), rsDef(0), rsDef(1), "")
        Catch ex As Exception
            AddError(PropName, ex.Message)
            Return False
        End Try

        Try
            ' The result is discarded; only whether the statement executes without an exception
            ' matters.
            conn.QueryUnsecure(outSQL, Nothing, CType(1024, EDLQueryOptions))
        Catch ex As Exception
            AddError(PropName, ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Compares the column's data type group, case-insensitively, with the DatatypeName of the
    ''' page's Integration. The group comes from the stored RalnoNoDefColumns row when there is one.
    ''' Otherwise it is derived by running the column query, as IsValidColumnName does, and reading
    ''' the first result column's type. A missing page, definition or column name counts as valid.
    ''' </summary>
    Private Function IsValidDataType(PropName As String) As Boolean
        InitRalnoNoIntegrationPagesData()

        If (PageID Is Nothing) OrElse (Me("DefID") Is Nothing) OrElse (Me("DefColumnName") Is Nothing) Then
            Return True
        End If

        Dim ColumnDatatype As String = CStr(DataHelper.SingleValue("RalnoNoDefColumns", "DefID", Me("DefID"), "ColumnName", Me("DefColumnName"), "DataType"))
        If (ColumnDatatype Is Nothing) Then
            Dim ebr As New QueryBuilder(conn)
            ebr.Select = "SQLQueryFrom, SQLQueryWhere"
            ebr.From = "RalnoNoDefs"
            ebr.AppendWhereParameter("ID")
            ' Unlike IsValidColumnName, this query has no SQLQuerySelect condition.
            Dim rsDef = conn.Query(ebr, Me("DefID"), CType(32, EDLQueryOptions))

            If (rsDef Is Nothing) Then
                AddError(PropName, term.String(20006, "Invalid") & ": " & term.ConstructTerm(421027, "Definition", 22703, ":Column name") & " - " & term.String(17159, "Data type"))
                Return False
            End If

            Dim outSQL As String = ""
            Try
                outSQL = SQLParserHelper.BuildQuery("SELECT " & Me("DefColumnName"), rsDef(0), rsDef(1), "")
            Catch ex As Exception
                AddError(PropName, ex.Message)
                Return False
            End Try

            Try
                Dim rs = conn.QueryUnsecure(outSQL, Nothing, CType(1024, EDLQueryOptions))
                Dim ColInfo As New RalnoNoDefs.ColumnInfo
                ColInfo.ColumnName = CStr(Me("DefColumnName"))
                ColInfo.AliasName = CStr(Me("DefColumnName"))
                ' The type name at rs(0, 1) is assigned to ColumnInfo, and its DataTypeGroup
                ' supplies the value compared with the page below.
                ColInfo.DataType = rs(0, 1).Name
                ColumnDatatype = ColInfo.DataTypeGroup
            Catch ex As Exception
                AddError(PropName, ex.Message)
                Return False
            End Try
        End If

        Dim PageName As String = DataHelper.SingleValue("RalnoNoASPXSupported", "ID", PageID, "PageName")
        ' An unknown page skips the type comparison.
        If (PageName Is Nothing) Then Return True

        Dim IntegrationPage As Integration
        Try
            ' Building the Integration can throw for a page name; the exception message becomes
            ' the field error.
            IntegrationPage = New Integration(PageName, env, conn)
        Catch ex As Exception
            AddError(PropName, ex.Message)
            Return False
        End Try

        If String.Compare(ColumnDatatype, IntegrationPage.DatatypeName, True) <> 0 Then
            AddError(PropName, term.String(20006, "Invalid") & ": " & term.ConstructTerm(421027, "Definition", 22703, ":Column name") & " - " & term.String(17159, "Data type"))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Saving, deleting and defaulting add no behaviour for this type.
    ''' </summary>
    Public Overrides Sub PerformProcess(EditMode As EREditMode)
    End Sub

    Public Overrides Sub PerformDelete()
    End Sub

    Public Overrides Function PerformDefault(PropName As String) As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' Integration page buttons: the display filter is checked against the page's table, and
''' DisplayOrder is kept gap-free per page on save and delete. The button type defaults from whether
''' a definition is linked.
''' </summary>
Public Class RalnoNoIntegrationPages
    Inherits RalnoNoErcBase

    Public Overrides Function PerformValidate(PropName As String) As Boolean
        If PropName = "DisplayCriteria" Then
            Return IsValidDisplayCriteria(PropName)
        End If

        Return True
    End Function

    Private Function IsValidDisplayCriteria(PropName As String) As Boolean
        ' An empty page or filter passes without a query.
        If (Me("PageID") Is Nothing) OrElse (Me("DisplayCriteria") Is Nothing) Then Return True

        Dim PageName As String = DataHelper.SingleValue("RalnoNoASPXSupported", "ID", Me("PageID"), "PageName")
        If (PageName Is Nothing) Then Return True

        Dim MyIntegration As Integration
        Try
            MyIntegration = New Integration(PageName, env, conn)
        Catch ex As Exception
            AddError(PropName, term.ConstructTerm(20006, "Invalid", 1378, ":Filter", 0, "-" & ex.Message))
            Return False
        End Try

        ' Tests the filter by running a TOP 1 select of the page's key column from the page's
        ' table, with the filter text as the WHERE. Any exception is reported with its message.
        Try
            Dim qb As New QueryBuilder(conn)
            qb.Top = 1
            qb.Select = MyIntegration.KeyColumnName
            qb.From = MyIntegration.TableName
            qb.AppendWhere(Me("DisplayCriteria"))
            conn.Query(qb)
        Catch ex As Exception
            AddError(PropName, term.ConstructTerm(20006, "Invalid", 1378, ":Filter", 0, "-" & ex.Message))
            Return False
        End Try

        Return True
    End Function

    Public Overrides Sub PerformProcess(EditMode As EREditMode)
        If Me("ID") IsNot Nothing Then
            ' On append, this row's DisplayOrder becomes one more than the current maximum for its
            ' PageID. When the page has no ordered rows, the maximum is Nothing and counts as 0,
            ' so the row gets 1.
            If EditMode = EREditMode.edAppend Then
                Dim DisplayOrder As Object = DataHelper.SingleValue("RalnoNoIntegrationPages", "PageID", Me("PageID"), "max(DisplayOrder)")
                If DisplayOrder Is Nothing Then
                    DisplayOrder = 0
                End If
                DisplayOrder += 1

                Dim ubr As New UpdateBuilder(conn)
                ubr.Table = "RalnoNoIntegrationPages"
                ubr.AppendSetValue("DisplayOrder", DisplayOrder)
                ubr.AppendWhereParameter("ID")
                conn.Exec(ubr, Me("ID"))
            Else
                Dim qb As New QueryBuilder(conn)
                qb.Select = "ID"
                qb.From = "RalnoNoIntegrationPages"
                qb.AppendWhereParameter("PageID")
                ' Excludes this row, whose ID is passed as the second query argument.
                qb.AppendWhereParameter("ID", Operators.NotEqual, 2)
                qb.OrderBy = "DisplayOrder"
                Dim AllID = conn.Query(qb, New Object() {Me("PageID"), Me("ID")}, CType(2048, EDLQueryOptions))
                If AllID IsNot Nothing Then
                    Dim No As Integer = 1
                    Dim i As Integer = 0
                    While i <= UBound(AllID)
                        ' Checked before every assignment, so the skipped number also works when
                        ' this row's order is 1 or lies past the end.
                        If No = Me("DisplayOrder") Then
                            No += 1
                        End If
                        Dim ubr As New UpdateBuilder(conn)
                        ubr.Table = "RalnoNoIntegrationPages"
                        ubr.AppendSetValue("DisplayOrder", No)
                        ubr.AppendWhereParameter("ID")
                        conn.Exec(ubr, AllID(i))
                        No += 1
                        i += 1
                    End While
                End If
            End If

            ' When MyWorkflow or SaveRequestFirst was just switched on, it is written back to 0
            ' unless the row belongs to the WflRequest.aspx page. Those flags therefore stay set
            ' only on that page. If that page is not registered, nothing is reset.
            If (IsDirty("MyWorkflow") AndAlso CBool(Me("MyWorkflow"))) OrElse (IsDirty("SaveRequestFirst") AndAlso CBool(Me("SaveRequestFirst"))) Then
                Dim SDTID = conn.QueryUnsecure("select [ID] from [RalnoNoASPXSupported] where [PageName] = 'WflRequest.aspx'", Nothing, CType(16, EDLQueryOptions))
                If (SDTID IsNot Nothing) AndAlso (Me("PageID") <> SDTID) Then
                    If IsDirty("MyWorkflow") AndAlso CBool(Me("MyWorkflow")) Then
                        conn.ExecUnsecure("update RalnoNoIntegrationPages set MyWorkflow = 0 where ID = @P1", Me("ID"))
                    End If

                    If IsDirty("SaveRequestFirst") AndAlso CBool(Me("SaveRequestFirst")) Then
                        conn.ExecUnsecure("update RalnoNoIntegrationPages set SaveRequestFirst = 0 where ID = @P1", Me("ID"))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row's child RalnoNoIntegrationPageDefs rows and then the row itself. Every later
    ''' button of the same page then moves up by one, so deleting order 2 of 1 to 4 leaves 1, 2 and
    ''' 3. A failure rolls back the transaction and rethrows the exception.
    ''' </summary>
    Public Overrides Sub PerformDelete()
        If Me("ID") IsNot Nothing Then
            Dim trans As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
            ' When the in-memory DisplayOrder is empty, it is read from the stored row before the
            ' delete, because it cannot be looked up afterwards.
            Dim DisplayOrder As Object = Me("DisplayOrder")
            Try
                If DisplayOrder Is Nothing Then
                    DisplayOrder = DataHelper.SingleValue("RalnoNoIntegrationPages", "ID", Me("ID"), "DisplayOrder")
                End If

                DataHelper.DeleteRecord("RalnoNoIntegrationPageDefs", "IntegrationID", Me("ID"))
                DataHelper.DeleteRecord("RalnoNoIntegrationPages", "ID", Me("ID"))

                ' With no known DisplayOrder, the other rows are left unchanged.
                If DisplayOrder IsNot Nothing Then
                    Dim ubr As New UpdateBuilder(conn)
                    ubr.Table = "RalnoNoIntegrationPages"
                    ubr.AppendSetField("DisplayOrder", "DisplayOrder-1")
                    ubr.AppendWhereParameter("PageID")
                    ubr.AppendWhereParameter("DisplayOrder", Operators.Greater, 2)
                    conn.Exec(ubr, New Object() {Me("PageID"), DisplayOrder})
                End If

                trans.Commit()
            Catch ex As Exception
                trans.Rollback()
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A button with a definition defaults to "D" and one without defaults to "G". This matches
    ''' RalnoNoIntegrationPageDefs, where a definition is required only for "D" or an unknown type.
    ''' </summary>
    Public Overrides Function PerformDefault(PropName As String) As Object
        If PropName = "ButtonType" Then
            If Me("DefID") Is Nothing Then
                Return "G"
            Else
                Return "D"
            End If
        End If

        Return Nothing
    End Function
End Class

''' <summary>
''' Fixed attachment of a definition; only DocumentID is validated.
''' </summary>
Public Class RalnoNoDefFixedAttachments
    Inherits RalnoNoErcBase

    Public Overrides Function PerformDefault(PropName As String) As Object
        Return Nothing
    End Function

    Public Overrides Function PerformValidate(PropName As String) As Boolean
        If PropName = "DocumentID" Then
            Return ValidateDocument(PropName)
        End If

        Return True
    End Function

    ''' <summary>
    ''' An empty AttachmentMergeType is set to "M" on the row itself before the document's
    ''' attachment is checked for that merge type. The Boolean result is returned as Object and
    ''' passed on by PerformValidate.
    ''' </summary>
    Private Function ValidateDocument(PropName As String) As Object
        If (Me("AttachmentMergeType") Is Nothing) Then Me("AttachmentMergeType") = "M"

        If Not DocumentAttachmentHelpers.HasValidAttachment(conn, env, CStr(Me("DocumentID")), CStr(Me("AttachmentMergeType"))) Then
            AddError(PropName, term.ConstructTerm(1795, "Mandatory", 37, ":Attachment") & " (.docx, .docm)")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Saving and deleting add no behaviour for this type.
    ''' </summary>
    Public Overrides Sub PerformProcess(EditMode As EREditMode)
    End Sub

    Public Overrides Sub PerformDelete()
    End Sub
End Class
