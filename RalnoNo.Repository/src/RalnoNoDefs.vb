' Business rules for a merge definition record in RalnoNoDefs, read through the base class indexer
' Me(...) together with its shared conn and env. PerformValidate sends each changed property to
' its own check; those checks only add messages with AddError and return a flag. PerformProcess
' runs after a save. For a new record it creates the default output format and the employee and
' manager variables, and for every save it brings the RalnoNoDefColumns rows in line with the
' parsed SQL query. On a copy it then clones the definition and its child tables under CopyToID.
' PerformDelete removes the child rows before the rows they point to, then the definition itself,
' all in one transaction.
Imports Exact.Common
Imports Exact.Data
Imports Exact.Repository
Imports GarlaTor.General
Imports GarlaTor.General.Enums
Imports RalnoNo.General
Imports RalnoNo.General.Enums
Imports System.Data.OleDb
Imports Exact.Data.Oracle
Imports Exact.Data.SQLServer
Imports RalnoNo.Repository.DataHelper
Imports System.Text
Imports System.Text.RegularExpressions
Imports Exact.Core
Imports RalnoNo.Merge
Imports RalnoNo.Actions

''' <summary>
''' Specialises RalnoNoErcBase for the RalnoNoDefs table, and overrides its default, validate,
''' process and delete hooks.
''' </summary>
Public Class RalnoNoDefs
    Inherits RalnoNoErcBase

    ''' <summary>
    ''' Supplies no default for any property, so every property starts with whatever the base class
    ''' or the caller assigns.
    ''' </summary>
    Public Overrides Function PerformDefault(PropName As String) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Picks a check by property name, and returns True for names it does not handle. Several
    ''' checks are skipped when the flag ValidateQueryOnly is set. In that mode only the query, the
    ''' connection and the background-job flag are checked.
    ''' </summary>
    Public Overrides Function PerformValidate(PropName As String) As Boolean
        If PropName = "SQLQuerySelect" Then
            ' The query is parsed only when IgnoreSQLValidationErrors is present and False. If the
            ' flag is unset (Nothing) or True, the query passes unchecked.
            If Me("IgnoreSQLValidationErrors") IsNot Nothing AndAlso Not Me("IgnoreSQLValidationErrors") Then
                Return ValidateSQLQuery(PropName)
            End If
        ElseIf PropName = "Status" Then
            ' ValidateQueryOnly is evaluated as a Boolean. An unset value converts to False, so
            ' the status check then runs.
            If Me("ValidateQueryOnly") Then
                Return True
            End If
            Return ValidateStatus(PropName)
        ElseIf PropName = "TemplateDocumentID" Then
            If Me("ValidateQueryOnly") Then
                Return True
            End If
            Return ValidateTemplateDocument(PropName)
        ElseIf PropName = "RunInBackgroundJob" Then
            ' The background-job rules only apply when the flag is switched on. Turning it off
            ' always validates.
            If Me(PropName) Then
                Return ValidateRunInBackground(PropName)
            End If
        ElseIf PropName = "Connection" Then
            Return ValidateConnection(PropName)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fails with a mandatory message when the connection name is empty or whitespace. Otherwise it
    ''' asks ConnectionStringHelper whether that name is known in the current environment.
    ''' </summary>
    Private Function ValidateConnection(PropName As String) As Boolean
        If String.IsNullOrWhiteSpace(Me(PropName)) Then
            AddError(PropName, Term.ConstructTerm(1795, "Mandatory", 27055, ":Connection"))
            Return False
        Else
            Try
                Dim connstrHelper As New ConnectionStringHelper
                ' An unknown name gets an "Invalid" message. A known name passes.
                If Not connstrHelper.ConnectionNameExists(env, Me(PropName)) Then
                    AddError(PropName, Term.ConstructTerm(20006, "Invalid", 27055, ":Connection"))
                    Return False
                Else
                    Return True
                End If
            Catch e As Exception
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Runs the four query parts (select, from, where and order by) through SQLParserHelpers on the
    ''' definition's own connection. Each parser exception type is turned into a readable message on
    ''' SQLQuerySelect. Nothing is written to the database here. ParseColumnInformation does the
    ''' writing after the save.
    ''' </summary>
    Private Function ValidateSQLQuery(PropName As String) As Boolean

        Dim parser As New SQLParserHelpers(env, Me("Connection"))


        Try

            ' The schema is checked against the database unless the status is "R" or "T", or the
            ' caller only wants the query text checked. For example, with Status "T" the parser
            ' still checks syntax and aliases but not the schema.
            Dim validateSchema As Boolean = True
            If Me("Status") IsNot Nothing Then
                If Me("Status") = "R" OrElse Me("Status") = "T" Then
                    validateSchema = False
                End If
            End If
            If Me("ValidateQueryOnly") Then
                validateSchema = False
            End If

            ' The definition ID is passed here, while ParseColumnInformation passes Nothing. The
            ' return value is ignored because only the exceptions matter for validation.
            parser.ValidateAndParseSQLToColumns(validateSchema, Me("SQLQuerySelect"), Me("SQLQueryFrom"), Me("SQLQueryWhere"), Me("SQLQueryOrderBy"), Me("ID"), False)

        Catch e As SQLParserHelpers.SQLKeywordNotSupportedException
            ' Visual Basic tries the Catch clauses from top to bottom. That is why each specific
            ' parser exception comes before the general Exception handler at the end.
            AddError(PropName, Term.String(421284, "The SQL Query contains not-supported operators (eg. UNION)."))
            Return False
        Catch e As SQLParserHelpers.MultipleStatementsException
            AddError(PropName, Term.String(421182, "The SQL Query contains multiple statements, which is not supported."))
            Return False
        Catch e As SQLParserHelpers.NotSupportedSQLStatementsException
            AddError(PropName, Term.String(421183, "The SQL Query contains not-supported statements (eg. Delete)."))
            Return False
        Catch e As SQLParserHelpers.MissingSQLQueryException
            AddError(PropName, Term.ConstructTerm(1795, "Mandatory", 13207, ":Query"))
            Return False
        Catch e As SQLParserHelpers.QueryCouldNotBeSplitIntoLinesException
            AddError(PropName, Term.String(421044, "Query could not be split into separate lines."))
            Return False
        Catch e As SQLParserHelpers.SQLInlineCommentNotSupportedException
            AddError(PropName, Term.String(421283, "SQL line comment (--) not supported in the from, where and order by clauses."))
            Return False
        Catch e As SQLParserHelpers.MissingSQLSchemaException
            AddError(PropName, Term.String(421181, "No schema information could be retreived."))
            Return False
        Catch e As SQLParserHelpers.ValidateSQLQueryExceptions
            ' The parser reports every bad column together. Each problem becomes one line, and all
            ' of them are shown in a single error. For example, a missing alias in column 2 and a
            ' 130-character alias in column 4 give two lines in the same message.
            Dim sb As New StringBuilder()
            For Each vqExc As SQLParserHelpers.ValidateSQLQueryException In e.Errors
                Select Case vqExc.Type
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasAlreadyInUse
                        sb.AppendLine(String.Format(Term.String(421017, "- Column {0}: alias {1} already in use."), vqExc.ColumnNr, vqExc.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasColumnNameCouldNotBeDetermined
                        sb.AppendLine(String.Format(Term.String(421064, "- Column {0}: Original column name (for use in WHERE-clause) could not be determinded."), vqExc.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasMissing
                        sb.AppendLine(String.Format(Term.String(421016, "- Column {0}: alias is missing"), vqExc.ColumnNr))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasMustStartWithALetter
                        sb.AppendLine(String.Format(Term.String(421069, "- Column {0}: Alias must start with a letter."), vqExc.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasTooLong
                        sb.AppendLine(String.Format(Term.String(421021, "- Column {0}: too long, maximum length is 128 characters."), vqExc.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasWithEnterNotSupported
                        sb.AppendLine(String.Format(Term.String(421070, "- Column {0}: - Column {0}: Alias with an 'enter' is not supported."), vqExc.ColumnNr))
                End Select
            Next
            AddError(PropName, sb.ToString())
            Return False
        Catch e As Exception
            AddError(PropName, e.Message)
            Return False
        End Try
        Return True

    End Function


    ''' <summary>
    ''' Blocks a status change when the definition is incomplete. The checks are needed for every
    ''' status except "A" and "D". All missing parts are gathered first, so the user gets them in
    ''' one message rather than one per save.
    ''' </summary>
    Private Function ValidateStatus(PropName As String) As Object
        Dim sb As New StringBuilder
        If Me("ID") Is Nothing Then
            Return False 'Otherwise delete is not possible
        ElseIf Me("Status") = "D" Then
            Return True
        End If
        ' Status "D" has already returned, so in practice only "A" skips the completeness checks.
        If Me("Status") <> "A" AndAlso Me("Status") <> "D" Then

            ' At least one column row and at least one output format row must exist for this
            ' definition. For example, 0 columns and 2 formats adds only the "Definition: Columns"
            ' line.
            Dim ColumnCount As Integer = SingleValue("RalnoNoDefColumns", "DefID", Me("ID"), "count(*)")
            Dim FormatCount As Integer = SingleValue("RalnoNoDefFormats", "DefID", Me("ID"), "count(*)")
            If ColumnCount < 1 Then
                sb.AppendLine(Term.ConstructTerm(20005, "Missing", 421022, "-Definition: Columns"))
            End If
            If FormatCount < 1 Then
                sb.AppendLine(Term.ConstructTerm(20005, "Missing", 421012, "-Output format"))
            End If

            ' The list query only runs when at least one list exists, so ListArray holds rows
            ' before UBound is taken. Each row is (ID, Name).
            If RecordExists("RalnoNoDefLists", "DefID", Me("ID")) Then
                Dim ListBuilder As New QueryBuilder(conn)
                ListBuilder.Select = "ID, Name"
                ListBuilder.From = "RalnoNoDefLists"
                ListBuilder.AppendWhereParameter("DefID", 1)
                Dim ListArray As Object = conn.Query(ListBuilder, Me("ID"))
                ' Every list needs at least one list column. Each list without columns adds a line
                ' naming that list.
                For i As Integer = 0 To UBound(ListArray)
                    If Not RecordExists("RalnoNoDefListColumns", "ListID", ListArray(i, 0)) Then
                        sb.AppendLine(Term.ConstructTerm(20005, "Missing", 0, String.Format(Term.String(421083, "- List {0}: Column(s)"), ListArray(i, 1))))
                    End If
                Next
            End If

        End If
        ' When nothing was collected, the status change is accepted.
        If sb.Length > 0 Then
            AddError(PropName, Term.String(421030, "Can't change the status because:") & vbCrLf & sb.ToString())
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' An empty template is allowed unless the status is "R" or "T", which require one. A template
    ''' that is set must have a valid attachment of the kind "M", whatever the status.
    ''' </summary>
    Private Function ValidateTemplateDocument(PropName As String) As Object
        If Me("TemplateDocumentID") Is Nothing Then
            If Me("Status") = "R" OrElse Me("Status") = "T" Then
                AddError(PropName, Term.ConstructTerm(1795, "Mandatory", 9844, ":Template"))
                Return False
            Else
                Return True
            End If
        End If
        ' DocumentAttachmentHelpers decides what counts as valid. The message tells the user to
        ' attach a .docx or .docm file.
        If Not DocumentAttachmentHelpers.HasValidAttachment(conn, env, Me("TemplateDocumentID"), "M") Then
            AddError(PropName, Term.ConstructTerm(1795, "Mandatory", 421047, ":Template attachment") & " (.docx, .docm)")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks two separate rules. Both are evaluated even if the first fails, so the user can get
    ''' both messages at once. The result is True only when no message was added.
    ''' </summary>
    Private Function ValidateRunInBackground(PropName As String) As Boolean
        Dim valid As Boolean = True
        If Me("TemplateDocumentID") Is Nothing Then
            AddError(PropName, Term.ConstructTerm(421253, "Run in background job", 421254, ":Template document not present"))
            valid = False
        Else
            Dim qb As New QueryBuilder(conn)
            qb.AppendSelect("count(*)")
            qb.AppendFrom("Attachments")
            qb.AppendWhereParameter("Entity", 1)
            ' Counts only the attachments on the template document whose file extension is in the
            ' supported list from GetSupportedTemplateFileExtensions.
            qb.AppendWhere("AttachmentFileExtension", Operators.inRange, GetSupportedTemplateFileExtensions())
            Dim attachmentCount = conn.Query(qb, Me("TemplateDocumentID"), EDLQueryOptions.uniValue)
            ' Exactly one matching attachment is needed. No result, 0 attachments or 2 attachments
            ' all fail with the same message.
            If attachmentCount Is Nothing OrElse attachmentCount <> 1 Then
                AddError(PropName, Term.ConstructTerm(421253, "Run in background job", 421255, ":Template document may only contain 1 attachment"))
                valid = False
            End If
        End If
        ' Except for status "D", the default output format must save its generated document. A
        ' missing default format gives Nothing, and that fails too.
        If Me("Status") <> "D" Then
            Dim qb As New QueryBuilder(conn)
            qb.AppendSelect("SaveDocument")
            qb.AppendFrom("RalnoNoDefFormats")
            qb.AppendWhere("IsDefault", 1)
            qb.AppendWhereParameter("DefID", 1)
            Dim doc = conn.Query(qb, Me("ID"), EDLQueryOptions.uniValue)
            If doc Is Nothing OrElse doc = 0 Then
                AddError(PropName, Term.ConstructTerm(421253, "Run in background job", 421258, ": Generated document is not being saved"))
                valid = False
            End If
        End If
        Return valid
    End Function

    ''' <summary>
    ''' Runs after a save. It does nothing without an ID, because every child row is keyed on
    ''' Me("ID"). The order matters. A new record gets its format and variables first, then column
    ''' parsing runs on every save, and a copy is cloned only after the source columns match its
    ''' query.
    ''' </summary>
    Public Overrides Sub PerformProcess(EditMode As EREditMode)
        If Me("ID") IsNot Nothing Then
            ' Only a brand-new definition gets the default output format and the employee and
            ' manager variable rows.
            If EditMode = EREditMode.emNew Then
                CreateOutputFormat()
                CreateEnvVars()
            End If
            ' Runs for new, copied and edited records alike. Query errors are thrown as exceptions
            ' here, instead of being added as validation messages.
            ParseColumnInformation()
            If EditMode = EREditMode.emCopy Then
                CopyDefinition()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes sure a new definition has one output format. It adds format "0", marked as the
    ''' default, that does not save the generated document. Nothing is added when any format row
    ''' already exists for this definition.
    ''' </summary>
    Private Sub CreateOutputFormat()

        If Not RecordExists("RalnoNoDefFormats", "DefID", Me("ID")) Then
            Dim EasyWMDefFormats As New BusinessComponent(env, "RalnoNoDefFormats")
            EasyWMDefFormats.AddNew()
            EasyWMDefFormats.Prop("DefID").Value = Me("ID")
            EasyWMDefFormats.Prop("Format").Value = "0"
            EasyWMDefFormats.Prop("SaveDocument").Value = False
            EasyWMDefFormats.Prop("IsDefault").Value = True
            EasyWMDefFormats.Update(False)
        End If

    End Sub

    ''' <summary>
    ''' Seeds the RalnoNoDefEnvVars rows for a new definition. There are 45 rows at level "E"
    ''' followed by the same 45 fields at level "M" with "_man_" in the column name, 90 rows in
    ''' total. One business component is reused for every row.
    ''' </summary>
    Private Sub CreateEnvVars()
        Dim EasyWMDefEnvVars As New BusinessComponent(env, "RalnoNoDefEnvVars")
        ' At level "E", eight fields start in use: the ID, the full, first, middle and last names,
        ' the initials, the e-mail and the signature. Every other row, and every "M" row, starts
        ' with InUse False.
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_res_id", "ID", "0", True)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_usr_id", "User name", "8928", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_fullname", "Full name", "23700", True)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_initials", "Initials", "1337", True)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_firstname", "First name", "1673", True)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_middlename", "Middle name", "30003", True)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_lastname", "Last name", "207", True)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_email", "E-mail", "5804", True)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_phone", "Phone", "31218", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_pred_description", "Salutation", "35268", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_job_description", "Job description", "2541", False)
        ' The signature column name carries an "Image:" prefix, unlike the other variables.
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "Image:env_hr_signature", "Signature", "5395", True)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield1", "TextField1", "421229", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield2", "TextField2", "421230", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield3", "TextField3", "421231", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield4", "TextField4", "421232", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield5", "TextField5", "421233", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield6", "DateField1", "421234", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield7", "DateField2", "421235", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield8", "DateField3", "421236", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield9", "DateField4", "421237", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield10", "DateField5", "421238", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield11", "NumberField1", "421239", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield12", "NumberField2", "421240", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield13", "NumberField3", "421241", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield14", "NumberField4", "421242", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield15", "NumberField5", "421243", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield16", "YesNoField1", "421244", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield17", "YesNoField2", "421245", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield18", "YesNoField3", "421246", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield19", "YesNoField4", "421247", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_freefield20", "YesNoField5", "421248", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_costcentre_code", "Cost centre code", "3367", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_costcentre", "Cost centre", "8494", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_costunit_code", "Cost unit code", "3468", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_costunit", "Cost unit", "1194", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_jobtitle_code", "Job title code", "2987", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_focus", "Focus", "210", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_physical_location_code", "Physical location code", "421249", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_physical_location", "Physical location", "13249", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_room", "Room", "14561", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_jobgroup_code", "Job group code", "421250", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_jobgroup", "Job group", "29538", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_jobactivity_code", "Job activity code", "421251", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "E", "env_hr_jobactivity", "Job activity", "352", False)

        ' Every manager-level row mirrors an employee row with the same display name and term
        ' number, but all of them start unused.
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_res_id", "ID", "0", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_usr_id", "User name", "8928", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_fullname", "Full name", "23700", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_initials", "Initials", "1337", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_firstname", "First name", "1673", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_middlename", "Middle name", "30003", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_lastname", "Last name", "207", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_email", "E-mail", "5804", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_phone", "Phone", "31218", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_pred_description", "Salutation", "35268", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_job_description", "Job description", "2541", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "Image:env_hr_man_signature", "Signature", "5395", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield1", "TextField1", "421229", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield2", "TextField2", "421230", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield3", "TextField3", "421231", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield4", "TextField4", "421232", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield5", "TextField5", "421233", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield6", "DateField1", "421234", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield7", "DateField2", "421235", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield8", "DateField3", "421236", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield9", "DateField4", "421237", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield10", "DateField5", "421238", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield11", "NumberField1", "421239", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield12", "NumberField2", "421240", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield13", "NumberField3", "421241", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield14", "NumberField4", "421242", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield15", "NumberField5", "421243", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield16", "YesNoField1", "421244", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield17", "YesNoField2", "421245", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield18", "YesNoField3", "421246", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield19", "YesNoField4", "421247", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_freefield20", "YesNoField5", "421248", False)

        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_costcentre_code", "Cost centre code", "3367", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_costcentre", "Cost centre", "8494", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_costunit_code", "Cost unit code", "3468", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_costunit", "Cost unit", "1194", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_jobtitle_code", "Job title code", "2987", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_focus", "Focus", "210", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_physical_location_code", "Physical location code", "421249", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_physical_location", "Physical location", "13249", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_room", "Room", "14561", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_jobgroup_code", "Job group code", "421250", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_jobgroup", "Job group", "29538", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_jobactivity_code", "Job activity code", "421251", False)
        CreateSingleEnvVar(EasyWMDefEnvVars, "M", "env_hr_man_jobactivity", "Job activity", "352", False)


    End Sub

    ''' <summary>
    ''' Adds and saves one RalnoNoDefEnvVars row for the current definition on the component passed
    ''' in. Each call ends with its own Update, so rows are saved one at a time rather than as a
    ''' batch.
    ''' </summary>
    Private Sub CreateSingleEnvVar(ByRef bc As BusinessComponent, Level As String, ColumnName As String, DisplayName As String, DisplayNameTermID As String, InUse As Boolean)
        With bc
            .AddNew()
            .Prop("DefID").Value = Me("ID")
            .Prop("Level").Value = Level
            .Prop("ColumnName").Value = ColumnName
            .Prop("DisplayName").Value = DisplayName
            .Prop("DisplayNameTermID").Value = DisplayNameTermID
            .Prop("InUse").Value = InUse
            .Update(False)
        End With
    End Sub

    ''' <summary>
    ''' Parses the saved query into columns and stores them in RalnoNoDefColumns. The first save
    ''' inserts every column. Later saves update changed columns, add new ones and remove the ones
    ''' no longer in the query. A query that yields no columns removes all stored column rows
    ''' instead.
    ''' </summary>
    Private Sub ParseColumnInformation()
        Dim columns As Dictionary(Of String, SQLParserHelpers.ColumnInfo) = Nothing
        Dim parser As New SQLParserHelpers(env, Me("Connection"))
        Try
            ' The schema is always validated here and no definition ID is passed, unlike
            ' ValidateSQLQuery, which can skip the schema check.
            columns = parser.ValidateAndParseSQLToColumns(True, Me("SQLQuerySelect"), Me("SQLQueryFrom"), Me("SQLQueryWhere"), Me("SQLQueryOrderBy"), Nothing, False)
            ' With no parsed columns, every stored column is removed. DeleteColumnInformation
            ' throws if one of them is still referenced elsewhere.
            If columns Is Nothing OrElse columns.Count = 0 Then
                DeleteColumnInformation()
                Exit Sub
            End If

        Catch e As SQLParserHelpers.SQLKeywordNotSupportedException
            ' Parser errors are thrown again as plain exceptions, with the same texts the
            ' validation shows, so the save fails with a readable message.
            Throw New Exception(Term.String(421284, "The SQL Query contains not-supported operators (eg. UNION)."))

        Catch e As SQLParserHelpers.MultipleStatementsException
            Throw New Exception(Term.String(421182, "The SQL Query contains multiple statements, which is not supported."))

        Catch e As SQLParserHelpers.NotSupportedSQLStatementsException
            Throw New Exception(Term.String(421183, "The SQL Query contains not-supported statements (eg. Delete)."))

        Catch e As SQLParserHelpers.MissingSQLQueryException
            ' A missing query is treated like an empty one: the stored columns are cleared and
            ' nothing is inserted.
            DeleteColumnInformation()
            Exit Sub

        Catch e As SQLParserHelpers.QueryCouldNotBeSplitIntoLinesException
            Throw New Exception(Term.String(421044, "Query could not be split into separate lines."))

        Catch e As SQLParserHelpers.MissingSQLSchemaException
            Throw New Exception(Term.String(421181, "No schema information could be retreived."))

        Catch e As SQLParserHelpers.ValidateSQLQueryExceptions
            ' Builds the same per-column lines as ValidateSQLQuery, then throws them together as
            ' one exception.
            Dim sb As New StringBuilder()
            For Each vqExc As SQLParserHelpers.ValidateSQLQueryException In e.Errors
                Select Case vqExc.Type
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasAlreadyInUse
                        sb.AppendLine(String.Format(Term.String(421017, "- Column {0}: alias {1} already in use."), vqExc.ColumnNr, vqExc.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasColumnNameCouldNotBeDetermined
                        sb.AppendLine(String.Format(Term.String(421064, "- Column {0}: Original column name (for use in WHERE-clause) could not be determinded."), vqExc.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasMissing
                        sb.AppendLine(String.Format(Term.String(421016, "- Column {0}: alias is missing"), vqExc.ColumnNr))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasMustStartWithALetter
                        sb.AppendLine(String.Format(Term.String(421069, "- Column {0}: Alias must start with a letter."), vqExc.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasTooLong
                        sb.AppendLine(String.Format(Term.String(421021, "- Column {0}: too long, maximum length is 128 characters."), vqExc.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasWithEnterNotSupported
                        sb.AppendLine(String.Format(Term.String(421070, "- Column {0}: - Column {0}: Alias with an 'enter' is not supported."), vqExc.ColumnNr))
                End Select
            Next
            Throw New Exception(sb.ToString())
        Catch ex As Exception
            Throw
        End Try

        ' The column changes are committed or rolled back together as one unit.
        Dim Transaction As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
        Try
            ' Existing rows trigger the update path, which compares and prunes. With no rows yet,
            ' every column is simply inserted.
            If RecordExists("RalnoNoDefColumns", "DefID", Me("ID")) Then
                UpdateColumnInformation(columns)
            Else
                InsertColumnInformation(columns)
            End If
            Transaction.Commit()

        Catch ex As EDLException
            Transaction.Rollback()
            Throw

        Catch ex As Exception
            Transaction.Rollback()
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Deletes this definition's column rows whose alias is not in AliasNamesToExclude, or every
    ''' column row when no list is given. For example, stored aliases {A, B, C} with the exclusion
    ''' list {A, B} delete only C.
    ''' </summary>
    Private Sub DeleteColumnInformation(Optional ByRef AliasNamesToExclude As Object = Nothing)
        Dim qb As New QueryBuilder(conn)
        With qb
            .Select = "ID, Alias"
            .From = "RalnoNoDefColumns"
            .AppendWhere("DefID", Me("ID"))
            ' The exclusion list is applied as a NOT IN filter on Alias.
            If AliasNamesToExclude IsNot Nothing Then
                .AppendWhere("Alias", Operators.notInRange, AliasNamesToExclude)
            End If
        End With

        Dim Toebedelen As Object
        ' Toebedelen holds one (ID, Alias) row per column that should be removed. The loop only
        ' runs when the query returned rows.
        Toebedelen = conn.Query(qb)
        If Toebedelen IsNot Nothing Then
            Dim RecordID As Object
            For i As Integer = 0 To UBound(Toebedelen)
                RecordID = Toebedelen(i, 0)
                ' If any row is still referenced, the loop stops with a message naming that alias
                ' and where it is used. Rows deleted before it are only undone if the caller rolls
                ' back its transaction.
                Try
                    ' If the column is used somewhere else, you cannot simply delete the column
                    CanDeleteRecord("RalnoNoDefColumns", RecordID)
                    ' Column is not referred to somewhere else
                    DeleteRecords("RalnoNoDefColumns", "ID", "ID", RecordID, "RalnoNoDefColumns")
                Catch ex As Exception
                    ' The column is used somewhere else, delete it from the query is not allowed.
                    Throw New Exception(String.Format(Term.String(421184, "Column '{0}' is in use in '{1}' and cannot be removed from the SQL Query."), Toebedelen(i, 1), ex.Message))
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Brings the stored columns in line with the parsed query in three steps. It writes each new
    ''' or changed alias, deletes aliases that are gone, and then checks that every parsed alias now
    ''' has a row. Rows that are unchanged are not touched, so their formatting and binary settings
    ''' stay as they are.
    ''' </summary>
    Private Sub UpdateColumnInformation(ByRef columns As Dictionary(Of String, SQLParserHelpers.ColumnInfo))

        ' One parameterised insert is prepared once and reused. Its seven positional values are
        ' supplied in the same order in each Exec call.
        Dim qbInsert As New InsertBuilder(conn)
        With qbInsert
            .Table = "RalnoNoDefColumns"

            .AppendParameter("DefID", 1)
            .AppendParameter("Alias", 2)
            .AppendParameter("ColumnName", 3)
            .AppendParameter("DataType", 4)
            .AppendParameter("FormattingOptions", 5)
            .AppendParameter("BinaryType", 6)
            .AppendParameter("BinaryAction", 7)
        End With

        ' Collects every alias in the query. The list later decides which stored rows are kept. It
        ' is never empty here, because ParseColumnInformation returns early when there are no
        ' columns.
        Dim AliasList As New List(Of String)
        For Each column As SQLParserHelpers.ColumnInfo In columns.Values
            AliasList.Add(column.AliasName)
            ' Column name and data type are compared with the stored row that has the same alias.
            ' The row is written when no row has this alias, or when its column name or data type
            ' differs.
            If Not RecordExists("RalnoNoDefColumns", "DefID", Me("ID"), "Alias", column.AliasName) OrElse Not Object.Equals(SingleValue("RalnoNoDefColumns", "DefID", Me("ID"), "Alias", column.AliasName, "ColumnName"), column.ColumnName) OrElse Not Object.Equals(SingleValue("RalnoNoDefColumns", "DefID", Me("ID"), "Alias", column.AliasName, "DataType"), column.DataTypeGroup) Then
                ' An existing row with this alias means the row is updated. No row means a new one
                ' is inserted.
                Dim ID As Object = SingleValue("RalnoNoDefColumns", "DefID", Me("ID"), "Alias", column.AliasName, "ID")
                If ID Is Nothing Then
                    ' A new column gets its default formatting option. Byte[] columns also get
                    ' binary type "P", and the binary action starts empty.
                    conn.Exec(qbInsert, {Me("ID"), column.AliasName, column.ColumnName, column.DataTypeGroup, column.DefaultFormattingOption, If(column.DataTypeGroup = "Byte[]", "P", Nothing), Nothing})
                Else
                    ' Only update values that are in the select statement
                    ' The columns that are no longer in the SQL Query will be deleted

                    Dim expResult As New UpdateBuilder(conn)
                    ' An update overwrites the column name, the data type and the formatting
                    ' option with the parser's defaults. This drops any formatting the user chose
                    ' for that alias.
                    With expResult
                        .Table = "RalnoNoDefColumns"

                        .AppendSetValue("ColumnName", column.ColumnName)
                        .AppendSetValue("DataType", column.DataTypeGroup)
                        .AppendSetValue("FormattingOptions", column.DefaultFormattingOption)
                        ' Byte[] columns are reset to binary type "P". Any other type has its
                        ' binary type cleared. The binary action is cleared in both cases.
                        If column.DataTypeGroup = "Byte[]" Then
                            .AppendSetValue("BinaryType", "P")
                            .AppendSetValue("BinaryAction", Nothing)
                        Else
                            .AppendSetValue("BinaryType", Nothing)
                            .AppendSetValue("BinaryAction", Nothing)
                        End If

                        .AppendWhere("ID", ID)
                    End With
                    conn.Exec(expResult)
                End If


            End If
        Next

        ' In the SQL Query there might be Alias names that needs to be deleted from the table
        DeleteColumnInformation(AliasList.ToArray())

        ' For the other columns, check if they are present in the table, if not throw an error (alias names cannot be changed!)
        For Each column As SQLParserHelpers.ColumnInfo In columns.Values
            ' Every alias in the query must now have a row. If one does not, an exception is
            ' thrown, and the caller's transaction rolls back all column changes.
            If Not RecordExists("RalnoNoDefColumns", "DefID", Me("ID"), "Alias", column.AliasName) Then
                Throw New Exception("Missing column in de DefColumns table: " & column.AliasName)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Used when the definition has no column rows yet. It inserts one row per parsed column, in
    ''' dictionary order, with the same values that UpdateColumnInformation uses for a new alias.
    ''' </summary>
    Private Sub InsertColumnInformation(ByRef columns As Dictionary(Of String, SQLParserHelpers.ColumnInfo))
        Dim qbInsert As New InsertBuilder(conn)
        With qbInsert
            .Table = "RalnoNoDefColumns"

            .AppendParameter("DefID", 1)
            .AppendParameter("Alias", 2)
            .AppendParameter("ColumnName", 3)
            .AppendParameter("DataType", 4)
            .AppendParameter("FormattingOptions", 5)
            .AppendParameter("BinaryType", 6)
            .AppendParameter("BinaryAction", 7)
        End With

        For Each column As SQLParserHelpers.ColumnInfo In columns.Values
            conn.Exec(qbInsert, {Me("ID"), column.AliasName, column.ColumnName, column.DataTypeGroup, column.DefaultFormattingOption, If(column.DataTypeGroup = "Byte[]", "P", Nothing), Nothing})
        Next

    End Sub

    ''' <summary>
    ''' Clones the saved definition into a new RalnoNoDefs record whose ID is CopyToID, then copies
    ''' each child table. Nothing happens if CopyToID is unset, if a definition with that ID already
    ''' exists, or if the source cannot be loaded. Each section rolls back the transaction and
    ''' rethrows on failure. The commit only runs after all sections succeed.
    ''' </summary>
    Private Sub CopyDefinition()

        If Me("CopyToID") IsNot Nothing AndAlso Not RecordExists("RalnoNoDefs", "ID", Me("CopyToID")) Then
            Dim docFunctionsInc As New Exact.Documents.Common.DocFunctionsInc(env)
            ' The last argument depends on whether the environment uses the standard document
            ' structure. The same flag later decides whether owner fields are copied.
            Dim Definition As Definition = DefinitionHelpers.GetDefinition(Me("ID"), conn, False, False, Not docFunctionsInc.StandardDocStructure)
            If Definition IsNot Nothing Then
                Dim Transaction As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)

                Try

                    ' Finds a title that is not in use yet. For example, if "Invoices (Copy)" and
                    ' "Invoices (Copy 1)" already exist, i goes 0, 1, 2 and the copy is named
                    ' "Invoices (Copy 2)".
                    Dim NewDefinitionTitle As String = ""
                    Dim i As Integer = 0
                    Do
                        If i = 0 Then
                            NewDefinitionTitle = Definition.Title & " (" & Term.String(1435, "Copy") & ")"
                        Else
                            NewDefinitionTitle = Definition.Title & " (" & Term.String(1435, "Copy") & " " & i.ToString & ")"
                        End If
                        i += 1
                    Loop While RecordExists("RalnoNoDefs", "Title", NewDefinitionTitle)

                    Dim EasyWMDefs As New BusinessComponent(env, "RalnoNoDefs")

                    With EasyWMDefs
                        .AddNew()
                        .Prop("ID").Value = Me("CopyToID")
                        .Prop("Title").Value = NewDefinitionTitle
                        .Prop("Description").Value = Definition.Description
                        .Prop("NewPagePerRecord").Value = Definition.NewPagePerRecord
                        .Prop("SQLQuerySelect").Value = Definition.SQLQuery_Select
                        .Prop("SQLQueryFrom").Value = Definition.SQLQuery_From
                        .Prop("SQLQueryWhere").Value = Definition.SQLQuery_Where
                        .Prop("SQLQueryOrderBy").Value = Definition.SQLQuery_OrderBy
                        ' The background-job flag is turned off and attachments are skipped on the
                        ' copy, rather than copied from the source.
                        .Prop("RunInBackgroundJob").Value = False
                        .Prop("SkipAttachments").Value = True
                        .Prop("SkipPreview").Value = Definition.SkipPreview
                        .Prop("Connection").Value = Definition.Connection
                        .Update(False)
                        ' Only columns with a non-default setting are written. The statement only
                        ' updates rows, so it only affects column rows that already exist for
                        ' CopyToID with the same column name and alias.
                        For Each Column As Column In Definition.Columns
                            If Column.FormattingOption <> FormattingOptions.None OrElse Column.FormattingOptionAsString IsNot Nothing OrElse Column.BinaryAction IsNot Nothing OrElse Column.BinaryType IsNot Nothing OrElse Column.PreventDoubleSpacing Then

                                Dim FormattingOptionsQuery As New UpdateBuilder(conn)
                                With FormattingOptionsQuery
                                    .Table = "RalnoNoDefColumns"
                                    If Column.FormattingOption <> FormattingOptions.None Then
                                        ' The integer option becomes the stored code through
                                        ' ReturnFormattingOption. An empty result means the
                                        ' formatting column is not set.
                                        Dim FormattingOptionString As String = ReturnFormattingOption(Column.FormattingOption)
                                        If Not String.IsNullOrEmpty(FormattingOptionString) Then
                                            .AppendSetValue("FormattingOptions", FormattingOptionString)
                                        End If
                                    End If
                                    If Column.BinaryType IsNot Nothing Then
                                        .AppendSetValue("BinaryType", Column.BinaryType)
                                    End If
                                    If Column.BinaryAction IsNot Nothing Then
                                        .AppendSetValue("BinaryAction", Column.BinaryAction)
                                    End If
                                    If Column.PreventDoubleSpacing Then
                                        .AppendSetValue("PreventDoubleSpacing", 1)
                                    End If
                                    ' IntegerType is only written when one of the conditions above
                                    ' already caused this update, and only when it differs from
                                    ' "V".
                                    If Column.IntegerType <> "V" Then
                                        .AppendSetValue("IntegerType", Column.IntegerType)
                                    End If
                                    ' The rows are matched on the copy's ID, then
                                    ' OriginalColumnName as ColumnName, then the column's
                                    ' ColumnName as Alias, in the order of the values passed
                                    ' below.
                                    .AppendWhereParameter("DefID", 1)
                                    .AppendWhereParameter("ColumnName", 2)
                                    .AppendWhereParameter("Alias", 3)
                                End With
                                conn.Exec(FormattingOptionsQuery, {Me("CopyToID"), Column.OriginalColumnName, Column.ColumnName})
                            End If
                        Next
                    End With
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                ' Each security function and each role ID becomes one row for the copy. Empty or
                ' missing collections add nothing.
                Try
                    If Definition.SecurityFunctions IsNot Nothing AndAlso Definition.SecurityFunctions.Count > 0 Then
                        Dim EasyWMDefSecFuncs As New BusinessComponent(env, "RalnoNoDefSecFuncs")
                        For Each SecFunction As Integer In Definition.SecurityFunctions
                            EasyWMDefSecFuncs.AddNew()
                            With EasyWMDefSecFuncs
                                .Prop("DefID").Value = Me("CopyToID")
                                .Prop("FunctionID").Value = SecFunction
                                .Update(False)
                            End With
                        Next
                    End If
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                Try
                    If Definition.SecurityRoles IsNot Nothing AndAlso Definition.SecurityRoles.Count > 0 Then
                        Dim EasyWMDefSecRoles As New BusinessComponent(env, "RalnoNoDefSecRoles")
                        For Each SecRole As Integer In Definition.SecurityRoles
                            EasyWMDefSecRoles.AddNew()
                            With EasyWMDefSecRoles
                                .Prop("DefID").Value = Me("CopyToID")
                                .Prop("RoleID").Value = SecRole
                                .Update(False)
                            End With
                        Next
                    End If
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                Try
                    If Definition.SelectionFields IsNot Nothing AndAlso Definition.SelectionFields.Count > 0 Then
                        ' Maps each new selection row's ID to the ID of the source field it linked
                        ' to. Links can only be set after every field exists, which is why a
                        ' second pass is needed.
                        Dim OldSelectionIDs_NewLinkToSelectionID As New Dictionary(Of String, String)
                        Dim EasyWMDefSelection As New BusinessComponent(env, "RalnoNoDefSelection")
                        For Each SelectionField As SelectionField In Definition.SelectionFields
                            With EasyWMDefSelection
                                .AddNew()
                                .Prop("DefID").Value = Me("CopyToID")
                                .Prop("Caption").Value = SelectionField.Caption
                                .Prop("CaptionTermID").Value = SelectionField.CaptionID
                                .Prop("ColumnName").Value = SelectionField.ColumnName
                                .Prop("SelectionCriteria").Value = SelectionField.SelectionCriteria
                                .Prop("SelectionValues").Value = SelectionField.SelectionValuesAsString
                                .Prop("Topic").Value = SelectionField.TopicAsDatabaseChar
                                .Prop("Enabled").Value = SelectionField.Enabled
                                .Update(False)
                                'LinkToSelectionID wordt pas toegekend als alle selectionfields zijn toegevoegt
                                If SelectionField.LinkToSelection IsNot Nothing Then
                                    ' The key is the ID of the row just saved for the copy. The
                                    ' value is the source ID of the field it points to.
                                    OldSelectionIDs_NewLinkToSelectionID.Add(.Prop("ID").Value, SelectionField.LinkToSelection.ID)
                                End If
                            End With
                        Next
                        If OldSelectionIDs_NewLinkToSelectionID.Count > 0 Then
                            For Each kvp As KeyValuePair(Of String, String) In OldSelectionIDs_NewLinkToSelectionID
                                ' Finds the source field being linked to, then the copy's
                                ' selection row with the same Topic. For example, if source field
                                ' S2 links to S1 with Topic "X", the copy of S2 gets linked to the
                                ' copy's Topic "X" row.
                                Dim sf As SelectionField = Definition.SelectionFields.Single(Function(x) x.ID = kvp.Value)
                                If sf IsNot Nothing Then
                                    Dim SelectionID As Object = SingleValue("RalnoNoDefSelection", "DefID", Me("CopyToID"), "Topic", sf.Topic, "ID")
                                    If SelectionID IsNot Nothing Then
                                        EasyWMDefSelection.Edit(kvp.Key)
                                        With EasyWMDefSelection
                                            .Prop("LinkToSelectionID").Value = SelectionID
                                            .Update(False)
                                        End With
                                    End If
                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                Try
                    ' A format row with the same format code may already exist for the copy, such
                    ' as the default one CreateOutputFormat adds for a new definition. Such a row
                    ' is edited rather than duplicated.
                    If Definition.OutputFormats IsNot Nothing AndAlso Definition.OutputFormats.Count > 0 Then
                        Dim EasyWMDefFormats As New BusinessComponent(env, "RalnoNoDefFormats")
                        For Each Format As OutputFormat In Definition.OutputFormats
                            With EasyWMDefFormats
                                Dim ID As Object = SingleValue("RalnoNoDefFormats", "DefID", Me("CopyToID"), "Format", Format.FormatDatabaseChar, "ID")
                                If ID Is Nothing Then
                                    .AddNew()
                                Else
                                    .Edit(ID)
                                End If
                                .Prop("DefID").Value = Me("CopyToID")
                                .Prop("Format").Value = Format.FormatDatabaseChar
                                .Prop("IsDefault").Value = Format.IsDefault
                                ' A format without a document is stored with SaveDocument off.
                                ' Otherwise the document name, subject, type, tags, version and
                                ' column links are copied.
                                If Format.Document Is Nothing Then
                                    .Prop("SaveDocument").Value = False
                                Else
                                    .Prop("SaveDocument").Value = True
                                    .Prop("DocumentName").Value = Format.Document.FileName
                                    .Prop("DocumentSubject").Value = Format.Document.Subject
                                    .Prop("DocumentType").Value = Format.Document.DocumentType
                                    If Format.Document.Tags IsNot Nothing AndAlso Format.Document.Tags.Count > 0 Then
                                        ' Tags are stored as one text joined with carriage
                                        ' returns.
                                        .Prop("DocumentTags").Value = String.Join(vbCr, Format.Document.Tags.ToArray())
                                    End If

                                    ' Each column reference is translated from the source's column
                                    ' ID to the copy's column row with the same name and alias.
                                    ' The result is Nothing when no match is found.
                                    .Prop("Associate").Value = GetNewDefColumnID(Format.Document.Column_Associate)
                                    .Prop("Contact").Value = GetNewDefColumnID(Format.Document.Column_ContactID)
                                    .Prop("Assortment").Value = GetNewDefColumnID(Format.Document.Column_Assortment)
                                    .Prop("ItemCode").Value = GetNewDefColumnID(Format.Document.Column_ItemCode)
                                    .Prop("ProjectNr").Value = GetNewDefColumnID(Format.Document.Column_ProjectNr)
                                    .Prop("Resource").Value = GetNewDefColumnID(Format.Document.Column_Resource)
                                    .Prop("Opportunity").Value = GetNewDefColumnID(Format.Document.Column_Opportunity)
                                    .Prop("SecurityLevel").Value = GetNewDefColumnID(Format.Document.Column_SecurityLevel)
                                    .Prop("Version").Value = Format.Document.Version

                                    ' Owner fields are only copied when the environment does not
                                    ' use the standard document structure.
                                    If Not docFunctionsInc.StandardDocStructure Then
                                        .Prop("Owner").Value = Format.Document.Owner
                                        .Prop("OwnerType").Value = Format.Document.OwnerType
                                        .Prop("OwnerTypeValue").Value = Format.Document.OwnerTypeValue
                                    End If
                                End If
                                .Update(False)
                            End With
                        Next
                    End If
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                Try
                    ' Each list is added and its new ID is kept. That ID is then used for its
                    ' column updates and its selection rows.
                    If Definition.Lists IsNot Nothing AndAlso Definition.Lists.Count > 0 Then
                        Dim ListID As Object = Nothing
                        Dim EasyWMDefLists As New BusinessComponent(env, "RalnoNoDefLists")
                        For Each List As Merge.List In Definition.Lists
                            With EasyWMDefLists
                                .AddNew()
                                .Prop("DefID").Value = Me("CopyToID")
                                .Prop("Description").Value = List.Description
                                .Prop("Name").Value = List.Name
                                .Prop("SQLQuerySelect").Value = List.SQLQuery_Select
                                .Prop("SQLQueryFrom").Value = List.SQLQuery_From
                                .Prop("SQLQueryWhere").Value = List.SQLQuery_Where
                                .Prop("SQLQueryOrderBy").Value = List.SQLQuery_OrderBy
                                .Prop("UseNoData").Value = List.UseNoData
                                .Prop("Connection").Value = List.Connection
                                .Update(False)
                                ListID = .Prop("ID").Value
                            End With
                            ' As with the definition columns, only list columns with non-default
                            ' settings are updated, matched by the new list ID, the column name
                            ' and the alias. No list column rows are inserted here.
                            For Each Column As Column In List.Columns
                                If Column.FormattingOption <> FormattingOptions.None OrElse Column.FormattingOptionAsString IsNot Nothing OrElse Column.BinaryAction IsNot Nothing OrElse Column.BinaryType IsNot Nothing OrElse Column.PreventDoubleSpacing Then
                                    Dim FormattingOptionsListColumn As New UpdateBuilder(conn)
                                    With FormattingOptionsListColumn
                                        .Table = "RalnoNoDefListColumns"
                                        If Column.FormattingOption <> FormattingOptions.None Then
                                            Dim FormattingOptionString As String = ReturnFormattingOption(Column.FormattingOption)
                                            If Not String.IsNullOrEmpty(FormattingOptionString) Then
                                                .AppendSetValue("FormattingOptions", FormattingOptionString)
                                            End If
                                        End If
                                        If Column.BinaryType IsNot Nothing Then
                                            .AppendSetValue("BinaryType", Column.BinaryType)
                                        End If
                                        If Column.BinaryAction IsNot Nothing Then
                                            .AppendSetValue("BinaryAction", Column.BinaryAction)
                                        End If
                                        If Column.PreventDoubleSpacing Then
                                            .AppendSetField("PreventDoubleSpacing", 1)
                                        End If
                                        .AppendWhereParameter("ListID", 1)
                                        .AppendWhereParameter("ColumnName", 2)
                                        .AppendWhereParameter("Alias", 3)
                                    End With
                                    conn.Exec(FormattingOptionsListColumn, {ListID, Column.OriginalColumnName, Column.ColumnName})
                                End If
                            Next

                            ' Each list selection links a definition column and a list column.
                            ' Both IDs are translated to the copy's rows.
                            If List.ListSelectionFields IsNot Nothing AndAlso List.ListSelectionFields.Count > 0 Then
                                Dim EasyWMDefListSelectionPBC As New BusinessComponent(env, "RalnoNoDefListSelection")
                                For Each ListSelect As ListSelectionField In List.ListSelectionFields
                                    With EasyWMDefListSelectionPBC
                                        .AddNew()
                                        .Prop("ListID").Value = ListID
                                        .Prop("DefColumnID").Value = GetNewDefColumnID(ListSelect.DefinitionColumn)
                                        .Prop("ListColumnID").Value = GetNewListColumnID(ListSelect.ListColumn.ID, List.ID, ListID)
                                        ' A selection is only saved when both references resolved.
                                        ' Links whose source column has no match in the copy are
                                        ' dropped.
                                        If .Prop("DefColumnID").Value IsNot Nothing AndAlso .Prop("ListColumnID").Value IsNot Nothing Then
                                            .Update(False)
                                        End If
                                    End With
                                Next
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                Try
                    If Definition.Charts IsNot Nothing AndAlso Definition.Charts.Count > 0 Then
                        Dim EasyWMDefCharts As New BusinessComponent(env, "RalnoNoDefCharts")
                        Dim EasyWMDefChartSeries As New BusinessComponent(env, "RalnoNoDefChartSeries")
                        For Each Chart In Definition.Charts
                            ' Charts are linked to the copy's list by the list name. A chart whose
                            ' list name matches no copied list is skipped, together with its
                            ' series.
                            Dim ListID As Object = SingleValue("RalnoNoDefLists", "DefID", Me("CopyToID"), "Name", Chart.ListName, "ID")
                            If ListID IsNot Nothing Then
                                Dim ChartID As Object = Nothing
                                EasyWMDefCharts.AddNew()
                                With EasyWMDefCharts
                                    .Prop("DefID").Value = Me("CopyToID")
                                    .Prop("ListID").Value = ListID
                                    .Prop("Name").Value = Chart.Name
                                    .Prop("Description").Value = Chart.Description
                                    .Prop("ChartType").Value = Chart.ChartType
                                    .Prop("LabelColumn").Value = Chart.LabelColumn
                                    .Prop("ColorColumn").Value = Chart.ColorColumn
                                    .Prop("MaxRows").Value = Chart.MaxRows
                                    .Prop("Title").Value = Chart.Title
                                    .Prop("ShowLegend").Value = Chart.ShowLegend
                                    .Prop("LegendPosition").Value = Chart.LegendPosition
                                    .Prop("ShowDataLabels").Value = Chart.ShowDataLabels
                                    .Prop("DataLabelFormat").Value = Chart.DataLabelFormat
                                    .Prop("CategoryAxisTitle").Value = Chart.CategoryAxisTitle
                                    .Prop("ValueAxisTitle").Value = Chart.ValueAxisTitle
                                    .Prop("Width").Value = Chart.Width
                                    .Prop("Height").Value = Chart.Height
                                    .Update(False)
                                    ChartID = .Prop("ID").Value
                                End With
                                ' Each series is added under the ID the chart row received when it
                                ' was saved.
                                For Each Series In Chart.Series
                                    EasyWMDefChartSeries.AddNew()
                                    With EasyWMDefChartSeries
                                        .Prop("ChartID").Value = ChartID
                                        .Prop("ColumnAlias").Value = Series.ColumnAlias
                                        .Prop("Caption").Value = Series.Caption
                                        .Prop("DisplayOrder").Value = Series.DisplayOrder
                                        .Prop("Color").Value = Series.Color
                                        .Update(False)
                                    End With
                                Next
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                Try
                    If Definition.FixedAttachments IsNot Nothing AndAlso Definition.FixedAttachments.Count > 0 Then
                        Dim EasyWMDefFixedAttachments As New BusinessComponent(env, "RalnoNoDefFixedAttachments")
                        For Each FixedAttachment As FixedAttachment In Definition.FixedAttachments
                            With EasyWMDefFixedAttachments
                                .AddNew()
                                .Prop("DefID").Value = Me("CopyToID")
                                ' The copy refers to the same attachment document ID as the source
                                ' rather than to a new document.
                                .Prop("DocumentID").Value = FixedAttachment.ID
                                .Prop("AttachmentType").Value = FixedAttachment.AttachmentTypeAsString
                                .Prop("AttachmentMergeType").Value = FixedAttachment.AttachmentMergeTypeAsString
                                .Update(False)
                            End With
                        Next
                    End If
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                Try
                    ' Each action is copied with its title, description, moment code, assembly,
                    ' class name and parameters.
                    If Definition.Actions IsNot Nothing AndAlso Definition.Actions.Count > 0 Then
                        Dim EasyWMDefActions As New BusinessComponent(env, "RalnoNoDefActions")
                        For Each Action As Merge.Action In Definition.Actions
                            With EasyWMDefActions
                                .AddNew()
                                .Prop("DefID").Value = Me("CopyToID")
                                .Prop("Title").Value = Action.Title
                                .Prop("Description").Value = Action.Description
                                .Prop("Moment").Value = Action.MomentAsDatabaseChar
                                .Prop("Assembly").Value = Action.Assembly
                                .Prop("ClassName").Value = Action.ClassName
                                .Prop("Params").Value = Action.ParamsAsString
                                .Update(False)
                            End With
                        Next
                    End If
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                Try
                    If Definition.EnvVars IsNot Nothing AndAlso Definition.EnvVars.Count > 0 Then
                        ' Rows in RalnoNoDefEmployeeFields for the copy are deleted first, then
                        ' each source variable is added to RalnoNoDefEnvVars with its level, name,
                        ' display name and in-use flag.
                        DeleteRecord("RalnoNoDefEmployeeFields", "DefID", Me("CopyToID"))
                        Dim EasyWMDefEnvVars As New BusinessComponent(env, "RalnoNoDefEnvVars")
                        For Each EnvVar As Merge.EnvVar In Definition.EnvVars
                            With EasyWMDefEnvVars
                                .AddNew()
                                .Prop("DefID").Value = Me("CopyToID")
                                .Prop("Level").Value = EnvVar.LevelAsDatabaseChar
                                .Prop("ColumnName").Value = EnvVar.ColumnName
                                .Prop("DisplayName").Value = EnvVar.DisplayName
                                .Prop("DisplayNameTermID").Value = EnvVar.DisplayNameTermID
                                .Prop("InUse").Value = EnvVar.InUse
                                .Update(False)
                            End With
                        Next
                    End If
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw
                End Try

                ' Reached only when every section above finished without an exception.
                Transaction.Commit()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turns the integer formatting option into the one-character code stored in FormattingOptions.
    ''' Options 1 to 10 become "0" to "9", and 11 to 15 become "A" to "E". For example, 11 gives "A"
    ''' and 3 gives "2". Any other value, including 0, gives an empty string, which callers treat as
    ''' "do not set".
    ''' </summary>
    Private Function ReturnFormattingOption(OptionInt As Integer) As String
        Dim Option_ As String = ""
        Select Case OptionInt
            Case 1
                Option_ = "0"
            Case 2
                Option_ = "1"
            Case 3
                Option_ = "2"
            Case 4
                Option_ = "3"
            Case 5
                Option_ = "4"
            Case 6
                Option_ = "5"
            Case 7
                Option_ = "6"
            Case 8
                Option_ = "7"
            Case 9
                Option_ = "8"
            Case 10
                Option_ = "9"
            Case 11
                Option_ = "A"
            Case 12
                Option_ = "B"
            Case 13
                Option_ = "C"
            Case 14
                Option_ = "D"
            Case 15
                Option_ = "E"
        End Select
        ReturnFormattingOption = Option_
    End Function

    ''' <summary>
    ''' Finds the copy's column row that matches a source column. It returns Nothing for a missing
    ''' column or when no match exists in either table. The caller stores the result as a column
    ''' reference.
    ''' </summary>
    Private Function GetNewDefColumnID(ByRef column As Merge.Column, Optional DefinitionID As Object = Nothing, Optional CopyToDefinitionID As Object = Nothing) As String
        If column Is Nothing Then
            Return Nothing
        End If
        ' Without explicit IDs, the current record is the source and CopyToID is the target.
        If DefinitionID Is Nothing Then
            DefinitionID = Me("ID")
        End If
        If CopyToDefinitionID Is Nothing Then
            CopyToDefinitionID = Me("CopyToID")
        End If

        Dim qb As New QueryBuilder(conn)
        qb.Top = 1
        qb.Select = "ColumnName, Alias"
        qb.From = "RalnoNoDefColumns"
        qb.AppendWhereParameter("ID", 1)
        qb.AppendWhereParameter("DefID", 2)

        ' Reads the source column's name and alias. The row is restricted to the source
        ' definition, so an ID from another definition gives no match.
        Dim columnData As Object = conn.Query(qb, {column.ID, DefinitionID}, EDLQueryOptions.singleRow)
        If columnData Is Nothing Then
            Return Nothing
        End If

        Dim qb2 As New QueryBuilder(conn)
        qb2.Top = 1
        qb2.Select = "ID"
        qb2.From = "RalnoNoDefColumns"
        qb2.AppendWhereParameter("DefID", 1)
        qb2.AppendWhereParameter("ColumnName", 2)
        qb2.AppendWhereParameter("Alias", 3)

        ' The new ID is the copy's row with the same column name and alias. For example, source
        ' column 17 ("o.Total", "Total") maps to whichever copy row carries that pair.
        Dim newColumnID As Object = conn.Query(qb2, {CopyToDefinitionID, columnData(0), columnData(1)}, EDLQueryOptions.uniValue)
        If newColumnID Is Nothing Then
            Return Nothing
        End If
        Return newColumnID

    End Function

    ''' <summary>
    ''' Does for list columns what GetNewDefColumnID does for definition columns. It reads the name
    ''' and alias from the old list, then finds the row with the same pair in the new list. Nothing
    ''' is returned when the ID is missing or either lookup is empty.
    ''' </summary>
    Private Function GetNewListColumnID(ColumnID As String, OldListID As String, NewListID As String) As String
        If ColumnID Is Nothing Then
            Return Nothing
        End If

        Dim qb As New QueryBuilder(conn)
        qb.Top = 1
        qb.Select = "ColumnName, Alias"
        qb.From = "RalnoNoDefListColumns"
        qb.AppendWhereParameter("ID", 1)
        qb.AppendWhereParameter("ListID", 2)

        ' Limiting the lookup to the old list keeps a column ID from another list from matching.
        Dim columnData As Object = conn.Query(qb, {ColumnID, OldListID}, EDLQueryOptions.singleRow)
        If columnData Is Nothing Then
            Return Nothing
        End If

        Dim qb2 As New QueryBuilder(conn)
        qb2.Top = 1
        qb2.Select = "ID"
        qb2.From = "RalnoNoDefListColumns"
        qb2.AppendWhereParameter("ListID", 1)
        qb2.AppendWhereParameter("ColumnName", 2)
        qb2.AppendWhereParameter("Alias", 3)

        Dim newColumnID As Object = conn.Query(qb2, {NewListID, columnData(0), columnData(1)}, EDLQueryOptions.uniValue)
        If newColumnID Is Nothing Then
            Return Nothing
        End If
        Return newColumnID

    End Function

    ''' <summary>
    ''' Removes a definition and every row that depends on it, inside one transaction. The delete
    ''' order puts rows that hold a reference before the rows they reference. Any failure rolls back
    ''' all of it and rethrows.
    ''' </summary>
    Public Overrides Sub PerformDelete()
        If Me("ID") IsNot Nothing Then

            ' The lookups in this method read with noLock. The deletes after them run in the
            ' transaction created here.
            Dim t As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)

            Try
                Dim qb As New QueryBuilder(conn)
                qb.Select = "ID"
                qb.From = "RalnoNoDefCharts"
                qb.AppendWhereParameter("DefID", 1)
                Dim arr As Object = conn.Query(qb, Me("ID"), EDLQueryOptions.noLock)
                If arr IsNot Nothing Then

                    ' A chart's series are deleted before the chart, and only then are the charts
                    ' of the definition deleted.
                    For i As Integer = 0 To UBound(arr)
                        DeleteRecord("RalnoNoDefChartSeries", "ChartID", arr(i))
                    Next

                    DeleteRecord("RalnoNoDefCharts", "DefID", Me("ID"))

                End If

                Dim qb2 As New QueryBuilder(conn)
                qb2.Select = "ID"
                qb2.From = "RalnoNoDefLists"
                qb2.AppendWhereParameter("DefID", 1)
                Dim arr2 As Object = conn.Query(qb2, Me("ID"), EDLQueryOptions.noLock)
                If arr2 IsNot Nothing Then

                    ' The selections and columns of each list go before the list rows.
                    For i As Integer = 0 To UBound(arr2)
                        DeleteRecord("RalnoNoDefListSelection", "ListID", arr2(i))
                        DeleteRecord("RalnoNoDefListColumns", "ListID", arr2(i))
                    Next

                    DeleteRecord("RalnoNoDefLists", "DefID", Me("ID"))
                End If


                ' Formats and list selections are removed before the definition's columns, because
                ' both can hold column IDs.
                DeleteRecords("RalnoNoDefSecRoles", "ID", "DefID", Me("ID"), "RalnoNoDefSecRoles")
                DeleteRecords("RalnoNoDefSecFuncs", "ID", "DefID", Me("ID"), "RalnoNoDefSecFuncs")
                DeleteRecords("RalnoNoDefFormats", "ID", "DefID", Me("ID"), "RalnoNoDefFormats")
                DeleteRecord("RalnoNoDefEmployeeFields", "DefID", Me("ID"))

                Dim qb3 As New QueryBuilder(conn)
                qb3.Select = "ID"
                qb3.From = "RalnoNoDefSelection"
                qb3.AppendWhereParameter("DefID", 1)
                ' Rows with a LinkToSelectionID sort as 0 and are deleted before unlinked rows,
                ' which sort as 1. A field is removed before the field it points to.
                qb3.AppendOrderBy("case when LinkToSelectionID is null then 1 else 0 end")
                Dim arr3 As Object = conn.Query(qb3, Me("ID"), EDLQueryOptions.noLock)
                If arr3 IsNot Nothing Then
                    For Each recordID In arr3
                        DeleteRecord("RalnoNoDefSelection", "ID", recordID)
                    Next
                End If

                DeleteRecords("RalnoNoGroupDefs", "ID", "DefID", Me("ID"), "RalnoNoGroupDefs")
                DeleteRecords("RalnoNoDefFixedAttachments", "ID", "DefID", Me("ID"), "RalnoNoDefFixedAttachments")
                ' The columns are deleted once every row that refers to them has been removed.
                DeleteRecord("RalnoNoDefColumns", "DefID", Me("ID"))

                ' Finds the integration pages this definition is attached to, with each page's
                ' button type.
                Dim qb4 As New QueryBuilder(conn)
                With qb4
                    .Select = "p.ID, p.ButtonType"
                    .From = "RalnoNoIntegrationPages p"
                    .AppendFrom(JoinType.Inner, "RalnoNoIntegrationPageDefs pd", "pd.IntegrationID = p.ID")
                    .AppendWhereParameter("pd.DefID", 1)
                End With

                Dim data As Object = conn.Query(qb4, Me("ID"))
                If data IsNot Nothing Then
                    For i As Integer = 0 To UBound(data)
                        ' On a page with button type "D", the definition's page links and the page
                        ' itself are deleted. With type "G", only the definition's links are
                        ' removed and the page stays.
                        If data(i, 1) = "D" Then
                            DeleteRecord("RalnoNoIntegrationPageDefs", "DefID", Me("ID"))
                            DeleteRecord("RalnoNoIntegrationPages", "ID", data(i, 0))
                        ElseIf data(i, 1) = "G" Then
                            DeleteRecords("RalnoNoIntegrationPageDefs", "ID", "DefID", Me("ID"), "RalnoNoIntegrationPageDefs")
                        End If
                    Next
                End If

                ' The actions go last among the child rows, just before the definition row itself.
                DeleteRecord("RalnoNoDefActions", "DefID", Me("ID"))

                DeleteRecord("RalnoNoDefs", "ID", Me("ID"))

                ' The commit happens only after every delete above has succeeded.
                t.Commit()

            Catch ex As Exception
                t.Rollback()
                Throw
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Holds one parsed query column. It reduces the column's .NET type name to a type group and
    ''' derives the default formatting code from that group.
    ''' </summary>
    Friend Class ColumnInfo
        Public Property ColumnName As String
        Public Property AliasName As String
        Public Property DataType As String

        ''' <summary>
        ''' Compares type names without regard to case and maps them to a group. Int16, Int32,
        ''' Int64, Long and Short become "Integer", Char becomes "String", Decimal becomes "Double"
        ''' and Byte becomes "Boolean". Any other name, such as "DateTime", is returned unchanged.
        ''' </summary>
        Public ReadOnly Property DataTypeGroup As String
            Get
                If String.Compare(DataType, "Int32", True) = 0 OrElse String.Compare(DataType, "Int16", True) = 0 OrElse String.Compare(DataType, "Int64", True) = 0 OrElse String.Compare(DataType, "Long", True) = 0 OrElse String.Compare(DataType, "Short", True) = 0 Then
                    Return "Integer"
                ElseIf String.Compare(DataType, "Char", True) = 0 Then
                    Return "String"
                ElseIf String.Compare(DataType, "Decimal", True) = 0 Then
                    Return "Double"
                ElseIf String.Compare(DataType, "Byte", True) = 0 Then
                    Return "Boolean"
                Else
                    Return DataType
                End If
            End Get
        End Property

        ''' <summary>
        ''' Derives the default code from the group. Integers give "A" or "7", Double gives "6",
        ''' Boolean gives "C" and DateTime gives "2". Any other group gives Nothing, so no
        ''' formatting option is stored.
        ''' </summary>
        Public ReadOnly Property DefaultFormattingOption As String
            Get

                If DataTypeGroup = "Integer" Then
                    ' Integer columns whose column name or alias ends in "hid" in any case get
                    ' "A". For example, an Int64 column aliased "ResHID" gives "A", while
                    ' "Quantity" gives "7".
                    If ColumnName.ToLower().EndsWith("hid") OrElse AliasName.ToLower().EndsWith("hid") Then
                        Return "A"
                    Else
                        Return "7"
                    End If
                ElseIf DataTypeGroup = "Double" Then
                    Return "6"
                ElseIf DataTypeGroup = "Boolean" Then
                    Return "C"
                ElseIf DataTypeGroup = "DateTime" Then
                    Return "2"
                Else
                    Return Nothing
                End If

            End Get
        End Property
    End Class

End Class
