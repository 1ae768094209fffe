Imports System.IO
Imports Exact.Data
Imports Aspose.Words
Imports System.Reflection
Imports Exact.Common
Imports GarlaTor.General
Imports GarlaTor.General.Models

''' <summary>
''' Runs a configured mail merge. Generate checks the definition and loads the data through
''' GetDataSet, then GenerateDocuments clones the template once per main row and merges it through
''' Aspose.Words. The results are then saved, handed to actions and converted to the selected output
''' format. Definition, Configuration, easyMenu and useConn are only set by Generate, so members
''' that read them, including the public IMerge conversion methods, expect Generate to have run
''' first. The class is also the image-saving callback that Aspose calls during HTML output.
''' </summary>
Public Class DocumentGenerator
    Implements RalnoNo.Actions.IMerge
    Implements Aspose.Words.Saving.IImageSavingCallback

    Private env As Exact.Core.Environment
    Private conn As EDLConnection
    ''' <summary>
    ''' Created in Generate; runs every main, list and attachment query and resolves connections by
    ''' name.
    ''' </summary>
    Private easyMenu As ConnectionStringHelper = Nothing
    ''' <summary>
    ''' Starts as the definition's connection. GetDataSet_Lists replaces it with each list's
    ''' connection in turn, so when lists exist, later readers such as AddMergeableDocAttachments
    ''' see the connection of the last list processed.
    ''' </summary>
    Private useConn As ConnectionString = Nothing
    Private Definition As Merge.Definition
    Private Configuration As MergeConfiguration
    ' the DataSet which is currently in the merge process
    Private CurrentDataSetInMerge As DataSet = Nothing
    ''' <summary>
    ''' Action failure messages already reported by this instance. HandleActions checks it so that
    ''' an action failing the same way for every document is reported and logged only once.
    ''' </summary>
    Private ErrorList As List(Of String) = New List(Of String)
    Private SQLFixedFileAttachments As Dictionary(Of String, RalnoNo.Actions.BinaryDocument) = New Dictionary(Of String, RalnoNo.Actions.BinaryDocument)
    ''' <summary>
    ''' Caches the demo-mode check. UseDefault means it has not been evaluated yet; InDemoMode fills
    ''' it on first use and never repeats the access check.
    ''' </summary>
    Private mDemoMode As TriState = TriState.UseDefault

    Private Enum AttachmentFields As Integer
        ID
        Attachment
        HID
        Subject
        FileName
    End Enum

    ''' <summary>
    ''' Positions of the values in the row returned by the resource query in
    ''' GetDataSet_EnvironmentVars. The numbering matches the order of the select expressions
    ''' appended there (res_id at 0 up to the second free-table description at 45), so inserting a
    ''' select expression means shifting every later number.
    ''' </summary>
    Private Enum EnvVarsColumns As Integer
        ResourceID = 0
        UserID = 1
        ReportToID = 2
        Initials = 3
        FirstName = 4
        MiddleName = 5
        LastName = 6
        FullName = 7
        Email = 8
        Phone = 9
        PredDescription = 10
        JobDescription = 11
        Signature = 12
        Freefield1 = 13
        Freefield2 = 14
        Freefield3 = 15
        Freefield4 = 16
        Freefield5 = 17
        Freefield6 = 18
        Freefield7 = 19
        Freefield8 = 20
        Freefield9 = 21
        Freefield10 = 22
        Freefield11 = 23
        Freefield12 = 24
        Freefield13 = 25
        Freefield14 = 26
        Freefield15 = 27
        Freefield16 = 28
        Freefield17 = 29
        Freefield18 = 30
        Freefield19 = 31
        Freefield20 = 32
        CostCenterCode = 33
        CostCenter = 34
        CostUnitCode = 35
        CostUnit = 36
        JobTitle = 37
        Focus = 38
        LocationCode = 39
        Location = 40
        Room = 41
        JobGroupCode = 42
        JobGroup = 43
        JobActivityCode = 44
        JobActivity = 45
    End Enum

    ''' <summary>
    ''' Makes sure the Aspose assembly is loaded before any document work. env and conn are kept for
    ''' all later queries, term lookups, settings and logging.
    ''' </summary>
    Public Sub New(ByRef env As Exact.Core.Environment, ByRef conn As EDLConnection)
        AsposeLoader.EnsureLoaded()

        Me.env = env
        Me.conn = conn
    End Sub

    ''' <summary>
    ''' Builds a fresh Aspose document from the bytes and gives every section the same start type: a
    ''' new page when Definition.NewPagePerRecord is set, otherwise continuous. Definition must
    ''' therefore already be set. Callers pass a byte array and then assign it back to the property
    ''' they read it from; this method only reads it.
    ''' </summary>
    Private Function GetASPoseDocument(ByRef Bytes As Byte()) As Aspose.Words.Document
        Dim mem As New System.IO.MemoryStream()
        mem.Write(Bytes, 0, Bytes.Length)
        ' Rewinds the stream so the Document constructor reads from the first byte; after Write
        ' the position sits at the end of the data.
        mem.Seek(0, IO.SeekOrigin.Begin)

        ' The license is applied on every load, before the document is constructed from the
        ' stream.
        Dim asposeLic As New Aspose.Words.License()
        asposeLic.SetLicense("Aspose.Words.NET.lic")

        Dim RetDoc As New Aspose.Words.Document(mem)

        'Adjust the section of specific document. 
        'Continuous section break begins a new section on the same page
        'A next page section break begins a new section on the following page
        If Definition.NewPagePerRecord Then
            ' Because all sections share one start type, documents appended later (combined
            ' output, attachments) either begin each record on a new page or run on directly after
            ' the previous one.
            For Each section As Aspose.Words.Section In RetDoc
                section.PageSetup.SectionStart = SectionStart.NewPage
            Next
        Else
            For Each section As Aspose.Words.Section In RetDoc
                section.PageSetup.SectionStart = SectionStart.Continuous
            Next
        End If

        'When reusing a document, Aspose.Words deletes the contents of all its merge fields. 
        'One possible solution to this problem is to re-create the document and the template object each time a template needs to be reused. 
        Return RetDoc
    End Function

    ''' <summary>
    ''' Loads the merge data in a fixed order: the main query filtered by the configured selection
    ''' fields, the main table named Main, demo trimming, parameter copies and formatted columns,
    ''' then list tables with their relations, environment-variable columns, and finally the
    ''' Document: renaming. GetDataSet_Lists relies on the _param columns and the
    ''' ColumnNameUnformatted values set in the loop below. The renaming comes last because the
    ''' formatting steps look columns up by their plain names.
    ''' </summary>
    Private Function GetDataSet() As DataSet
        Dim RetData As DataSet = Nothing

        ' Check if SelectionFields are set. If so than add them to the where clause
        If Me.Configuration.SelectionFields.Count > 0 Then
            ' Each field adds ' and ' and then 'name operator value' through the format string.
            ' For example, fields A = 1 and B > 2 give ' A = 1' first and then ' A = 1 and  B >
            ' 2', with the extra spaces coming from the format.
            Dim whereclause As String = ""
            For Each SelectionField As MergeConfiguration.SelectionField In Me.Configuration.SelectionFields
                If whereclause.Length > 0 Then
                    whereclause += " and "
                End If
                Dim currentValue As String
                ' Literal values go through conn.Literal; any other value is cast to a string and
                ' placed into the SQL text as it is.
                If SelectionField.ValueMustBeLiteral Then
                    currentValue = conn.Literal(SelectionField.Value)
                Else
                    currentValue = CType(SelectionField.Value, String)
                End If
                whereclause = String.Format("{0} {1} {2} {3}", whereclause, SelectionField.Name, SelectionField.OperatorString, currentValue)
            Next
            If whereclause.Length > 0 Then
                ' The combined clause is stored on the definition before SQLQuery builds the main
                ' statement below.
                Definition.SQLQuery_WhereFromSelection = whereclause
            End If
        End If

        ' Get the normal data from the main query
        Dim fetchDataInfo As New ConnectionStringHelper.ExecuteQueryCommand
        fetchDataInfo.Connection = Me.useConn
        fetchDataInfo.Sql = Me.Definition.SQLQuery(Me.env, Me.Definition.Connection)
        fetchDataInfo.CommitTransaction = False
        fetchDataInfo.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction
        RetData = easyMenu.GetDataSet(env, fetchDataInfo)
        ' When no table is called Main, the first returned table is renamed, so all later code can
        ' address the main data by that name.
        If Not RetData Is Nothing AndAlso RetData.Tables.Count > 0 AndAlso IsNothing(RetData.Tables("Main")) Then
            RetData.Tables(0).TableName = "Main"
        End If

        If Not RetData Is Nothing Then
            Dim MainTable As DataTable = RetData.Tables("Main")
            ' In demo mode only the first main row is kept. Rows are removed from the end
            ' backwards so the remaining indexes stay valid; with 5 rows, indexes 4, 3, 2 and 1
            ' are removed and row 0 is left.
            If InDemoMode() AndAlso MainTable.Rows.Count > 1 Then
                For rwnr As Integer = MainTable.Rows.Count - 1 To 1 Step -1
                    MainTable.Rows.RemoveAt(rwnr)
                Next
            End If

            ' For columns, which has 'InUseAsParamToList', first duplicate the columns. So we have once value which could be used as parameter (unformatted) and the value for merging.
            '   Type: {unformatted column}_param
            For Each col As Column In Definition.Columns
                ' A column used as a list parameter gets a copy named {column}_param. The
                ' formatting step below may replace the original with text, while the copy keeps
                ' the raw value that GetDataSet_Lists uses to filter list queries.
                If col.InUseAsParamToList Then
                    ' Duplicate column
                    Dim dc As New DataColumn
                    With dc
                        '   ColumnName: {original column}_param
                        .ColumnName = col.ColumnName & "_param"
                        ' On a name clash the counter starts at 0: if X_param already exists, the
                        ' next tries are X_param0, X_param1 and so on until a name is free.
                        If MainTable.Columns.Contains(.ColumnName) Then
                            For teller As Integer = 0 To Integer.MaxValue
                                .ColumnName = col.ColumnName & "_param" & CStr(teller)
                                If Not MainTable.Columns.Contains(.ColumnName) Then Exit For
                            Next
                        End If
                        ' The copy takes over type, caption, default, expression and maximum
                        ' length from the source column, so it holds and compares values the same
                        ' way as the original.
                        .AllowDBNull = True
                        .AutoIncrement = False
                        .Caption = MainTable.Columns(col.ColumnName).Caption
                        .DataType = MainTable.Columns(col.ColumnName).DataType
                        .DefaultValue = MainTable.Columns(col.ColumnName).DefaultValue
                        .Expression = MainTable.Columns(col.ColumnName).Expression
                        .MaxLength = MainTable.Columns(col.ColumnName).MaxLength
                        .Unique = False
                    End With
                    RetData.Tables("Main").Columns.Add(dc)
                    ' The chosen name is recorded on the column definition; GetDataSet_Lists reads
                    ' list filter values through ColumnNameAsParameter.
                    col.ColumnNameAsParameter = dc.ColumnName
                    For Each Rw As DataRow In MainTable.Rows
                        Rw(col.ColumnNameAsParameter) = Rw(col.ColumnName)
                    Next
                End If

                ' Formatting runs for every definition column, copied or not. It runs after the
                ' copy so the _param column still holds the unformatted value.
                GetData_FormatColumns(MainTable, col)
            Next
        End If

        ' Lists are loaded after the main columns are prepared so their filters can read the
        ' _param copies. They come before the environment variables so that list tables with rows
        ' also receive the env_hr_ columns.
        GetDataSet_Lists(RetData)
        GetDataSet_EnvironmentVars(RetData)

        GetData_FixDocumentTableColumns(RetData)

        Return RetData
    End Function

    ''' <summary>
    ''' Prefixes columns whose BinaryType is "D" with "Document:", first in Main and then in the
    ''' table of each list that has such a column with BinaryAction "I". The merge callback
    ''' recognises fields by this prefix and inserts the column's bytes as a sub-document.
    ''' </summary>
    Private Sub GetData_FixDocumentTableColumns(ByRef data As DataSet)
        If data Is Nothing OrElse data.Tables.Count = 0 Then Exit Sub

        GetData_FixDocumentColumns(data.Tables("Main"), Definition.Columns)

        If Definition.Lists Is Nothing OrElse Definition.Lists.Count = 0 Then Exit Sub

        If Definition.Lists.Exists(Function(lst) lst.Columns.Exists(Function(x) x.BinaryType IsNot Nothing AndAlso x.BinaryType = "D" AndAlso x.BinaryAction IsNot Nothing AndAlso x.BinaryAction = "I")) Then
            For Each list In Definition.Lists.Where(Function(lst) lst.Columns.Exists(Function(x) x.BinaryType IsNot Nothing AndAlso x.BinaryType = "D" AndAlso x.BinaryAction IsNot Nothing AndAlso x.BinaryAction = "I"))
                ' A list whose query returned no table has no table in the data set and is
                ' skipped.
                If Not data.Tables.Contains(list.Name) Then Continue For

                GetData_FixDocumentColumns(data.Tables(list.Name), list.Columns)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Renames in place, so the plain column name no longer exists afterwards. Every column with
    ''' BinaryType "D" is renamed, whatever its BinaryAction.
    ''' </summary>
    Private Sub GetData_FixDocumentColumns(ByRef table As DataTable, ByRef Columns As List(Of Column))
        For Each col In Columns.Where(Function(x) x.BinaryType IsNot Nothing AndAlso x.BinaryType = "D")
            table.Columns(col.ColumnName).ColumnName = "Document:" & col.ColumnName
        Next
    End Sub

    ''' <summary>
    ''' Replaces a column with a text column of the same name that holds the formatted value; the
    ''' raw values move to a renamed column recorded in ColumnNameUnformatted. Without a formatting
    ''' option and without double-space prevention nothing changes and ColumnNameUnformatted equals
    ''' the column name. Merge fields therefore show formatted text, while
    ''' SetValueForDocumentProperty reads the raw values.
    ''' </summary>
    Private Sub GetData_FormatColumns(ByRef table As DataTable, ByRef col As Column)
        ' if FormattingOption usage is avaiable, the datavalue might need update
        '   also if PreventDoubleSpacing is true, the datavalue needs to be updated
        col.ColumnNameUnformatted = col.ColumnName
        If col.FormattingOption = 0 AndAlso col.PreventDoubleSpacing = False Then Exit Sub

        ' colcnt starts at 1, so the first candidate is {column}_unformatted_1, followed by _2 and
        ' so on until a free name is found. A column named Amount therefore becomes
        ' Amount_unformatted_1.
        Dim colcnt As Integer = 1
        Dim colName As String = ""
        Do
            colName = col.ColumnName & "_unformatted" & IIf(colcnt = 0, "", "_" & colcnt.ToString)
            If table.Columns.Contains(colName) = False Then Exit Do
            colcnt += 1
        Loop
        col.ColumnNameUnformatted = colName

        ' Finds the original column by case-insensitive name and renames it to the unformatted
        ' name; teller tracks its position in the collection.
        Dim teller As Integer = 0
        For Each dc As DataColumn In table.Columns
            If String.Compare(dc.ColumnName, col.ColumnName, True) = 0 Then
                table.Columns.Item(teller).ColumnName = col.ColumnNameUnformatted
                Exit For
            End If
            teller += 1
        Next

        ' New text column under the original name, limited to 255 characters. Rows whose raw value
        ' is null keep it null.
        Dim dcl As New DataColumn
        dcl.ColumnName = col.ColumnName
        dcl.DataType = Type.GetType("System.String")
        dcl.MaxLength = 255
        dcl.AllowDBNull = True
        table.Columns.Add(dcl)
        For Each Rw As DataRow In table.Rows
            If Rw.IsNull(col.ColumnNameUnformatted) OrElse IsDBNull(Rw.Item(col.ColumnNameUnformatted)) Then
                'Nothing to do
            Else
                ' One formatting option applies per column. An option not handled below leaves the
                ' formatted cell null, and the double-spacing step may then fill it with the raw
                ' value.
                If col.FormattingOption = FormattingOptions.Date_dd_mm_yyyy Then
                    Rw.Item(col.ColumnName) = env.FormatDateTime(Rw.Item(col.ColumnNameUnformatted), DateTimeFormat.Oracle_ShortDate)
                ElseIf col.FormattingOption = FormattingOptions.Date_dd_mm_yyyy_HH_mm Then
                    ' Combines the short date, a space and the hours and minutes, both formatted
                    ' by the environment.
                    Rw.Item(col.ColumnName) = env.FormatDateTime(Rw.Item(col.ColumnNameUnformatted), DateTimeFormat.Oracle_ShortDate) & " " & env.FormatDateTime(Rw.Item(col.ColumnNameUnformatted), DateTimeFormat.SQLServer_HHNN)
                ElseIf col.FormattingOption = FormattingOptions.Date_dd_mmmm_yyyy Then
                    Rw.Item(col.ColumnName) = env.FormatDateTime(Rw.Item(col.ColumnNameUnformatted), DateTimeFormat.Date_LDML_dd_MMMM_yyyy)
                ElseIf col.FormattingOption = FormattingOptions.Time Then
                    Rw.Item(col.ColumnName) = env.FormatDateTime(Rw.Item(col.ColumnNameUnformatted), DateTimeFormat.SQLServer_HHNN)
                ElseIf col.FormattingOption = FormattingOptions.Integer Then
                    ' Integer options use the local Integer overload of FormatNumber. CType throws
                    ' for values that cannot become an Integer, and the exception ends GetDataSet,
                    ' which Generate reports as an error.
                    Rw.Item(col.ColumnName) = FormatNumber(CType(Rw.Item(col.ColumnNameUnformatted), Integer), False)
                ElseIf col.FormattingOption = FormattingOptions.Integer_With_Thousand_Sep Then
                    Rw.Item(col.ColumnName) = FormatNumber(CType(Rw.Item(col.ColumnNameUnformatted), Integer), True)
                ElseIf col.FormattingOption = FormattingOptions.HID Then
                    Rw.Item(col.ColumnName) = Exact.Core.Tools.FormatHumanID(CType(Rw.Item(col.ColumnNameUnformatted), String))
                ElseIf col.FormattingOption = FormattingOptions.Number_Decimal Then
                    ' Decimal options always show two decimals. The overload strips the thousands
                    ' separator when the option does not ask for it.
                    Rw.Item(col.ColumnName) = FormatNumber(CType(Rw.Item(col.ColumnNameUnformatted), Double), False, 2)
                ElseIf col.FormattingOption = FormattingOptions.Number_Decimal_With_Thousand_Sep Then
                    Rw.Item(col.ColumnName) = FormatNumber(CType(Rw.Item(col.ColumnNameUnformatted), Double), True, 2)

                    ' TEXT DOCUMENT
                ElseIf col.FormattingOption = FormattingOptions.LowerCase Then
                    Rw.Item(col.ColumnName) = Rw.Item(col.ColumnNameUnformatted).ToString.ToLower

                ElseIf col.FormattingOption = FormattingOptions.UpperCase Then
                    Rw.Item(col.ColumnName) = Rw.Item(col.ColumnNameUnformatted).ToString.ToUpper

                ElseIf col.FormattingOption = FormattingOptions.FirstCharacterUpperCase Then
                    ' Uppercases only the first character and keeps the rest as it is, so
                    ' 'mcDonald' becomes 'McDonald'.
                    Rw.Item(col.ColumnName) = Strings.Left(Rw.Item(col.ColumnNameUnformatted).ToString, 1).ToUpper + Mid(Rw.Item(col.ColumnNameUnformatted).ToString, 2)

                    ' BOOLEAN
                ElseIf col.FormattingOption = FormattingOptions.Boolean_0_1 Then
                    ' CBool treats any non-zero number as True, so 1 and 5 both give "1".
                    Rw.Item(col.ColumnName) = IIf(CBool(Rw.Item(col.ColumnNameUnformatted)), "1", "0")

                ElseIf col.FormattingOption = FormattingOptions.Boolean_yes_no_lower OrElse col.FormattingOption = FormattingOptions.Boolean_Yes_No_upper Then
                    ' Yes and No come from the term lookup, so they follow the user's language;
                    ' the lower variant lowercases that translated text.
                    Rw.Item(col.ColumnName) = IIf(CBool(Rw.Item(col.ColumnNameUnformatted)), env.Term.String(1014, "Yes"), env.Term.String(1015, "No"))
                    If col.FormattingOption = FormattingOptions.Boolean_yes_no_lower Then
                        Rw.Item(col.ColumnName) = Rw.Item(col.ColumnName).ToString.ToLower
                    End If
                End If

                ' PreventDoubleSpacing
                If col.PreventDoubleSpacing Then
                    ' When the options above produced no value (no option, or one not handled),
                    ' the raw value is used. One trailing space is then always appended, so
                    ' 'Smith' becomes 'Smith '.
                    If Rw.IsNull(col.ColumnName) OrElse IsDBNull(Rw.Item(col.ColumnName)) Then
                        Rw.Item(col.ColumnName) = Rw.Item(col.ColumnNameUnformatted)
                    End If
                    Rw.Item(col.ColumnName) = Rw.Item(col.ColumnName).ToString & " "
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up the current user's resource record with its joined descriptions and, if the user
    ''' reports to someone, that manager's record. Every value is then added as a column, with the
    ''' value as default, to each table that has rows, so every existing row receives the same
    ''' values. If no resource row is found, only res_id, usr_id and fullname are added from the
    ''' session user.
    ''' </summary>
    Private Sub GetDataSet_EnvironmentVars(ByRef data As DataSet)
        If data Is Nothing OrElse data.Tables.Count = 0 Then Exit Sub

        ' Get EasyWordMerge EnvironmentVars (constants!)
        Dim EnvVars As New Dictionary(Of String, Object)

        '  Valid type: See RalnoNo.Actions -> Class ActionParam --> Supported are System.String, System.Int32, System.Double, System.DateTime
        Dim yesno() As String = {env.Term.String(1015, "No"), env.Term.String(1014, "Yes")}
        ' Every join is an inner join, so a resource missing a matching row in any joined table
        ' returns no result and falls back to the session values further down.
        Dim qb As New QueryBuilder(conn)
        qb.AppendSelect("rtrim(IsNull(h.res_id, '')), rtrim(h.usr_id), h.repto_id, rtrim(IsNull(h.initialen, '')), rtrim(IsNull(h.first_name, '')), rtrim(IsNull(h.middle_name, ''))")
        qb.AppendSelect("rtrim(IsNull(h.sur_name, '')), rtrim(h.fullname), rtrim(IsNull(h.mail, '')), rtrim(IsNull(h.telnr_werk, '')), rtrim(IsNull(p.aan_oms, '')), rtrim(IsNull(j.descr50, '')), h.signature")
        qb.AppendSelect("rtrim(IsNull(h.freefield1, '')), rtrim(IsNull(h.freefield2, '')), rtrim(IsNull(h.freefield3, '')), rtrim(IsNull(h.freefield4, '')), rtrim(IsNull(h.freefield5, ''))")
        qb.AppendSelect("rtrim(IsNull(h.freefield6, '')), rtrim(IsNull(h.freefield7, '')), rtrim(IsNull(h.freefield8, '')), rtrim(IsNull(h.freefield9, '')), rtrim(IsNull(h.freefield10, ''))")
        qb.AppendSelect("rtrim(IsNull(h.freefield11, '')), rtrim(IsNull(h.freefield12, '')), rtrim(IsNull(h.freefield13, '')), rtrim(IsNull(h.freefield14, '')), rtrim(IsNull(h.freefield15, ''))")
        qb.AppendSelect("rtrim(IsNull(h.freefield16, '')), rtrim(IsNull(h.freefield17, '')), rtrim(IsNull(h.freefield18, '')), rtrim(IsNull(h.freefield19, '')), rtrim(IsNull(h.freefield20, ''))")
        qb.AppendSelect("rtrim(IsNull(kp.kstplcode, '')), rtrim(IsNull(kp.oms25_0, '')), rtrim(IsNull(kd.kstdrcode, '')), rtrim(IsNull(kd.oms25_0, ''))")
        qb.AppendSelect("rtrim(IsNull(j.job_title, '')), rtrim(IsNull(h.task, '')), rtrim(IsNull(loc.loc, '')), rtrim(IsNull(loc.descr50, '')), rtrim(IsNull(h.kamer, ''))")
        qb.AppendSelect("rtrim(IsNull(jg.reckey, '')), rtrim(IsNull(jg.descr60, '')), rtrim(IsNull(vg.reckey, '')), rtrim(IsNull(vg.descr60, ''))")
        qb.From = "humres h"
        qb.AppendFrom(JoinType.InnerJoin, "pred p", "p.predcode = h.predcode")
        qb.AppendFrom(JoinType.InnerJoin, "hrjbtl j", "j.job_title = h.job_title")
        qb.AppendFrom(JoinType.InnerJoin, "kstpl kp", "kp.kstplcode = h.costcenter")
        qb.AppendFrom(JoinType.InnerJoin, "kstdr kd", "kd.kstdrcode = h.kstdr_code")
        qb.AppendFrom(JoinType.InnerJoin, "hrloc loc", "loc.loc = h.loc")
        qb.AppendFrom(JoinType.InnerJoin, "hrfree jg", "jg.filetype = 'JG' and jg.reckey = j.job_grp")
        qb.AppendFrom(JoinType.InnerJoin, "hrfree vg", "vg.filetype = 'VG' and vg.reckey = j.vert_grp")
        ' Filters on res_id as a parameter, so the same builder is reused for the manager lookup
        ' with a different id.
        qb.AppendWhereParameter("h.res_id")
        ' The result is indexed by the EnvVarsColumns positions; Nothing means no resource
        ' matched.
        Dim resData As Object = conn.Query(qb, env.UserInfo.ResourceID)
        If Not resData Is Nothing Then
            ' Dictionary.Add throws on a duplicate key, so each variable name may appear only once
            ' per path through this method.
            EnvVars.Add("env_hr_res_id", resData(EnvVarsColumns.ResourceID))
            EnvVars.Add("env_hr_usr_id", resData(EnvVarsColumns.UserID))
            EnvVars.Add("env_hr_initials", resData(EnvVarsColumns.Initials))
            EnvVars.Add("env_hr_firstname", resData(EnvVarsColumns.FirstName))
            EnvVars.Add("env_hr_middlename", resData(EnvVarsColumns.MiddleName))
            EnvVars.Add("env_hr_lastname", resData(EnvVarsColumns.LastName))
            EnvVars.Add("env_hr_fullname", resData(EnvVarsColumns.FullName))
            EnvVars.Add("env_hr_email", resData(EnvVarsColumns.Email))
            EnvVars.Add("env_hr_phone", resData(EnvVarsColumns.Phone))
            EnvVars.Add("env_hr_pred_description", resData(EnvVarsColumns.PredDescription))
            EnvVars.Add("env_hr_job_description", resData(EnvVarsColumns.JobDescription))
            EnvVars.Add("env_hr_signature", resData(EnvVarsColumns.Signature))
            EnvVars.Add("env_hr_freefield1", resData(EnvVarsColumns.Freefield1))
            EnvVars.Add("env_hr_freefield2", resData(EnvVarsColumns.Freefield2))
            EnvVars.Add("env_hr_freefield3", resData(EnvVarsColumns.Freefield3))
            EnvVars.Add("env_hr_freefield4", resData(EnvVarsColumns.Freefield4))
            EnvVars.Add("env_hr_freefield5", resData(EnvVarsColumns.Freefield5))
            EnvVars.Add("env_hr_freefield6", resData(EnvVarsColumns.Freefield6))
            EnvVars.Add("env_hr_freefield7", resData(EnvVarsColumns.Freefield7))
            EnvVars.Add("env_hr_freefield8", resData(EnvVarsColumns.Freefield8))
            EnvVars.Add("env_hr_freefield9", resData(EnvVarsColumns.Freefield9))
            EnvVars.Add("env_hr_freefield10", resData(EnvVarsColumns.Freefield10))
            EnvVars.Add("env_hr_freefield11", resData(EnvVarsColumns.Freefield11))
            EnvVars.Add("env_hr_freefield12", resData(EnvVarsColumns.Freefield12))
            EnvVars.Add("env_hr_freefield13", resData(EnvVarsColumns.Freefield13))
            EnvVars.Add("env_hr_freefield14", resData(EnvVarsColumns.Freefield14))
            EnvVars.Add("env_hr_freefield15", resData(EnvVarsColumns.Freefield15))
            ' Free fields 16 to 20 are used as an index into yesno, whose entry 0 is No and entry
            ' 1 is Yes, both translated. A value of 1 therefore gives Yes.
            EnvVars.Add("env_hr_freefield16", yesno(resData(EnvVarsColumns.Freefield16)))
            EnvVars.Add("env_hr_freefield17", yesno(resData(EnvVarsColumns.Freefield17)))
            EnvVars.Add("env_hr_freefield18", yesno(resData(EnvVarsColumns.Freefield18)))
            EnvVars.Add("env_hr_freefield19", yesno(resData(EnvVarsColumns.Freefield19)))
            EnvVars.Add("env_hr_freefield20", yesno(resData(EnvVarsColumns.Freefield20)))
            EnvVars.Add("env_hr_costcentre_code", resData(EnvVarsColumns.CostCenterCode))
            EnvVars.Add("env_hr_costcentre", resData(EnvVarsColumns.CostCenter))
            EnvVars.Add("env_hr_costunit_code", resData(EnvVarsColumns.CostUnitCode))
            EnvVars.Add("env_hr_costunit", resData(EnvVarsColumns.CostUnit))
            EnvVars.Add("env_hr_jobtitle_code", resData(EnvVarsColumns.JobTitle))
            EnvVars.Add("env_hr_focus", resData(EnvVarsColumns.Focus))
            EnvVars.Add("env_hr_physical_location_code", resData(EnvVarsColumns.LocationCode))
            EnvVars.Add("env_hr_physical_location", resData(EnvVarsColumns.Location))
            EnvVars.Add("env_hr_room", resData(EnvVarsColumns.Room))
            EnvVars.Add("env_hr_jobgroup_code", resData(EnvVarsColumns.JobGroupCode))
            EnvVars.Add("env_hr_jobgroup", resData(EnvVarsColumns.JobGroup))
            EnvVars.Add("env_hr_jobactivity_code", resData(EnvVarsColumns.JobActivityCode))
            EnvVars.Add("env_hr_jobactivity", resData(EnvVarsColumns.JobActivity))

            ' Add DossierOwner
            If resData(EnvVarsColumns.ReportToID) IsNot Nothing AndAlso resData(EnvVarsColumns.ReportToID) > 0 Then
                ' Get RepoertToID; a manager row that is not found leaves the current resource info
                resData = If(conn.Query(qb, resData(EnvVarsColumns.ReportToID)), resData)
                EnvVars.Add("env_hr_man_res_id", resData(EnvVarsColumns.ResourceID))
                EnvVars.Add("env_hr_man_usr_id", resData(EnvVarsColumns.UserID))
                EnvVars.Add("env_hr_man_initials", resData(EnvVarsColumns.Initials))
                EnvVars.Add("env_hr_man_firstname", resData(EnvVarsColumns.FirstName))
                EnvVars.Add("env_hr_man_middlename", resData(EnvVarsColumns.MiddleName))
                EnvVars.Add("env_hr_man_lastname", resData(EnvVarsColumns.LastName))
                EnvVars.Add("env_hr_man_fullname", resData(EnvVarsColumns.FullName))
                EnvVars.Add("env_hr_man_email", resData(EnvVarsColumns.Email))
                EnvVars.Add("env_hr_man_phone", resData(EnvVarsColumns.Phone))
                EnvVars.Add("env_hr_man_pred_description", resData(EnvVarsColumns.PredDescription))
                EnvVars.Add("env_hr_man_job_description", resData(EnvVarsColumns.JobDescription))
                EnvVars.Add("env_hr_man_signature", resData(EnvVarsColumns.Signature))
                EnvVars.Add("env_hr_man_freefield1", resData(EnvVarsColumns.Freefield1))
                EnvVars.Add("env_hr_man_freefield2", resData(EnvVarsColumns.Freefield2))
                EnvVars.Add("env_hr_man_freefield3", resData(EnvVarsColumns.Freefield3))
                EnvVars.Add("env_hr_man_freefield4", resData(EnvVarsColumns.Freefield4))
                EnvVars.Add("env_hr_man_freefield5", resData(EnvVarsColumns.Freefield5))
                EnvVars.Add("env_hr_man_freefield6", resData(EnvVarsColumns.Freefield6))
                EnvVars.Add("env_hr_man_freefield7", resData(EnvVarsColumns.Freefield7))
                EnvVars.Add("env_hr_man_freefield8", resData(EnvVarsColumns.Freefield8))
                EnvVars.Add("env_hr_man_freefield9", resData(EnvVarsColumns.Freefield9))
                EnvVars.Add("env_hr_man_freefield10", resData(EnvVarsColumns.Freefield10))
                EnvVars.Add("env_hr_man_freefield11", resData(EnvVarsColumns.Freefield11))
                EnvVars.Add("env_hr_man_freefield12", resData(EnvVarsColumns.Freefield12))
                EnvVars.Add("env_hr_man_freefield13", resData(EnvVarsColumns.Freefield13))
                EnvVars.Add("env_hr_man_freefield14", resData(EnvVarsColumns.Freefield14))
                EnvVars.Add("env_hr_man_freefield15", resData(EnvVarsColumns.Freefield15))
                EnvVars.Add("env_hr_man_freefield16", yesno(resData(EnvVarsColumns.Freefield16)))
                EnvVars.Add("env_hr_man_freefield17", yesno(resData(EnvVarsColumns.Freefield17)))
                EnvVars.Add("env_hr_man_freefield18", yesno(resData(EnvVarsColumns.Freefield18)))
                EnvVars.Add("env_hr_man_freefield19", yesno(resData(EnvVarsColumns.Freefield19)))
                EnvVars.Add("env_hr_man_freefield20", yesno(resData(EnvVarsColumns.Freefield20)))
                EnvVars.Add("env_hr_man_costcentre_code", resData(EnvVarsColumns.CostCenterCode))
                EnvVars.Add("env_hr_man_costcentre", resData(EnvVarsColumns.CostCenter))
                EnvVars.Add("env_hr_man_costunit_code", resData(EnvVarsColumns.CostUnitCode))
                EnvVars.Add("env_hr_man_costunit", resData(EnvVarsColumns.CostUnit))
                EnvVars.Add("env_hr_man_jobtitle_code", resData(EnvVarsColumns.JobTitle))
                EnvVars.Add("env_hr_man_focus", resData(EnvVarsColumns.Focus))
                EnvVars.Add("env_hr_man_physical_location_code", resData(EnvVarsColumns.LocationCode))
                EnvVars.Add("env_hr_man_physical_location", resData(EnvVarsColumns.Location))
                EnvVars.Add("env_hr_man_room", resData(EnvVarsColumns.Room))
                EnvVars.Add("env_hr_man_jobgroup_code", resData(EnvVarsColumns.JobGroupCode))
                EnvVars.Add("env_hr_man_jobgroup", resData(EnvVarsColumns.JobGroup))
                EnvVars.Add("env_hr_man_jobactivity_code", resData(EnvVarsColumns.JobActivityCode))
                EnvVars.Add("env_hr_man_jobactivity", resData(EnvVarsColumns.JobActivity))
            Else
                ' When reportToID is nothing, still fill the variables with blanks or current resource info
                EnvVars.Add("env_hr_man_res_id", resData(EnvVarsColumns.ResourceID))
                EnvVars.Add("env_hr_man_usr_id", resData(EnvVarsColumns.UserID))
                EnvVars.Add("env_hr_man_initials", resData(EnvVarsColumns.Initials))
                EnvVars.Add("env_hr_man_firstname", resData(EnvVarsColumns.FirstName))
                EnvVars.Add("env_hr_man_middlename", resData(EnvVarsColumns.MiddleName))
                EnvVars.Add("env_hr_man_lastname", resData(EnvVarsColumns.LastName))
                EnvVars.Add("env_hr_man_fullname", resData(EnvVarsColumns.FullName))
                EnvVars.Add("env_hr_man_email", resData(EnvVarsColumns.Email))
                EnvVars.Add("env_hr_man_phone", resData(EnvVarsColumns.Phone))
                EnvVars.Add("env_hr_man_pred_description", resData(EnvVarsColumns.PredDescription))
                EnvVars.Add("env_hr_man_job_description", resData(EnvVarsColumns.JobDescription))
                EnvVars.Add("env_hr_man_signature", resData(EnvVarsColumns.Signature))
                EnvVars.Add("env_hr_man_freefield1", resData(EnvVarsColumns.Freefield1))
                EnvVars.Add("env_hr_man_freefield2", resData(EnvVarsColumns.Freefield2))
                EnvVars.Add("env_hr_man_freefield3", resData(EnvVarsColumns.Freefield3))
                EnvVars.Add("env_hr_man_freefield4", resData(EnvVarsColumns.Freefield4))
                EnvVars.Add("env_hr_man_freefield5", resData(EnvVarsColumns.Freefield5))
                EnvVars.Add("env_hr_man_freefield6", resData(EnvVarsColumns.Freefield6))
                EnvVars.Add("env_hr_man_freefield7", resData(EnvVarsColumns.Freefield7))
                EnvVars.Add("env_hr_man_freefield8", resData(EnvVarsColumns.Freefield8))
                EnvVars.Add("env_hr_man_freefield9", resData(EnvVarsColumns.Freefield9))
                EnvVars.Add("env_hr_man_freefield10", resData(EnvVarsColumns.Freefield10))
                EnvVars.Add("env_hr_man_freefield11", resData(EnvVarsColumns.Freefield11))
                EnvVars.Add("env_hr_man_freefield12", resData(EnvVarsColumns.Freefield12))
                EnvVars.Add("env_hr_man_freefield13", resData(EnvVarsColumns.Freefield13))
                EnvVars.Add("env_hr_man_freefield14", resData(EnvVarsColumns.Freefield14))
                EnvVars.Add("env_hr_man_freefield15", resData(EnvVarsColumns.Freefield15))
                EnvVars.Add("env_hr_man_freefield16", yesno(resData(EnvVarsColumns.Freefield16)))
                EnvVars.Add("env_hr_man_freefield17", yesno(resData(EnvVarsColumns.Freefield17)))
                EnvVars.Add("env_hr_man_freefield18", yesno(resData(EnvVarsColumns.Freefield18)))
                EnvVars.Add("env_hr_man_freefield19", yesno(resData(EnvVarsColumns.Freefield19)))
                EnvVars.Add("env_hr_man_freefield20", yesno(resData(EnvVarsColumns.Freefield20)))
                EnvVars.Add("env_hr_man_costcentre_code", resData(EnvVarsColumns.CostCenterCode))
                EnvVars.Add("env_hr_man_costcentre", resData(EnvVarsColumns.CostCenter))
                EnvVars.Add("env_hr_man_costunit_code", resData(EnvVarsColumns.CostUnitCode))
                EnvVars.Add("env_hr_man_costunit", resData(EnvVarsColumns.CostUnit))
                EnvVars.Add("env_hr_man_jobtitle_code", resData(EnvVarsColumns.JobTitle))
                EnvVars.Add("env_hr_man_focus", resData(EnvVarsColumns.Focus))
                EnvVars.Add("env_hr_man_physical_location_code", resData(EnvVarsColumns.LocationCode))
                EnvVars.Add("env_hr_man_physical_location", resData(EnvVarsColumns.Location))
                EnvVars.Add("env_hr_man_room", resData(EnvVarsColumns.Room))
                EnvVars.Add("env_hr_man_jobgroup_code", resData(EnvVarsColumns.JobGroupCode))
                EnvVars.Add("env_hr_man_jobgroup", resData(EnvVarsColumns.JobGroup))
                EnvVars.Add("env_hr_man_jobactivity_code", resData(EnvVarsColumns.JobActivityCode))
                EnvVars.Add("env_hr_man_jobactivity", resData(EnvVarsColumns.JobActivity))
            End If
        Else
            ' With only these three variables, templates that use other env_hr_ fields find no
            ' such column when the resource row is missing.
            EnvVars.Add("env_hr_res_id", env.UserInfo.ResourceID)
            EnvVars.Add("env_hr_usr_id", env.UserInfo.UserName)
            EnvVars.Add("env_hr_fullname", env.UserInfo.FullName)
        End If

        ' Tables without rows are skipped, so empty list tables and empty _NoData tables do not
        ' get the environment columns.
        For Each datatble As DataTable In data.Tables
            If datatble.Rows.Count = 0 Then Continue For
            For Each EnvVar In EnvVars
                ' Add the column to the table
                Dim dc As New DataColumn
                With dc
                    .ColumnName = EnvVar.Key
                    ' A Nothing value still needs a column type: the signature gets a byte-array
                    ' column with no default, every other key a string column defaulting to empty
                    ' text.
                    If EnvVar.Value Is Nothing Then
                        ' If Nothing is probably a byte()
                        If EnvVar.Key = "env_hr_signature" Then
                            .DataType = Type.GetType("System.Byte[]")
                            .DefaultValue = Nothing
                        Else
                            .DataType = Type.GetType("System.String")
                            .DefaultValue = ""
                        End If
                    Else
                        ' Otherwise the column type follows the runtime type of the value; a
                        ' string value gives a String column whose default is that string.
                        .DataType = EnvVar.Value.GetType
                        .DefaultValue = EnvVar.Value
                    End If
                End With
                datatble.Columns.Add(dc)
            Next
        Next
    End Sub

    ''' <summary>
    ''' For each list definition, runs the list query once per main row and tags each result row
    ''' with that main row's relation number. The rows are collected in one table named after the
    ''' list, which is linked to Main through a DataRelation so PrepareDataSet can later pick each
    ''' record's children. Selection fields filter the query per row, with values read from Main's
    ''' _param columns. When UseNoData is set, a {list}_NoData table records the relation number of
    ''' each main row whose list query came back empty.
    ''' </summary>
    Private Sub GetDataSet_Lists(ByRef data As DataSet)
        If data Is Nothing Then Exit Sub
        If data.Tables("Main").Rows.Count = 0 Then Exit Sub
        If Definition.Lists Is Nothing OrElse Definition.Lists.Count = 0 Then Exit Sub

        ' Add a column to the main table which can be used as relation
        Dim RelationID As String = "DocGenUniqueID"
        Dim Counter As Integer = 0
        Dim RelationColumnAdded As Boolean = False

        ' The relation key column is named DocGenUniqueID. If Main already has that column,
        ' DocGenUniqueID0, DocGenUniqueID1 and so on are tried until a free name is found.
        If data.Tables("Main").Columns.Contains(RelationID) Then
            For teller As Integer = 0 To Integer.MaxValue
                RelationID = "DocGenUniqueID" & teller
                If Not data.Tables("Main").Columns.Contains(RelationID) Then Exit For
            Next
        End If

        For Each list In Definition.Lists
            Dim sql As String
            ' The select text is captured once because SQLQuery_Select is overwritten for every
            ' row below. Rebuilding it from this saved text ensures the relation column is
            ' appended only once per query.
            sql = list.SQLQuery_Select

            ' Check if a parameter has been set in the where clause. In this case we need to run per maintable row
            If Not data.Tables("Main").Columns.Contains(RelationID) Then
                Dim ColID As New DataColumn
                ColID.AllowDBNull = True
                ColID.ColumnName = RelationID
                ColID.DataType = Type.GetType("System.Int32")
                ColID.Unique = False
                data.Tables("Main").Columns.Add(ColID)
                RelationColumnAdded = True
            End If

            ' Loop through all rows of the main table
            For Each rwMain As DataRow In data.Tables("Main").Rows
                ' While the column was created here, the running counter numbers the rows, so
                ' three main rows get 1, 2 and 3 in the first list's pass. Otherwise the number
                ' already stored in the row is used.
                If RelationColumnAdded Then
                    Counter = Counter + 1
                    rwMain.Item(RelationID) = Counter
                Else
                    Counter = rwMain.Item(RelationID)
                End If
                ' Check if the list if part of the selections.
                If Not list.ListSelectionFields Is Nothing AndAlso list.ListSelectionFields.Count > 0 Then
                    ' Get the new sql for the list
                    Dim whereclause As New AndBuilder(conn)
                    ' Use the SelectionField of the module to determine where to use the value
                    For Each listField As ListSelectionField In list.ListSelectionFields
                        ' If the value of the parameter is DBNull or Nothing than use "is empty"
                        If IsDBNull(rwMain.Item(listField.DefinitionColumn.ColumnNameAsParameter)) OrElse rwMain.Item(listField.DefinitionColumn.ColumnNameAsParameter) Is Nothing OrElse rwMain.IsNull(listField.DefinitionColumn.ColumnNameAsParameter) Then
                            ' A null parameter value becomes an 'is empty' condition on the list
                            ' column instead of an equality test.
                            whereclause.AppendWhere(listField.ListColumn.OriginalColumnName, Operators.IsEmpty)
                        Else
                            ' The value comes from the raw _param copy, not the formatted text, so
                            ' the list is filtered on the database value.
                            whereclause.AppendWhere(listField.ListColumn.OriginalColumnName, Operators.Equal, rwMain.Item(listField.DefinitionColumn.ColumnNameAsParameter))
                        End If
                    Next
                    ' Set the SQLWhere for the list
                    list.SQLQuery_WhereFromSelection = whereclause.SQL
                Else
                    ' No selection for this list
                    list.SQLQuery_WhereFromSelection = Nothing
                End If

                ' Add the relation ID to the select
                list.SQLQuery_Select = sql & ", " & Counter & " as [" & RelationID & "]"

                ' Get connection (for the list!)
                useConn = Me.easyMenu.GetConnectionStringByName(env, list.Connection)

                ' Get the list data
                Dim fetchDataInfo As New ConnectionStringHelper.ExecuteQueryCommand
                fetchDataInfo.Connection = Me.useConn
                fetchDataInfo.Sql = list.SQLQuery(env, list.Connection)
                fetchDataInfo.CommitTransaction = False
                If useConn.ConnectionType = ConnectionString.ConnectionTypes.OleDb OrElse useConn.ConnectionType = ConnectionString.ConnectionTypes.Custom Then
                    ' Do not use use transaction for OleDb, Dataserver
                    fetchDataInfo.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.None
                Else
                    fetchDataInfo.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction
                End If

                Dim dsList As DataSet = easyMenu.GetDataSet(env, fetchDataInfo)

                ' The first result table is renamed to the list name so it can be addressed,
                ' related and merged under that name.
                If Not dsList Is Nothing AndAlso dsList.Tables.Count > 0 Then
                    dsList.Tables(0).TableName = list.Name
                    ' The first time a list returns a table, an empty clone of it becomes the
                    ' shared list table; rows from every main row are imported into it below.
                    If Not data.Tables.Contains(list.Name) Then
                        data.Tables.Add(dsList.Tables(list.Name).Clone)
                        ' If Demo mode than remove rows when needed
                        If InDemoMode() AndAlso dsList.Tables(list.Name).Rows.Count > 1 Then
                            For rwnr As Integer = dsList.Tables(list.Name).Rows.Count - 1 To 2 Step -1
                                dsList.Tables(list.Name).Rows.RemoveAt(rwnr)
                            Next
                        End If
                    End If

                    ' if Use No Data than also add and parent when no subdata found.
                    If list.UseNoData Then
                        ' The _NoData table holds only the relation column. A row is added for
                        ' each main row without list results, so merging finds rows in it only for
                        ' those records.
                        Dim tbNoData As String = list.Name & "_NoData"
                        If Not data.Tables.Contains(tbNoData) Then
                            Dim utDt As New DataTable
                            utDt.TableName = tbNoData
                            With utDt.Columns
                                Dim dc As New DataColumn
                                dc.AllowDBNull = True
                                dc.ColumnName = RelationID
                                dc.DataType = Type.GetType("System.Int32")
                                dc.Unique = False
                                utDt.Columns.Add(dc)
                            End With
                            data.Tables.Add(utDt)
                        End If
                        ' For example, if main row 2 gets no list rows, the value 2 is added,
                        ' linking that main row to one _NoData row.
                        If dsList.Tables(list.Name).Rows.Count = 0 Then data.Tables(tbNoData).Rows.Add(New Object() {Counter})
                    End If

                    For Each rwList As DataRow In dsList.Tables(list.Name).Rows
                        ' Rows are copied into the shared list table and keep the relation number
                        ' that was appended to the select.
                        data.Tables(list.Name).ImportRow(rwList)
                    Next
                End If
            Next

            ' Add relation into the DataSet
            Dim strRelationNaam As String = "Main_" & RelationID & "_" & list.Name & "_" & RelationID
            ' Main's relation column is the parent key and must hold distinct values; the child
            ' column may repeat them.
            data.Tables("Main").Columns(RelationID).Unique = True
            ' The relation name follows Main_{key}_{list}_{key}, for example
            ' Main_DocGenUniqueID_Orders_DocGenUniqueID. PrepareDataSet walks every relation whose
            ' parent is Main.
            data.Relations.Add(New DataRelation(strRelationNaam, data.Tables("Main").Columns(RelationID), data.Tables(list.Name).Columns(RelationID)))

            ' When UseNoData is true is also needed to add the relation
            If list.UseNoData Then
                Dim strRelationNoData As String = "Main_" & RelationID & "_" & list.Name & "_NoData_" & RelationID
                data.Tables("Main").Columns(RelationID).Unique = True
                ' The _NoData table gets its own relation from Main, so PrepareDataSet also copies
                ' a record's _NoData row.
                data.Relations.Add(New DataRelation(strRelationNoData, data.Tables("Main").Columns(RelationID), data.Tables(list.Name & "_NoData").Columns(RelationID)))
            End If

            ' Format the List Data
            For Each lstCol As Column In list.Columns
                ' List columns are formatted after all rows of all main rows have been imported,
                ' in the same way as the main columns.
                GetData_FormatColumns(data.Tables(list.Name), lstCol)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Opens the output format's repository record for update, marks DocumentType dirty and
    ''' validates it. Any failure is rethrown as an exception with a translated message followed by
    ''' the original text. Nothing happens when no output format, document or ID is set.
    ''' </summary>
    Private Sub ValidateDocumentType()
        If Me.Definition.SelectedOutputFormat Is Nothing Then Exit Sub
        If Me.Definition.SelectedOutputFormat.Document Is Nothing Then Exit Sub
        If Me.Definition.SelectedOutputFormat.ID Is Nothing Then Exit Sub

        Try
            Dim bc As New Exact.Repository.BusinessComponent(env, "RalnoNoDefFormats")
            If Me.Definition.SelectedOutputFormat.Document IsNot Nothing Then
                bc.Edit(Me.Definition.SelectedOutputFormat.ID, Exact.Repository.ERLockMode.Update)
                bc.Prop("DocumentType").Dirty = True
                bc.Validate()
            End If
        Catch ex As Exception
            Throw New Exception(env.Term.ConstructTerm(421095, "Error validating the document type.", 0, ":" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Without separators the plain ToString is returned, so 12345 gives '12345'. With separators,
    ''' the Double overload is used with zero decimals.
    ''' </summary>
    Private Function FormatNumber(ByVal Value As Integer, ByVal InclThousandSeperator As Boolean) As String
        If InclThousandSeperator Then
            Return FormatNumber(Value, InclThousandSeperator, 0)
        End If
        Return Value.ToString
    End Function

    ''' <summary>
    ''' Formats through the environment with the given number of decimals and then removes the
    ''' thousands separator if it is not wanted. The separator is found by formatting 1000.1 and
    ''' taking the second character: '1.000,1' yields '.' and '1,000.1' yields ','.
    ''' </summary>
    Private Function FormatNumber(ByVal Value As Double, ByVal InclThousandSeperator As Boolean, Optional NumberOfDecimals As Integer = 2) As String
        ' Format the data
        Dim retNumber As String = env.FormatNumber(Value, NumberOfDecimals, True, False, True)
        ' Remove the thousand separator when not needed
        If Not InclThousandSeperator Then
            Dim thousandSeperator As String = env.FormatNumber(1000.1, 1, True, False, True).Substring(1, 1)
            retNumber = retNumber.Replace(thousandSeperator, "")
        End If
        Return retNumber
    End Function

    ''' <summary>
    ''' Entry point of a merge. It checks the definition and its status, loads the data and the
    ''' template, and merges one document per main row. For released definitions it then saves each
    ''' document and runs the actions. Test runs, and released runs without an output document, also
    ''' get one combined document. Failures in each stage are caught and returned in MergeResults
    ''' rather than thrown.
    ''' </summary>
    Public Function Generate(ByRef pDefinition As Merge.Definition, ByRef pConfiguration As MergeConfiguration) As MergeResults
        Dim RetValue As New MergeResults

        If pDefinition Is Nothing Then
            RetValue.Result = MergeResults.Results.Errors
            RetValue.Errors.Add(Me.env.Term.ConstructTerm(1795, "Mandatory", 421027, ":Definition"))
            Return RetValue
        End If

        ' Development and Archived definitions are refused; every other status continues.
        If pDefinition.Status = Merge.Definition.DefinitionStatus.Development OrElse pDefinition.Status = Merge.Definition.DefinitionStatus.Archived Then
            RetValue.Result = MergeResults.Results.Errors
            RetValue.Errors.Add(Me.env.Term.ConstructTerm(20006, "Invalid", 4332, ":Status"))
            Return RetValue
        End If

        ' Kept on the instance because the helper methods and the IMerge members read them.
        Me.Definition = pDefinition
        Me.Configuration = pConfiguration

        easyMenu = New ConnectionStringHelper
        useConn = easyMenu.GetConnectionStringByName(env, Me.Definition.Connection)

        ' Execute SQL
        Dim Data As DataSet = Nothing
        Try
            Data = GetDataSet()
            ' Empty data is reported as NoDataFound rather than as an error; only the rows of the
            ' first table are counted.
            If Data Is Nothing OrElse Data.Tables.Count = 0 OrElse Data.Tables(0).Rows.Count = 0 Then
                RetValue.Result = MergeResults.Results.NoDataFound
                Return RetValue
            End If
        Catch ex As Exception
            RetValue.Result = MergeResults.Results.Errors
            RetValue.Errors.Add(ex.Message)
            Return RetValue
        End Try

        ' Get/Set document
        Dim asposeDocument As Aspose.Words.Document = Nothing
        Try
            ' Without a template no document is built. GenerateDocuments then adds no documents
            ' but still reports Generated.
            If Not Me.Definition.TemplateDocument Is Nothing Then
                ' Only the first attachment of the template document is used.
                With Me.Definition.TemplateDocument.AttachmentList(0)
                    Dim DocBytes As Byte() = .Document
                    asposeDocument = GetASPoseDocument(DocBytes)
                    ' The bytes are written back to the attachment once the document has been
                    ' loaded.
                    .Document = DocBytes
                End With
            End If
        Catch ex As Exception
            RetValue.Result = MergeResults.Results.Errors
            RetValue.Errors.Add(ex.Message)
            Return RetValue
        End Try

        ' Perform merge for all columns found in the query
        Try
            ' Validation runs before merging, so an invalid output format stops the run before any
            ' document is produced.
            ValidateDocumentType()

            GenerateDocuments(asposeDocument, Data, RetValue)

            ' LastRun is stamped only for released definitions that reached Generated, even when
            ' no documents were produced.
            If RetValue.Result = MergeResults.Results.Generated AndAlso Definition.Status = RalnoNo.Merge.Definition.DefinitionStatus.Released Then
                conn.ExecUnsecure("update RalnoNoDefs set LastRun = getdate() where ID = @P1", Definition.ID)
            End If

            ' Saving, actions and combined output all need at least one generated document.
            If RetValue.Result = MergeResults.Results.Generated AndAlso Not RetValue.Documents Is Nothing AndAlso RetValue.Documents.Count > 0 Then
                ' Documents are generated
                Dim saveDoc As New SaveDocument(env, conn, Me)

                ' Save the documents
                If Definition.Status = Merge.Definition.DefinitionStatus.Released Then
                    Dim teller As Integer = 0
                    ' teller walks the main rows in step with the documents, because
                    ' GenerateDocuments added exactly one document per main row, in order, when a
                    ' template exists.
                    For Each doc As MergeResults.SaveDocumentInformation In RetValue.Documents
                        If Not Me.Definition.SelectedOutputFormat.Document Is Nothing Then
                            ' Default save in new document
                            doc.ID = Nothing
                            ' By default the document is saved as new with action 0; the columns
                            ' checked below can override this.
                            doc.ExistingDocumentAction = 0

                            ' Check if ExistingDocumentAction/ExistingDocumentID is set in the columns
                            Dim col_id As Column = Definition.Columns.SingleOrDefault(Function(x) x.BinaryType = "E")
                            If Not col_id Is Nothing Then
                                Dim col_action As Column = Definition.Columns.SingleOrDefault(Function(x) x.IntegerType = "D")
                                Dim currentID As Object = Data.Tables("Main").Rows(teller)(col_id.ColumnName)
                                Dim currentAction As Integer = 0
                                If Not col_action Is Nothing Then
                                    currentAction = Data.Tables("Main").Rows(teller)(col_action.ColumnName)
                                End If
                                ' Action numbers other than 0 to 3 fall back to 0, and action 0
                                ' drops the ID. A row with action 5 and ID 42 is therefore saved
                                ' with action 0 and no ID.
                                If currentAction <> 0 AndAlso currentAction <> 1 AndAlso currentAction <> 2 AndAlso currentAction <> 3 Then currentAction = 0
                                If currentAction = 0 Then currentID = Nothing
                                doc.ID = currentID
                                doc.ExistingDocumentAction = currentAction
                            End If

                            ' Saved together with the configuration's fixed file attachments.
                            saveDoc.Save(doc, Configuration.FixedFileAttachments)
                        End If

                        ' Handle Action with 'Document created' trigger
                        HandleActions(Action.ActionMoment.SingleDocument, doc, RetValue.Notifications)
                        ' teller advances for every document, whether or not it was saved, so it
                        ' stays aligned with the main rows.
                        teller += 1
                    Next

                    ' Test if the actions needs to be called when all is finished
                    If Definition.Actions IsNot Nothing AndAlso Definition.Actions.Count > 0 AndAlso Definition.Actions.Any(Function(x) x.Moment = Action.ActionMoment.MultipleDocuments) Then
                        ' Combined document of all documents
                        Dim combinedDocument As Aspose.Words.Document = GenerateCombinedDocument(RetValue)

                        ' Check if output format is combined document
                        Dim save As MergeResults.SaveDocumentInformation = GenerateOutputFormatSaveInformation(combinedDocument, Nothing, Data.Tables("Main").Rows(0), Definition.SelectedOutputFormat.Document)
                        ' The combined document takes file name, subject and tags from the first
                        ' main row and is converted to the selected format before the actions
                        ' receive it.
                        save.Document = ConvertDocumentTo(Definition.SelectedOutputFormat.Format, save.Document)
                        HandleActions(Action.ActionMoment.MultipleDocuments, save, RetValue.Notifications)
                    End If
                End If

                ' Test runs, and released runs with no output document, return all generated
                ' documents combined into SingleDocument.
                If Definition.Status = Merge.Definition.DefinitionStatus.Test OrElse (Definition.Status = Merge.Definition.DefinitionStatus.Released AndAlso Definition.SelectedOutputFormat.Document Is Nothing) Then
                    ' Combined document of all documents
                    Dim combinedDocument As Aspose.Words.Document = GenerateCombinedDocument(RetValue)

                    ' Check if output format is combined document
                    RetValue.SingleDocument = GenerateOutputFormatSaveInformation(combinedDocument, Nothing, Data.Tables("Main").Rows(0), Definition.SelectedOutputFormat.Document)
                    RetValue.SingleDocument.Document = ConvertDocumentTo(Definition.SelectedOutputFormat.Format, RetValue.SingleDocument.Document)
                End If
            End If
        Catch ex As Exception
            RetValue.Result = MergeResults.Results.Errors
            RetValue.Errors.Add(ex.Message)
            ' For either of these two message texts, a translated hint about the column type of
            ' document-insertion columns is added.
            If ex.Message = "Parameter is not valid." OrElse ex.Message = "Ongeldige parameter." Then RetValue.Errors.Add(Me.env.Term.String(421204, "If you use the insertion of documents, make sure that the column Type is set to Document."))
        End Try

        If RetValue.Result = MergeResults.Results.Generated AndAlso Definition.Status = Merge.Definition.DefinitionStatus.Released AndAlso Definition.SelectedOutputFormat.Document Is Nothing Then
            RetValue.SingleDocument.Document = ConvertDocumentTo(Definition.SelectedOutputFormat.Format, RetValue.SingleDocument.Document)
            For teller As Integer = 0 To RetValue.Documents.Count - 1
                RetValue.Documents(teller).Document = ConvertDocumentTo(Definition.SelectedOutputFormat.Format, RetValue.Documents(teller).Document)
            Next
        End If

        Return RetValue
    End Function

    ''' <summary>
    ''' Joins every generated document into one Aspose document, starting from a clone of the first.
    ''' Each document is followed by its Attachments and then its MergedAttachments. Before each
    ''' append, the combined document's first section gets its start type and, for continuous
    ''' layout, the page size of the part being appended. Returns Nothing when there are no
    ''' documents.
    ''' </summary>
    Private Function GenerateCombinedDocument(ByVal results As MergeResults) As Aspose.Words.Document
        Dim CombinedDocument As Aspose.Words.Document = Nothing
        Dim currentASPDocument As Aspose.Words.Document = Nothing

        For Each asposeDocumentInfo As MergeResults.SaveDocumentInformation In results.Documents
            ' Get Document
            Dim avir As Actions.BinaryDocument = asposeDocumentInfo.Document
            Dim doc() As Byte = avir.Data
            currentASPDocument = GetASPoseDocument(doc)
            avir.Data = doc

            If CombinedDocument Is Nothing Then
                ' Deep clone, so the combined document does not share nodes with the copy just
                ' loaded.
                CombinedDocument = currentASPDocument.Clone(True)
            Else
                If Definition.NewPagePerRecord Then
                    ' Only the combined document's first section is changed each time; appended
                    ' sections keep the start type that GetASPoseDocument gave them.
                    CombinedDocument.FirstSection.PageSetup.SectionStart = SectionStart.NewPage
                Else
                    ' For continuous layout, the page width and height come from the document
                    ' about to be appended.
                    CombinedDocument.FirstSection.PageSetup.PageWidth = currentASPDocument.FirstSection.PageSetup.PageWidth
                    CombinedDocument.FirstSection.PageSetup.PageHeight = currentASPDocument.FirstSection.PageSetup.PageHeight
                    CombinedDocument.FirstSection.PageSetup.SectionStart = SectionStart.Continuous
                End If
                CombinedDocument.AppendDocument(currentASPDocument, Aspose.Words.ImportFormatMode.KeepSourceFormatting)
            End If
            For Each attSource As Actions.BinaryDocument In asposeDocumentInfo.Document.Attachments
                doc = attSource.Data
                currentASPDocument = GetASPoseDocument(doc)
                attSource.Data = doc

                If Definition.NewPagePerRecord Then
                    CombinedDocument.FirstSection.PageSetup.SectionStart = SectionStart.NewPage
                Else
                    CombinedDocument.FirstSection.PageSetup.PageWidth = currentASPDocument.FirstSection.PageSetup.PageWidth
                    CombinedDocument.FirstSection.PageSetup.PageHeight = currentASPDocument.FirstSection.PageSetup.PageHeight
                    CombinedDocument.FirstSection.PageSetup.SectionStart = SectionStart.Continuous
                End If
                CombinedDocument.AppendDocument(currentASPDocument, Aspose.Words.ImportFormatMode.KeepSourceFormatting)
            Next
            For Each attSource As Actions.BinaryDocument In asposeDocumentInfo.Document.MergedAttachments
                doc = attSource.Data
                currentASPDocument = GetASPoseDocument(doc)
                attSource.Data = doc

                If Definition.NewPagePerRecord Then
                    CombinedDocument.FirstSection.PageSetup.SectionStart = SectionStart.NewPage
                Else
                    CombinedDocument.FirstSection.PageSetup.PageWidth = currentASPDocument.FirstSection.PageSetup.PageWidth
                    CombinedDocument.FirstSection.PageSetup.PageHeight = currentASPDocument.FirstSection.PageSetup.PageHeight
                    CombinedDocument.FirstSection.PageSetup.SectionStart = SectionStart.Continuous
                End If
                CombinedDocument.AppendDocument(currentASPDocument, Aspose.Words.ImportFormatMode.KeepSourceFormatting)
            Next
        Next

        Return CombinedDocument
    End Function

    ''' <summary>
    ''' A chart failure does not stop the merge. Its message becomes a notification and the document
    ''' is merged as far as the chart builder got.
    ''' </summary>
    Private Sub ApplyCharts(ByRef workingcopyDocument As Aspose.Words.Document, ByRef MergeData As DataSet, ByRef results As MergeResults)
        If Me.Definition.Charts Is Nothing OrElse Me.Definition.Charts.Count = 0 Then Exit Sub

        Try
            Dim cb As New ChartBuilder(env)
            cb.ApplyCharts(workingcopyDocument, MergeData, Me.Definition.Charts, results.Notifications)
        Catch ex As Exception
            results.Notifications.Add(env.Term.String(421338, "The chart could not be drawn") & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs each action whose Moment matches. The first time, the action's class is loaded from
    ''' {LocalRoot}\bin\{Assembly}.dll, and the object is cached on the action for later documents.
    ''' Each distinct error message is added to the given list and written to the process log once;
    ''' ErrorList suppresses repeats on later documents.
    ''' </summary>
    Private Sub HandleActions(ByVal ActionMoment As Action.ActionMoment, ByRef DocSaveData As MergeResults.SaveDocumentInformation, ByRef Errors As List(Of String))
        ' Handle Actions
        If Me.Definition.Actions Is Nothing OrElse Me.Definition.Actions.Count = 0 Then Exit Sub

        ' Perform action only for by 'ActionMoment'
        For Each act As Action In Me.Definition.Actions.Where(Function(x) x.Moment = ActionMoment)
            Try
                ' Load the action
                Dim currentAction As Actions.IAction
                If Not act.ActionDLLLoaded Then
                    ' A Nothing result means loading failed. The action is skipped and
                    ' ActionDLLLoaded stays false, so the next document tries to load it again.
                    currentAction = General.ActionHelpers.LoadActionFromDLL(conn, env, System.IO.Path.Combine(env.LocalRoot, "bin", act.Assembly & ".dll"), act.ClassName, Me)
                    If currentAction Is Nothing Then
                        ' Error already logged
                        Continue For
                    End If
                    act.ActionDLLLoaded = True
                    act.ActionObject = currentAction
                Else
                    currentAction = act.ActionObject
                End If

                ' Handle parameters for action
                Dim actParams As List(Of RalnoNo.Actions.ActionParam) = InitActionParameters(act, DocSaveData)

                ' Check what type of action must be called based on ActionMoment
                If ActionMoment = Action.ActionMoment.SingleDocument Then
                    currentAction.SingleDocumentAction(DocSaveData.Document, actParams)
                ElseIf ActionMoment = Action.ActionMoment.MultipleDocuments Then
                    ' MultipleDocumentsAction receives a list holding just the one combined
                    ' document.
                    currentAction.MultipleDocumentsAction(New List(Of RalnoNo.Actions.BinaryDocument) From {DocSaveData.Document}, actParams)
                End If
            Catch ex As Exception
                Dim ActionHasErrorBefore As Boolean = False
                Dim errMsg As String = String.Format(env.Term.String(421123, "Error when calling action '{0}'"), act.Title) & ": " & ex.Message
                For Each savedError As String In ErrorList
                    If savedError = errMsg Then
                        ' Error is already handled; no need to do it again. Exit loop
                        ActionHasErrorBefore = True
                        Exit For
                    End If
                Next
                If Not ActionHasErrorBefore Then
                    Errors.Add(errMsg)

                    ' Without a ProcessLogName, the error is written to a fixed default log name.
                    If String.IsNullOrWhiteSpace(Me.Definition.ProcessLogName) Then
                        env.LogProcess("Easy WordMerge", Exact.Core.ProcessLogTypes.Error_Message, act.Title & Chr(13) & Chr(10) & errMsg)
                    Else
                        env.LogProcess(Me.Definition.ProcessLogName, Exact.Core.ProcessLogTypes.Error_Message, act.Title & Chr(13) & Chr(10) & errMsg)
                    End If

                    ErrorList.Add(errMsg)
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Builds a fresh parameter list for one document from the action's configured parameters,
    ''' resolving each by its type. Constants get their [column] placeholders replaced from the
    ''' document's data row, environment codes map to session or document values, and field codes
    ''' read a column. Parameters that resolve to Nothing are dropped, and Nothing is returned when
    ''' the action has no parameters at all.
    ''' </summary>
    Private Function InitActionParameters(ByRef act As Action, ByRef DocSaveData As MergeResults.SaveDocumentInformation) As List(Of RalnoNo.Actions.ActionParam)
        If act.Params Is Nothing OrElse act.Params.Count = 0 Then Return Nothing

        Dim ReturnAction As New List(Of RalnoNo.Actions.ActionParam)
        Dim TypeMustBeString As Type = Type.GetType("System.String")
        ' Parameters without a configured value are skipped before resolving.
        For Each par As RalnoNo.Actions.ActionParam In act.Params.Where(Function(x) x.Value IsNot Nothing)
            Dim newPar As New RalnoNo.Actions.ActionParam
            newPar.Name = par.Name
            newPar.ParamType = par.ParamType
            newPar.Value = Nothing
            If par.ParamType = Actions.ActionParam.ParamTypes.ConstantValue Then
                newPar.Value = par.Value
                ' Placeholders are replaced only in string constants, case-insensitively, using
                ' the non-null String columns of the first data row. 'Invoice [Name]' with Name =
                ' 'Smith' becomes 'Invoice Smith'.
                If newPar.Value.GetType Is TypeMustBeString Then
                    ' Find fields in DocSaveData
                    For Each dc As DataColumn In DocSaveData.DataTable.Columns
                        If dc.DataType IsNot TypeMustBeString Then Continue For
                        ' Only check/change when value != nothing/vbnull/empty
                        If DocSaveData.DataTable.Rows(0).IsNull(dc.ColumnName) Then Continue For
                        If IsDBNull(DocSaveData.DataTable.Rows(0).Item(dc.ColumnName)) Then Continue For

                        ' Replace column name ([column]) in Action parameter with the value
                        Dim searchFor As String = "[" & dc.ColumnName & "]"
                        If InStr(CStr(newPar.Value), searchFor, CompareMethod.Text) > 0 Then
                            newPar.Value = Replace(CStr(newPar.Value), searchFor, DocSaveData.DataTable.Rows(0).Item(dc.ColumnName).ToString, , , CompareMethod.Text)
                        End If
                    Next
                End If
            ElseIf par.ParamType = Actions.ActionParam.ParamTypes.Environment Then
                ' Find environment
                If par.Value = "0" Then
                    ' Value "0" resolves to today's date in the environment's short date format.
                    newPar.Value = env.FormatDateTime(DateTime.Now, DateTimeFormat.Oracle_ShortDate)
                ElseIf par.Value = "2" Then
                    newPar.Value = env.UserInfo.ResourceID
                ElseIf par.Value = "3" Then
                    newPar.Value = env.UserInfo.FullName
                ElseIf par.Value = "4" Then
                    ' Value "4" prefers the env_hr_email column added by
                    ' GetDataSet_EnvironmentVars; otherwise it queries the mail of the current
                    ' user's resource.
                    If DocSaveData.DataTable.Columns.Contains("env_hr_email") Then
                        newPar.Value = DocSaveData.DataTable.Rows(0).Item("env_hr_email").ToString
                    Else
                        Dim qb As New QueryBuilder(conn)
                        qb.Select = "mail"
                        qb.From = "humres"
                        qb.AppendWhereParameter("res_id")
                        newPar.Value = conn.Query(qb, env.UserInfo.ResourceID)
                    End If
                ElseIf par.Value = "1" Then
                    ' Selected ID (new DocumentID, selected DocumentID in easymenu, etc.)
                    '    if no data was retrieved in masterdata, but still the Action needs to be called
                    '    DosserID and DocumentID can be given with the ‘no master data’ data. For this purpose the 'ID(s)' environment variable exists. 
                    If newPar.Name = "Attachments" Then
                        ' check for fixedAttachments
                        Dim fixedAttachs As New List(Of Actions.BinaryDocument)
                        ' For the Attachments parameter, a missing file name is built from the
                        ' sanitized definition title plus .docx, .pdf or .html according to the
                        ' output format; other formats get no extension. The generated document
                        ' comes first in the list, followed by its attachments.
                        If String.IsNullOrWhiteSpace(DocSaveData.Document.FileName) Then
                            DocSaveData.Document.FileName = GarlaTor.General.IOHelpers.SanitizeFileName(Definition.Title)
                            If Definition.SelectedOutputFormat.Format = Actions.Enums.DocumentFormat.docx Then
                                DocSaveData.Document.FileName += ".docx"
                            ElseIf Definition.SelectedOutputFormat.Format = Actions.Enums.DocumentFormat.pdf Then
                                DocSaveData.Document.FileName += ".pdf"
                            ElseIf Definition.SelectedOutputFormat.Format = Actions.Enums.DocumentFormat.html Then
                                DocSaveData.Document.FileName += ".html"
                            End If
                        End If
                        fixedAttachs.Add(DocSaveData.Document)
                        If DocSaveData.Document.Attachments IsNot Nothing AndAlso DocSaveData.Document.Attachments.Count > 0 Then
                            Dim teller As Integer = 0
                            For Each att As Actions.BinaryDocument In DocSaveData.Document.Attachments
                                ' Unnamed attachments are numbered in order: with title 'Offer',
                                ' the first becomes the sanitized 'Offer (1)' plus its extension.
                                ' Named attachments keep their names and do not advance the
                                ' number.
                                If String.IsNullOrWhiteSpace(att.FileName) Then
                                    teller += 1
                                    att.FileName = GarlaTor.General.IOHelpers.SanitizeFileName(Definition.Title & String.Format(" ({0})", teller))
                                    If att.Format = Actions.Enums.DocumentFormat.docx Then
                                        att.FileName += ".docx"
                                    ElseIf att.Format = Actions.Enums.DocumentFormat.pdf Then
                                        att.FileName += ".pdf"
                                    ElseIf att.Format = Actions.Enums.DocumentFormat.html Then
                                        att.FileName += ".html"
                                    End If
                                End If
                                fixedAttachs.Add(att)
                            Next
                        End If
                        newPar.Value = fixedAttachs
                    Else
                        ' Any other parameter with value "1" receives the document's ID; an ID of
                        ' Nothing drops the parameter at the end.
                        newPar.Value = DocSaveData.ID
                    End If
                Else
                    ' Any other environment code raises an exception, which HandleActions reports
                    ' as an error for this action.
                    Throw New Exception("Not supported environment var: " & par.Value)
                End If
            ElseIf par.ParamType = Actions.ActionParam.ParamTypes.FieldCode Then
                ' Value is Column name for value in DocSaveData
                If DocSaveData.DataTable.Columns.Contains(par.Value) Then newPar.Value = DocSaveData.DataTable.Rows(0).Item(par.Value)
            ElseIf par.ParamType = Actions.ActionParam.ParamTypes.NotSet Then
                ' NotSet parameters are skipped. A type not handled above keeps a Nothing value
                ' and is dropped below.
                Continue For
            End If
            If Not newPar.Value Is Nothing Then ReturnAction.Add(newPar)
        Next

        Return ReturnAction
    End Function

    ''' <summary>
    ''' Reuses the cloned merge data set for one main row. Every table is cleared, from the last to
    ''' the first, then the row is imported into Main and its child rows are imported through each
    ''' relation whose parent is Main (compared case-insensitively). List and _NoData tables
    ''' therefore hold only this record's rows.
    ''' </summary>
    Private Sub PrepareDataSet(ByRef datamerge As DataSet, ByRef row As DataRow, ByRef Data As DataSet)
        For teller As Integer = datamerge.Tables.Count - 1 To 0 Step -1
            datamerge.Tables(teller).Rows.Clear()
        Next
        datamerge.Tables("Main").ImportRow(row)
        For Each relationMainData As DataRelation In Data.Relations
            If String.Compare(relationMainData.ParentTable.TableName, "Main", True) = 0 Then
                Dim rows As DataRow() = row.GetChildRows(relationMainData.RelationName)
                If Not rows Is Nothing AndAlso rows.Length > 0 Then
                    For Each childrow As DataRow In rows
                        datamerge.Tables.Item(relationMainData.ChildTable.TableName).ImportRow(childrow)
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Never returns Nothing, so callers can insert into the result directly. Entries without data
    ''' are left out.
    ''' </summary>
    Private Function GetFixedMergeAttachments() As List(Of RalnoNo.Actions.BinaryDocument)
        Dim result As List(Of RalnoNo.Actions.BinaryDocument)
        If Configuration.FixedMergeAttachments Is Nothing OrElse Configuration.FixedMergeAttachments.Count = 0 Then
            result = New List(Of RalnoNo.Actions.BinaryDocument)
        Else
            Dim result2 As New List(Of RalnoNo.Actions.BinaryDocument)
            For Each fma As RalnoNo.Actions.BinaryDocument In Configuration.FixedMergeAttachments.Where(Function(x) x.Data IsNot Nothing AndAlso x.Data.Length > 0)
                result2.Add(fma.Clone)
            Next

            result = result2
        End If
        Return result
    End Function

    Private Function GetFixedFileAttachments() As List(Of RalnoNo.Actions.BinaryDocument)
        Dim result As List(Of RalnoNo.Actions.BinaryDocument)
        If Configuration.FixedFileAttachments Is Nothing OrElse Configuration.FixedFileAttachments.Count = 0 Then
            result = Nothing
        Else
            Dim result2 As New List(Of RalnoNo.Actions.BinaryDocument)
            For Each ffa As RalnoNo.Actions.BinaryDocument In Configuration.FixedFileAttachments.Where(Function(x) x.Data IsNot Nothing AndAlso x.Data.Length > 0)
                result2.Add(ffa)
            Next

            result = If(result2.Count = 0, Nothing, result2)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Merges the current record set held in CurrentDataSetInMerge into the document, using Main as
    ''' the outer region.
    ''' </summary>
    Private Sub PerformMerge(ByRef workingcopyDocument As Aspose.Words.Document)
        PerformMerge_Perform(workingcopyDocument, "Main")
    End Sub

    ''' <summary>
    ''' Removes template parts tied to empty _NoData tables, strips macros, and makes sure
    ''' TableStart:Main and TableEnd:Main fields exist. It then sets merge options from the
    ''' settings, installs the document-insertion callback, runs ExecuteWithRegions and adds the
    ''' demo marking. MergeDataSet defaults to CurrentDataSetInMerge; the insertion callback passes
    ''' a narrowed set for list sub-documents, while the _NoData check and the callback itself
    ''' always use CurrentDataSetInMerge.
    ''' </summary>
    Private Sub PerformMerge_Perform(ByRef workingcopyDocument As Aspose.Words.Document, ByVal CurrentTableName As String, Optional ByRef MergeDataSet As System.Data.DataSet = Nothing)
        If MergeDataSet Is Nothing Then MergeDataSet = Me.CurrentDataSetInMerge

        ' Remove non needed data
        Try
            For Each dt As DataTable In Me.CurrentDataSetInMerge.Tables
                ' An empty _NoData table means the current record has list data. The paragraph or
                ' table row holding any merge field whose code mentions that table name, in any
                ' case, is removed before merging.
                If dt.TableName.ToLower.EndsWith("_nodata") AndAlso dt.Rows.Count <= 0 Then
                    ' Remove the marked mailMergeRegion parent element
                    With workingcopyDocument.Range
                        For Each field As Aspose.Words.Fields.Field In .Fields
                            If field.Type = Aspose.Words.Fields.FieldType.FieldMergeField Then
                                Dim MailMergeField As String = field.GetFieldCode()
                                If MailMergeField.IndexOf(dt.TableName, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                    ' The MailMergeField is part of the table, Remove the table.
                                    Dim mailMergeRegionParent As Aspose.Words.CompositeNode = field.Start.GetAncestor(GetType(Aspose.Words.Paragraph))
                                    ' A field inside a table row removes the whole row; otherwise
                                    ' its paragraph is removed.
                                    Dim mailMergeRegionParent_table As Aspose.Words.Tables.Row = TryCast(field.Start.GetAncestor(GetType(Aspose.Words.Tables.Row)), Aspose.Words.Tables.Row)
                                    If mailMergeRegionParent_table IsNot Nothing AndAlso mailMergeRegionParent_table.ParentTable IsNot Nothing Then
                                        mailMergeRegionParent_table.ParentTable.Rows.Remove(mailMergeRegionParent_table)
                                    ElseIf mailMergeRegionParent IsNot Nothing Then
                                        mailMergeRegionParent.Remove()
                                    End If
                                End If
                            End If
                        Next
                    End With
                End If
            Next
        Catch ex As Exception
            Throw New Exception("Error updating document for the nodata tags: " & ex.Message, ex)
        End Try

        With workingcopyDocument
            ' CleanUp
            If .HasMacros Then
                .RemoveMacros()
            End If

            With .MailMerge
                ' Handle the tag Start and End tag
                Try
                    ' Tags are matched case-insensitively. A missing start tag is inserted at the
                    ' document start and a missing end tag at the end, so a template without
                    ' explicit regions still merges as one Main region.
                    Dim startTag As String = "TableStart:" & "Main"
                    Dim endTag As String = "TableEnd:" & "Main"

                    Dim build As New Aspose.Words.DocumentBuilder(workingcopyDocument)

                    ' Check the existence of the start tag
                    If Not workingcopyDocument.MailMerge.GetFieldNames().Any(Function(x) String.Compare(x, startTag, True) = 0) Then
                        build.MoveToDocumentStart()
                        build.InsertField(String.Format("MERGEFIELD ""{0}"" \* MERGEFORMAT", startTag))
                    End If
                    ' Check the existence of the end tag
                    If Not workingcopyDocument.MailMerge.GetFieldNames().Any(Function(x) String.Compare(x, endTag, True) = 0) Then
                        build.MoveToDocumentEnd()
                        build.InsertField(String.Format("MERGEFIELD ""{0}"" \* MERGEFORMAT", endTag))
                    End If
                Catch ex As Exception
                    Throw New Exception("Error validating and inserting the Document:Start and Document:End tags: " & ex.Message, ex)
                End Try

                ' The setting defaults to 0, so non-merge fields are off unless configured.
                .UseNonMergeFields = (env.Setting(Exact.Core.SettingType.Sub_Level, "RalnoNoUseNonMergefields", 0) <> 0)

                ' Call functions to insert documents
                .FieldMergingCallback = New InsertDocumentAtMailMergeBlobHandler(Me.CurrentDataSetInMerge, Me)

                'Disabled 'MailMergeCleanupOptions.RemoveUnmergedRegions'
                If env.Setting(Exact.Core.SettingType.Sub_Level, "RalnoNoRemoveUnusedFields", 1) <> 0 Then
                    ' With the setting at its default of 1, unused fields are removed along with
                    ' empty paragraphs and unused regions; 0 keeps unused fields in the output.
                    .CleanupOptions = Aspose.Words.MailMerging.MailMergeCleanupOptions.RemoveEmptyParagraphs Or Aspose.Words.MailMerging.MailMergeCleanupOptions.RemoveUnusedRegions Or Aspose.Words.MailMerging.MailMergeCleanupOptions.RemoveUnusedFields
                Else
                    .CleanupOptions = Aspose.Words.MailMerging.MailMergeCleanupOptions.RemoveEmptyParagraphs Or Aspose.Words.MailMerging.MailMergeCleanupOptions.RemoveUnusedRegions
                End If

                Try
                    ' Failures are rethrown with a prefix naming the library call, keeping the
                    ' original exception as the inner one.
                    .ExecuteWithRegions(MergeDataSet)
                Catch ex As Exception
                    Throw New Exception("Error in ASPose.Word component 'ExecuteWithRegions': " & ex.Message, ex)
                End Try
            End With

            ' Demo marking is added after merging; WriteDemoWaterMark returns at once outside demo
            ' mode.
            WriteDemoWaterMark(workingcopyDocument)
        End With
    End Sub

    ''' <summary>
    ''' Adds a diagonal, semi-transparent text watermark and writes the same text into the primary,
    ''' first-page and even headers and footers of the builder's current section. Any exception is
    ''' swallowed, so the marking never stops a merge.
    ''' </summary>
    Private Sub WriteDemoWaterMark(ByRef workingcopyDocument As Aspose.Words.Document)
        If Not Me.InDemoMode Then Exit Sub

        Try
            Dim demoText As String = "Easy WordMerge by SymeNix - DEMO MODE"

            Dim textoptions As New TextWatermarkOptions
            textoptions.Layout = WatermarkLayout.Diagonal
            textoptions.IsSemitrasparent = True
            workingcopyDocument.Watermark.SetText(demoText, textoptions)

            Dim DocBuilder As New Aspose.Words.DocumentBuilder(workingcopyDocument)
            DocBuilder.MoveToHeaderFooter(HeaderFooterType.HeaderPrimary)
            DocBuilder.Write(demoText)
            DocBuilder.MoveToHeaderFooter(HeaderFooterType.HeaderFirst)
            DocBuilder.Write(demoText)
            DocBuilder.MoveToHeaderFooter(HeaderFooterType.HeaderEven)
            DocBuilder.Write(demoText)

            DocBuilder.MoveToHeaderFooter(HeaderFooterType.FooterPrimary)
            DocBuilder.Write(demoText)
            DocBuilder.MoveToHeaderFooter(HeaderFooterType.FooterFirst)
            DocBuilder.Write(demoText)
            DocBuilder.MoveToHeaderFooter(HeaderFooterType.FooterEven)
            DocBuilder.Write(demoText)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Demo mode is on when the user lacks word-merge access. The check runs once per instance, and
    ''' the error messages it may return are ignored.
    ''' </summary>
    Private Function InDemoMode() As Boolean
        If Me.mDemoMode = TriState.UseDefault Then
            Dim errmsg As Exact.Web.UI.Controls.BCErrorMessages = Nothing
            If Not RalnoNo.General.Security.HasWordMergeAccess(env, errmsg) Then mDemoMode = TriState.True Else mDemoMode = TriState.False
        End If
        Return (mDemoMode = TriState.True)
    End Function

    ''' <summary>
    ''' Replaces every occurrence case-insensitively. The text comes back unchanged when it is
    ''' Nothing or empty, the value is Nothing, or the tag is absent. 'Offer [name]' with tag
    ''' '[Name]' and value 'Smith' gives 'Offer Smith'.
    ''' </summary>
    Private Function ReplaceTagInText(ByVal TextWithTag As String, ByVal Tag As String, ByVal Value As String) As String
        If Not TextWithTag Is Nothing AndAlso TextWithTag.Length > 0 AndAlso Not Value Is Nothing AndAlso TextWithTag.IndexOf(Tag, StringComparison.OrdinalIgnoreCase) > -1 Then
            Return Replace(TextWithTag, Tag, Value, , , CompareMethod.Text)
        Else
            Return TextWithTag
        End If
    End Function

    ''' <summary>
    ''' Stamps created time, revision, version and application name, then replaces [column]
    ''' placeholders with the row's non-null values in the built-in text properties and in every
    ''' custom property value. Null columns are skipped, so their placeholders stay in the text.
    ''' </summary>
    Private Sub PerformMergeDocumentProperties(ByRef workingcopyDocument As Aspose.Words.Document, ByRef row As DataRow)
        If Not workingcopyDocument.BuiltInDocumentProperties.Count = 0 OrElse Not workingcopyDocument.CustomDocumentProperties.Count = 0 Then
            workingcopyDocument.BuiltInDocumentProperties.CreatedTime = Date.Now
            workingcopyDocument.BuiltInDocumentProperties.RevisionNumber = 1
            workingcopyDocument.BuiltInDocumentProperties.Version = 1
            workingcopyDocument.BuiltInDocumentProperties.NameOfApplication = "Easy WordMerge"

            For Each dc As DataColumn In row.Table.Columns
                If Not row.IsNull(dc.ColumnName) AndAlso Not IsDBNull(row.Item(dc.ColumnName)) Then
                    Dim tag As String = "[" & dc.ColumnName & "]"
                    workingcopyDocument.BuiltInDocumentProperties.Author = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.Author, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.Category = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.Category, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.Comments = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.Comments, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.Company = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.Company, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.ContentStatus = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.ContentStatus, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.ContentType = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.ContentType, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.Keywords = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.Keywords, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.Manager = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.Manager, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.Subject = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.Subject, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.Template = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.Template, tag, row.Item(dc.ColumnName).ToString)
                    workingcopyDocument.BuiltInDocumentProperties.Title = ReplaceTagInText(workingcopyDocument.BuiltInDocumentProperties.Title, tag, row.Item(dc.ColumnName).ToString)

                    If Not workingcopyDocument.CustomDocumentProperties Is Nothing AndAlso workingcopyDocument.CustomDocumentProperties.Count > 0 Then
                        For teller As Integer = 0 To workingcopyDocument.CustomDocumentProperties.Count - 1
                            With workingcopyDocument.CustomDocumentProperties(teller)
                                ' Every custom property value goes through the same
                                ' case-insensitive replacement.
                                .Value = ReplaceTagInText(.Value, tag, row.Item(dc.ColumnName).ToString)
                            End With
                        Next
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Packages one merged document. It refreshes word count and thumbnail (failures ignored),
    ''' stores the document as DOCX bytes and adds merge attachments and the definition's fixed
    ''' attachments. It then fills name, subject, tags and link values from SaveInfo and the row,
    ''' and attaches a one-row copy of the row's table for action parameters. It is called once per
    ''' main row, and once with the first main row for combined output.
    ''' </summary>
    Private Function GenerateOutputFormatSaveInformation(ByRef workingcopyDocument As Aspose.Words.Document, ByRef fixedMergeAttachments As List(Of RalnoNo.Actions.BinaryDocument), ByRef row As DataRow, ByRef SaveInfo As OutputFormatSaveInformation) As MergeResults.SaveDocumentInformation
        Dim saveDocInfo As New MergeResults.SaveDocumentInformation
        saveDocInfo.Document = New RalnoNo.Actions.BinaryDocument()

        Try
            workingcopyDocument.UpdateWordCount()
        Catch ex As Exception
        End Try

        Try
            workingcopyDocument.UpdateThumbnail()
        Catch ex As Exception
        End Try

        ' The DOCX document, which first needs to be generated!
        saveDocInfo.Document.Data = Document2DocxBytes(workingcopyDocument)
        ' MergedAttachments are appended to the document by ConvertDocumentsTo; Attachments are
        ' only appended in GenerateCombinedDocument.
        If Not fixedMergeAttachments Is Nothing AndAlso fixedMergeAttachments.Count > 0 Then
            saveDocInfo.Document.MergedAttachments.AddRange(fixedMergeAttachments)
        End If
        If Not Definition.FixedAttachments Is Nothing Then
            For Each fxatch As FixedAttachment In Definition.FixedAttachments
                saveDocInfo.Document.Attachments.AddRange(fxatch.Attachments)
            Next
        End If

        ' Fills DocumentFileName and DocumentSubject, which are copied onto the binary document
        ' below. With no SaveInfo, both stay unset.
        SetSaveDocumentProperties(SaveInfo, saveDocInfo, row)

        ' Set filename of the generated document
        saveDocInfo.Document.FileName = saveDocInfo.DocumentFileName
        saveDocInfo.Document.Subject = saveDocInfo.DocumentSubject

        ' Set DataTable with Main row
        saveDocInfo.DataTable = row.Table.Clone
        saveDocInfo.DataTable.ImportRow(row)

        Return saveDocInfo
    End Function

    ''' <summary>
    ''' For each main row: fresh merge attachments, the working data set reduced to that record, a
    ''' deep clone of the template, charts, mail merge and property placeholders. Then attachments
    ''' from BinaryType "M" columns are added, every DOCX or DOCM merge attachment is merged with
    ''' the same record, and the result is packaged. Data.Clone copies tables, relations and
    ''' constraints without rows, and that one copy is refilled for each row by PrepareDataSet.
    ''' </summary>
    Private Sub GenerateDocuments(ByRef Template As Aspose.Words.Document, ByRef Data As DataSet, ByRef results As MergeResults)
        ' Clone dataset
        Dim dtMergeData As DataSet = Data.Clone
        results.Documents = New List(Of MergeResults.SaveDocumentInformation)

        ' Main content
        For Each row As DataRow In Data.Tables("Main").Rows
            ' Fresh copies for each record, as the merge below writes into them
            Dim fixedMergeAttachments As List(Of RalnoNo.Actions.BinaryDocument) = GetFixedMergeAttachments()
            If Not Template Is Nothing Then
                PrepareDataSet(dtMergeData, row, Data)
                ' Deep clone, so the template stays untouched while merging writes into the copy.
                Dim workingcopyDocument As Aspose.Words.Document = Template.Clone(True)

                ' Must be set before merging, because PerformMerge and the insertion callback both
                ' read it.
                Me.CurrentDataSetInMerge = dtMergeData

                ' Add charts (if any)
                ApplyCharts(workingcopyDocument, dtMergeData, results)

                ' Perform the mail merge
                PerformMerge(workingcopyDocument)

                ' Perform replacements in document properties (if any)
                PerformMergeDocumentProperties(workingcopyDocument, row)

                ' DragNDrop attachments
                For Each col In Definition.Columns.Where(Function(x) x.BinaryType = "M")
                    ' Each "M" column holds a document ID whose Word attachments are fetched and
                    ' placed in front of the fixed merge attachments.
                    If row.Item(col.ColumnName) IsNot Nothing Then
                        AddMergeableDocAttachments(row.Item(col.ColumnName).ToString, fixedMergeAttachments)
                    End If
                Next
                If fixedMergeAttachments IsNot Nothing AndAlso fixedMergeAttachments.Count > 0 Then
                    ' Extensions are compared in lowercase; only docx and docm are merged, and
                    ' other attachments pass through unchanged.
                    For Each bd As RalnoNo.Actions.BinaryDocument In fixedMergeAttachments.Where(Function(x) x.Extension.ToLower = "docx" OrElse x.Extension.ToLower = "docm")
                        Try
                            Dim byt() As Byte = bd.Data
                            Dim currentDocument As Aspose.Words.Document = GetASPoseDocument(byt)
                            bd.Data = byt
                            PerformMerge(currentDocument)
                            PerformMergeDocumentProperties(currentDocument, row)

                            ' On success the attachment's bytes become the merged DOCX. If
                            ' anything fails, it keeps its original bytes, which were written back
                            ' above.
                            bd.Data = Document2DocxBytes(currentDocument)
                        Catch ex2 As Exception
                        End Try
                    Next
                End If

                Dim save As MergeResults.SaveDocumentInformation = GenerateOutputFormatSaveInformation(workingcopyDocument,
                                                                                                       fixedMergeAttachments, row, Definition.SelectedOutputFormat.Document)

                results.Documents.Add(save)
            End If
        Next

        ' Generated is set even when there was no template and no documents were made.
        results.Result = MergeResults.Results.Generated
    End Sub

    ''' <summary>
    ''' Fetches Word attachments for one document ID, with a query that depends on useConn's
    ''' connection type, and inserts them at the front of the list in query order. Returns the
    ''' number added, or 0 for unsupported connection types. Two rows found are inserted at
    ''' positions 0 and 1, ahead of the configured attachments.
    ''' </summary>
    Private Function AddMergeableDocAttachments(ByVal DocumentID As String, ByRef fixedMergeAttachments As List(Of RalnoNo.Actions.BinaryDocument)) As Integer
        Dim RetValue As Integer = 0

        Dim qb As New QueryBuilder(conn)
        If useConn.ConnectionType = ConnectionString.ConnectionTypes.Custom Then
            With qb
                .AppendSelect("ID, Document as Attachment, HID, Subject, Filename as AttachmentFileName")
                .AppendFrom("BacoDiscussions")
                ' Custom connections read the file stored on the document record itself and keep
                ' only docx and docm names that have data.
                .AppendWhere("right(Filename, 4)", Operators.Like, New String() {"docx", "docm"})
                .AppendWhere("Document", Operators.IsNotEmpty)
                .AppendWhereParameter("ID")
            End With
        ElseIf useConn.ConnectionType = ConnectionString.ConnectionTypes.OleDb Then
            With qb
                .AppendSelect("atm.ID, atm.Attachment, doc.HID, doc.Subject, atm.AttachmentFileName")
                .AppendFrom("Attachments atm")
                .AppendFrom(JoinType.LeftJoin, "BacoDiscussions doc", "doc.ID = atm.Entity")
                .AppendWhere("atm.AttachmentFileExtension", Operators.Like, New String() {"docx", "docm"})
                .AppendWhere("atm.Attachment", Operators.IsNotEmpty)
                .AppendWhereParameter("doc.ID")
            End With
        Else
            ' Others not supported
            Return 0
        End If

        ' Get the attachments of the document
        Dim fetchDataInfo As New ConnectionStringHelper.ExecuteQueryCommand
        fetchDataInfo.Connection = Me.useConn
        fetchDataInfo.Sql = qb.SQL
        fetchDataInfo.CommitTransaction = False
        ' The document ID is passed as the single parameter @P1.
        fetchDataInfo.ParamNames = New List(Of String) From {"@P" & "1"}
        fetchDataInfo.ParamValues = New List(Of Object) From {DocumentID}
        fetchDataInfo.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.None
        Dim ds As DataSet = easyMenu.GetDataSet(env, fetchDataInfo)

        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
            For Each rw As DataRow In ds.Tables(0).Rows
                ' Both query forms expose the same aliases, ID, Attachment, Subject and
                ' AttachmentFileName, so one reader serves either connection type.
                fixedMergeAttachments.Insert(RetValue, New RalnoNo.Actions.BinaryDocument With {.Data = rw("Attachment"), .ID = rw("ID").ToString, .Subject = rw("Subject"), .FileName = rw("AttachmentFileName")})
                RetValue += 1
            Next
        End If

        Return RetValue
    End Function

    ''' <summary>
    ''' Copies the save settings from the output format into the result and resolves [column]
    ''' placeholders in subject, file name and tags from the row, with null values becoming empty
    ''' text. It also sanitizes the file name, reads link values from their configured columns, and
    ''' copies name and subject onto the binary document. Nothing happens when no output format
    ''' document is given.
    ''' </summary>
    Private Sub SetSaveDocumentProperties(ByRef Document As OutputFormatSaveInformation, ByRef Results As MergeResults.SaveDocumentInformation, ByRef row As DataRow)
        If Not Document Is Nothing Then
            ' Based on the 'Document', set the properties for the save
            With Results
                .DocumentType = Document.DocumentType
                .DocumentFileName = Document.FileName
                .DocumentSubject = Document.Subject
                .Version = Document.Version
                .Owner = Document.Owner
                .OwnerType = Document.OwnerType
                .OwnerTypeValue = Document.OwnerTypeValue

                ' Placeholders are processed only when subject or file name holds both '[' and
                ' ']'. Every column is then tried on both: 'Offer [Nr].docx' with Nr = 7 gives
                ' 'Offer 7.docx'.
                If (.DocumentSubject.IndexOf("[", StringComparison.OrdinalIgnoreCase) > -1 AndAlso .DocumentSubject.IndexOf("]", StringComparison.OrdinalIgnoreCase) > -1) OrElse
                   (.DocumentFileName.IndexOf("[", StringComparison.OrdinalIgnoreCase) > -1 AndAlso .DocumentFileName.IndexOf("]", StringComparison.OrdinalIgnoreCase) > -1) Then
                    For Each dc As DataColumn In row.Table.Columns
                        Dim value As String = ""
                        If row.IsNull(dc.ColumnName) OrElse IsDBNull(row.Item(dc.ColumnName)) Then
                            'Do nothing: Leave 'value' to an empty string
                        Else
                            value = row.Item(dc.ColumnName).ToString
                        End If

                        ' Replace column name "[{columnname}]" in Subject and FileName with value
                        Dim searchFor As String = "[" & dc.ColumnName & "]"
                        .DocumentSubject = ReplaceTagInText(.DocumentSubject, searchFor, value)
                        .DocumentFileName = ReplaceTagInText(.DocumentFileName, searchFor, value)
                    Next
                End If

                If Not Me.Definition.SelectedOutputFormat.Document Is Nothing AndAlso Not Me.Definition.SelectedOutputFormat.Document.Tags Is Nothing AndAlso Me.Definition.SelectedOutputFormat.Document.Tags.Count > 0 Then
                    Dim searchFor As String = ""
                    For Each tg As String In Me.Definition.SelectedOutputFormat.Document.Tags
                        Dim tagValue As String = tg
                        ' A tag is resolved only when it has a '[' followed later by a ']'. Every
                        ' tag, resolved or not, is added to the result's Tags.
                        If tg.IndexOf("[", StringComparison.OrdinalIgnoreCase) > -1 AndAlso tg.IndexOf("]", tg.IndexOf("[", StringComparison.OrdinalIgnoreCase), StringComparison.OrdinalIgnoreCase) > -1 Then
                            For Each dc As DataColumn In row.Table.Columns
                                Dim value As String = ""
                                If row.IsNull(dc.ColumnName) OrElse IsDBNull(row.Item(dc.ColumnName)) Then
                                    'Do nothing: Leave 'value' to an empty string
                                Else
                                    value = row.Item(dc.ColumnName).ToString
                                End If

                                ' Replace column name "[{columnname}]" in the tag with value
                                searchFor = "[" & dc.ColumnName & "]"
                                tagValue = ReplaceTagInText(tagValue, searchFor, value)
                            Next
                        End If
                        .Tags.Add(tagValue)
                    Next
                End If

                ' Filename fixing
                .DocumentFileName = GenerateFileName(.DocumentFileName)

                ' Get ProjectNr for the filename
                SetValueForDocumentProperty(.ProjectNr, row, Document.Column_ProjectNr)
                ' Get Assortment for the filename
                SetValueForDocumentProperty(.Assortment, row, Document.Column_Assortment)
                ' Get ItemCode for the filename
                SetValueForDocumentProperty(.ItemCode, row, Document.Column_ItemCode)
                ' Get Customer for the filename
                SetValueForDocumentProperty(.CustomerID, row, Document.Column_Associate)
                ' Get ContactID for the filename
                SetValueForDocumentProperty(.ContactID, row, Document.Column_ContactID)
                ' Get SecurityLevel for the filename
                SetValueForDocumentProperty(.SecurityLevel, row, Document.Column_SecurityLevel)
                ' Get Resource for the filename
                SetValueForDocumentProperty(.Resource, row, Document.Column_Resource)
                ' Get Opportunity for the filename
                SetValueForDocumentProperty(.Opportunity, row, Document.Column_Opportunity)

                .Document.FileName = .DocumentFileName
                .Document.Subject = .DocumentSubject
            End With
        End If
    End Sub

    ''' <summary>
    ''' Reads the raw value through ColumnNameUnformatted, so formatting does not affect the saved
    ''' link values. A null cell gives Nothing, and when no column is configured the property is
    ''' left unchanged. Properties passed by reference are written back when the method returns.
    ''' </summary>
    Private Sub SetValueForDocumentProperty(ByRef DocumentProperty As Object, ByRef row As DataRow, ByRef column As Column)
        If column Is Nothing Then Exit Sub

        If row.IsNull(column.ColumnNameUnformatted) OrElse IsDBNull(column.ColumnNameUnformatted) Then
            ' Value not supplied
            DocumentProperty = Nothing
        Else
            DocumentProperty = row.Item(column.ColumnNameUnformatted)
        End If
    End Sub

    Private Function GenerateFileName(ByVal FileName As String) As String
        ' Fix filename
        Return GarlaTor.General.IOHelpers.SanitizeFileName(FileName)
    End Function

    ''' <summary>
    ''' Serialises the whole document as DOCX into memory. ToArray copies the bytes, so the stream
    ''' can be closed afterwards.
    ''' </summary>
    Private Function Document2DocxBytes(ByRef doc As Aspose.Words.Document) As Byte()
        Dim memStream As New IO.MemoryStream
        ' Save to doc to memStream
        doc.Save(memStream, Aspose.Words.SaveFormat.Docx)
        Dim docBytes As Byte() = memStream.ToArray
        memStream.Close()
        memStream.Dispose()
        memStream = Nothing

        Return docBytes
    End Function

    ''' <summary>
    ''' Saves the document in the requested format. For HTML, each image is routed through
    ''' OnImageSaving into savingImages and returned as DocumentImages with its file name. Formats
    ''' other than docx, html and pdf produce empty data named 'Document'.
    ''' </summary>
    Private Function Document2BytesFormat(ByVal Format As RalnoNo.Actions.Enums.DocumentFormat, ByRef doc As Aspose.Words.Document) As RalnoNo.Actions.BinaryDocument
        Dim bd As New RalnoNo.Actions.BinaryDocument
        Dim memStreamDocument As New IO.MemoryStream
        Dim fileName As String = "Document"

        If Format = Actions.Enums.DocumentFormat.docx Then
            ' Save to doc to memStream
            doc.Save(memStreamDocument, Aspose.Words.SaveFormat.Docx)
            fileName = "Document.docx"
        ElseIf Format = Actions.Enums.DocumentFormat.html Then
            Dim options As New Aspose.Words.Saving.HtmlSaveOptions(Aspose.Words.SaveFormat.Html)
            ' This instance is the image callback, so savingImages must be a new list before Save
            ' and is reset to Nothing afterwards.
            options.ImageSavingCallback = Me
            options.Encoding = System.Text.Encoding.UTF8
            options.PrettyFormat = True
            savingImages = New List(Of ImageSaving)
            doc.Save(memStreamDocument, options)
            fileName = "Document.html"

            If Not savingImages Is Nothing AndAlso savingImages.Count > 0 Then
                bd.DocumentImages = New List(Of Actions.BinaryDocument)
                For Each img As ImageSaving In savingImages
                    Dim bdoc As New Actions.BinaryDocument
                    bdoc.Data = img.memStream.ToArray
                    bdoc.FileName = img.FileName

                    img.memStream.Close()
                    img.memStream.Dispose()
                    img.memStream = Nothing

                    bd.DocumentImages.Add(bdoc)
                Next

                savingImages.Clear()
            End If
            savingImages = Nothing
        ElseIf Format = Actions.Enums.DocumentFormat.pdf Then
            ' Save to doc to memStream
            doc.Save(memStreamDocument, Aspose.Words.SaveFormat.Pdf)
            fileName = "Document.pdf"
        End If

        bd.Data = memStreamDocument.ToArray
        bd.Format = Format
        bd.FileName = fileName

        memStreamDocument.Close()
        memStreamDocument.Dispose()
        memStreamDocument = Nothing

        Return bd
    End Function

    ''' <summary>
    ''' Gives Aspose a memory stream for each image and keeps it open after writing, so
    ''' Document2BytesFormat can read and then close it. savingImages must already exist.
    ''' </summary>
    Private Sub OnImageSaving(e As Aspose.Words.Saving.ImageSavingArgs) Implements Aspose.Words.Saving.IImageSavingCallback.ImageSaving
        Dim img As New ImageSaving With {.memStream = New IO.MemoryStream, .FileName = e.ImageFileName}
        e.ImageStream = img.memStream
        e.KeepImageStreamOpen = True
        savingImages.Add(img)
    End Sub
    ''' <summary>
    ''' Only holds a list during an HTML save in Document2BytesFormat.
    ''' </summary>
    Private savingImages As List(Of ImageSaving)

    ''' <summary>
    ''' Wraps the single document in a list so that its MergedAttachments are appended during
    ''' conversion as well.
    ''' </summary>
    Public Function ConvertDocumentTo(ByVal Format As Actions.Enums.DocumentFormat, ByRef Document As RalnoNo.Actions.BinaryDocument) As RalnoNo.Actions.BinaryDocument Implements Actions.IMerge.ConvertDocumentTo
        Dim docs As New List(Of Actions.BinaryDocument)
        docs.Add(Document)
        Return ConvertDocumentsTo(Format, docs)
    End Function

    ''' <summary>
    ''' Uses the selected output format and returns Nothing when none is set. Definition must have
    ''' been set by Generate.
    ''' </summary>
    Public Function ConvertDocumentTo(ByRef Document As RalnoNo.Actions.BinaryDocument) As RalnoNo.Actions.BinaryDocument Implements Actions.IMerge.ConvertDocumentTo
        If Definition.SelectedOutputFormat Is Nothing Then Return Nothing
        Return ConvertDocumentTo(Definition.SelectedOutputFormat.Format, Document)
    End Function

    ''' <summary>
    ''' Pairs an image stream with the file name Aspose chose for that image.
    ''' </summary>
    Private Class ImageSaving
        Public Property memStream As IO.MemoryStream
        Public Property FileName As String
    End Class

    ''' <summary>
    ''' Expects at least one document. Documents are appended in order, each followed by its
    ''' MergedAttachments, and every appended part starts a new page. Macros are removed from the
    ''' first document only. The result is saved in the requested format and takes ID, HID, subject,
    ''' file name and extension from the first document.
    ''' </summary>
    Public Function ConvertDocumentsTo(ByVal Format As Actions.Enums.DocumentFormat, ByRef Documents As List(Of RalnoNo.Actions.BinaryDocument)) As RalnoNo.Actions.BinaryDocument Implements Actions.IMerge.ConvertDocumentsTo
        Dim asposeDoc As Aspose.Words.Document = Nothing
        ' Merge all binary documents into 1 new document
        For Each bdocSource As Actions.BinaryDocument In Documents
            If asposeDoc Is Nothing Then
                Dim avirs As Actions.BinaryDocument = bdocSource
                Dim bs() As Byte = avirs.Data
                asposeDoc = GetASPoseDocument(bs)
                avirs.Data = bs
                ' Removing macros
                If asposeDoc.HasMacros Then asposeDoc.RemoveMacros()
            Else
                ' Before each append, only the first section's start is set.
                asposeDoc.FirstSection.PageSetup.SectionStart = SectionStart.NewPage
                Dim availBs() As Byte = bdocSource.Data
                asposeDoc.AppendDocument(GetASPoseDocument(availBs), ImportFormatMode.KeepSourceFormatting)
                bdocSource.Data = availBs
            End If
            For Each att As Actions.BinaryDocument In bdocSource.MergedAttachments
                asposeDoc.FirstSection.PageSetup.SectionStart = SectionStart.NewPage
                Dim availMd() As Byte = att.Data
                asposeDoc.AppendDocument(GetASPoseDocument(availMd), ImportFormatMode.KeepSourceFormatting)
                att.Data = availMd
            Next
        Next
        asposeDoc.UpdateWordCount()
        Dim mergedDoc As RalnoNo.Actions.BinaryDocument = Document2BytesFormat(Format, asposeDoc)
        With Documents(0)
            mergedDoc.ID = .ID
            mergedDoc.HID = .HID
            mergedDoc.Subject = .Subject
            mergedDoc.FileName = .FileName
            mergedDoc.Extension = .Extension
            mergedDoc.Format = Format
        End With

        Return mergedDoc
    End Function

    Public Function ConvertDocumentsTo(ByRef Documents As List(Of RalnoNo.Actions.BinaryDocument)) As RalnoNo.Actions.BinaryDocument Implements Actions.IMerge.ConvertDocumentsTo
        Return ConvertDocumentsTo(Definition.SelectedOutputFormat.Format, Documents)
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list when nothing is configured or Configuration has
    ''' not been set by Generate.
    ''' </summary>
    Public ReadOnly Property FixedFileAttachments As List(Of Actions.BinaryDocument) Implements Actions.IMerge.FixedFileAttachments
        Get
            ' Fixed file attachmenets: Attachments which has to be merged into the generated document
            If Me.Configuration Is Nothing OrElse Me.Configuration.FixedFileAttachments Is Nothing OrElse Me.Configuration.FixedFileAttachments.Count = 0 Then Return Nothing
            Return Me.Configuration.FixedFileAttachments
        End Get
    End Property

    ''' <summary>
    ''' Merge callback for fields named Document:... It loads the field's bytes as a Word document
    ''' and merges it with the current record; a list field merges it with only the list row being
    ''' processed. The merged body is then inserted after the field's paragraph.
    ''' </summary>
    Private Class InsertDocumentAtMailMergeBlobHandler
        Implements Aspose.Words.MailMerging.IFieldMergingCallback

        Private ds As DataSet = Nothing
        Private caller As DocumentGenerator

        Public Sub New(ByRef data As DataSet, ByRef DocGen As DocumentGenerator)
            ds = data
            caller = DocGen
        End Sub

        ''' <summary>
        ''' Fields without the prefix are left to the normal merge.
        ''' </summary>
        Private Sub FieldMerging(e As Aspose.Words.MailMerging.FieldMergingArgs) Implements Aspose.Words.MailMerging.IFieldMergingCallback.FieldMerging
            If e.DocumentFieldName.ToLower.StartsWith("document:") Then
                Try
                    ' A null value produces no text and no inserted document.
                    If e.FieldValue Is Nothing OrElse IsDBNull(e.FieldValue) Then
                        e.Text = Nothing
                        Exit Sub
                    End If

                    Dim mem As New IO.MemoryStream(CType(e.FieldValue, Byte()))
                    Dim subDocument As New Aspose.Words.Document(mem)

                    ' Fields in the Main region merge the sub-document with the whole current
                    ' record set.
                    If e.TableName = "Main" Then
                        caller.PerformMerge_Perform(subDocument, e.TableName)
                    Else
                        ' Merge the sub document with the current record of the list only
                        Dim subData As DataSet = caller.CurrentDataSetInMerge.Clone
                        ' The clone copies structure only. Rows of every table are copied, and the
                        ' list table is then reduced to the row at e.RecordIndex, so the
                        ' sub-document sees just that list row. If the list table is missing, the
                        ' sub-document is merged with an empty data set.
                        If caller.CurrentDataSetInMerge.Tables.Contains(e.TableName) Then
                            For Each tbl As DataTable In subData.Tables
                                For Each rw As DataRow In caller.CurrentDataSetInMerge.Tables(tbl.TableName).Rows
                                    tbl.ImportRow(rw)
                                Next
                            Next
                            subData.Tables(e.TableName).Rows.Clear()
                            Dim sourceRows As DataRowCollection = caller.CurrentDataSetInMerge.Tables(e.TableName).Rows
                            subData.Tables(e.TableName).ImportRow(sourceRows(e.RecordIndex))
                        End If
                        caller.PerformMerge_Perform(subDocument, e.TableName, subData)
                    End If

                    ' Positions at the merge field, inserts the sub-document after the current
                    ' paragraph, and removes that paragraph if it is left empty.
                    Dim builder As New Aspose.Words.DocumentBuilder(e.Document)
                    builder.MoveToMergeField(e.DocumentFieldName)
                    InsertDocument(builder.CurrentParagraph, subDocument)
                    If Not builder.CurrentParagraph.HasChildNodes Then
                        builder.CurrentParagraph.Remove()
                    End If
                    e.Text = Nothing
                Catch ex As Exception
                    ' Any failure, such as unreadable bytes or a merge error, puts an error text
                    ' in place of the field instead of stopping the whole merge.
                    e.Text = "Error! Insert Document is not a valid Word document!"
                End Try
            End If
        End Sub

        Private Sub ImageFieldMerging(args As Aspose.Words.MailMerging.ImageFieldMergingArgs) Implements Aspose.Words.MailMerging.IFieldMergingCallback.ImageFieldMerging
        End Sub

        ''' <summary>
        ''' Imports each body node of every section of the source, keeping source formatting, after
        ''' the given paragraph or table. Empty end-of-section paragraphs are skipped.
        ''' </summary>
        Private Shared Sub InsertDocument(ByVal insertAfterNode As Aspose.Words.Node, ByVal srcDoc As Aspose.Words.Document)
            If Not insertAfterNode.NodeType.Equals(Aspose.Words.NodeType.Paragraph) And Not insertAfterNode.NodeType.Equals(Aspose.Words.NodeType.Table) Then
                Throw New ArgumentException("The destination node should be either a paragraph or table.")
            End If

            Dim dstStory As Aspose.Words.CompositeNode = insertAfterNode.ParentNode
            Dim importer As New Aspose.Words.NodeImporter(srcDoc, insertAfterNode.Document, ImportFormatMode.KeepSourceFormatting)

            For Each srcSection As Aspose.Words.Section In srcDoc.Sections
                For Each srcNode As Aspose.Words.Node In srcSection.Body
                    If srcNode.NodeType.Equals(Aspose.Words.NodeType.Paragraph) Then
                        Dim para As Aspose.Words.Paragraph = CType(srcNode, Aspose.Words.Paragraph)
                        If para.IsEndOfSection AndAlso Not para.HasChildNodes Then Continue For
                    End If

                    Dim newNode As Aspose.Words.Node = importer.ImportNode(srcNode, True)
                    dstStory.InsertAfter(newNode, insertAfterNode)
                    ' Moving the anchor to the node just inserted keeps the nodes in source order;
                    ' inserting each one after the same node would reverse them.
                    insertAfterNode = newNode
                Next
            Next
        End Sub
    End Class

End Class
