' Validates user-written SQL select, from, where and order-by clauses and turns them into a
' per-column description of the query's result. ValidateAndParseSQLToColumns is the entry point:
' it joins the clauses with BuildQuery, splits the select list into top-level entries with
' SplitSelectQueryToLines, rejects forbidden leading keywords and digit aliases, and scans the
' other clauses with IsValidClause. It then has SQL Server describe the query through
' sp_describe_first_result_set in GetSchema and matches each described column back to its select
' entry by ordinal, using GetOriginalColumnNameForAlias to recover the source expression. The
' constructor must resolve a named connection first, because GetSchema reuses the command object
' it configures and switches that command's transaction type for the call. Column problems are
' gathered into one ValidateSQLQueryExceptions, while structural problems raise the separate
' exception types nested in the class.
Imports Exact.Common
Imports GarlaTor.General
Imports System.Text
Imports System.Text.RegularExpressions
Imports GarlaTor.General.Models

''' <summary>
''' Each instance is bound at construction to one named connection, and every GetSchema call on the
''' instance reuses the same command object, so calls on one instance share that command's state.
''' </summary>
Public Class SQLParserHelpers
    ''' <summary>
    ''' Taken from the environment in the constructor and left Nothing when no environment is
    ''' passed; it feeds DataHelper and the conn.Literal call in GetSchema.
    ''' </summary>
    Private ReadOnly conn As Exact.Data.EDLConnection
    Private ReadOnly env As Exact.Core.Environment
    ''' <summary>
    ''' Resolves the named connection in the constructor and runs the describe query in GetSchema.
    ''' </summary>
    Private easyMenu As GarlaTor.General.ConnectionStringHelper
    ''' <summary>
    ''' The constructor sets its connection and transaction mode; each GetSchema call then
    ''' overwrites Sql and both parameter lists before running it.
    ''' </summary>
    Private easyCommand As GarlaTor.General.ConnectionStringHelper.ExecuteQueryCommand
    Private mDataHelper As DataHelper = Nothing
    Private ReadOnly Property DataHelper As DataHelper
        Get
            ' Built on first access from conn and env, then reused for the rest of the instance's
            ' life.
            If mDataHelper Is Nothing Then
                mDataHelper = New DataHelper(conn, env)
            End If
            Return mDataHelper
        End Get
    End Property
    ''' <summary>
    ''' env is stored before ConnectionName is checked, so a bad name still throws; construction
    ''' fails unless the name resolves to a connection string.
    ''' </summary>
    Sub New(ByRef env As Exact.Core.Environment, ConnectionName As String)
        Me.env = env
        If env IsNot Nothing Then
            conn = env.Connection
        End If
        ' A whitespace-only name counts as missing and raises ArgumentNullException before any
        ' lookup is attempted.
        If String.IsNullOrWhiteSpace(ConnectionName) Then
            Throw New ArgumentNullException("ConnectionName")
        End If

        easyMenu = New GarlaTor.General.ConnectionStringHelper
        Dim ConnectionString = easyMenu.GetConnectionStringByName(env, ConnectionName)
        ' An unknown connection name comes back as Nothing and is reported with an error text
        ' built through env.Term that includes the requested name.
        If ConnectionString Is Nothing Then
            Throw New Exception(env.Term.ConstructTerm(20006, "Invalid", 27055, ":Connection", 0, ConnectionName))
        End If

        ' CommitTransaction stays False for every connection type; only UseTransaction depends on
        ' the type checked below.
        easyCommand = New GarlaTor.General.ConnectionStringHelper.ExecuteQueryCommand With {
            .Connection = ConnectionString,
            .CommitTransaction = False
            }
        ' Temporary and Permanently connections run under ExactTransaction, any other type under
        ' no transaction; GetSchema forces None for its own call and puts this value back
        ' afterwards.
        If ConnectionString.ConnectionType = ConnectionString.ConnectionTypes.Temporary OrElse ConnectionString.ConnectionType = ConnectionString.ConnectionTypes.Permanently Then
            easyCommand.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.ExactTransaction
        Else
            easyCommand.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.None
        End If
    End Sub

    ''' <summary>
    ''' Building and updating the select statement, by removing the references to '/**where**/' and , '/**extrawhere**/'
    ''' </summary>
    ''' <param name="SelectClause"></param>
    ''' <param name="FromClause"></param>
    ''' <param name="WhereClause"></param>
    ''' <param name="OrderByClause"></param>
    ''' <returns></returns>
    Public Function BuildQuery(SelectClause As String, FromClause As String, WhereClause As String, OrderByClause As String) As String
        ' Passes an empty selection filter, so the WHERE merge step in BuildQueryExtraWhere is
        ' skipped and the four clauses are simply joined.
        Return BuildQueryExtraWhere(SelectClause, FromClause, WhereClause, "", OrderByClause)
    End Function


    ''' <summary>
    ''' Building and updating the select statement, by removing the references to '/**where**/' and , '/**extrawhere**/'
    ''' </summary>
    ''' <param name="SelectClause"></param>
    ''' <param name="FromClause"></param>
    ''' <param name="WhereClause"></param>
    ''' <param name="WhereClauseFromSelection"></param>
    ''' <param name="OrderByClause"></param>
    ''' <returns></returns>
    Public Function BuildQueryExtraWhere(SelectClause As String, FromClause As String, WhereClause As String, WhereClauseFromSelection As String, OrderByClause As String) As String
        ' Filled in place by AddSQLPart, which only ever appends to it.
        Dim sql As String = ""


        ' WhereClause must already carry its WHERE keyword. With WhereClause "WHERE a = 1" and
        ' selection "b = 2" the result is "WHERE a = 1 and (b = 2)"; with an empty WhereClause it
        ' becomes "WHERE b = 2".
        If Not String.IsNullOrEmpty(WhereClauseFromSelection) AndAlso WhereClauseFromSelection.Length > 0 Then
            If String.IsNullOrEmpty(WhereClause) OrElse WhereClause.Length = 0 Then
                WhereClause = "WHERE " & WhereClauseFromSelection
            Else
                WhereClause += " and (" & WhereClauseFromSelection & ")"
            End If
        End If

        ' Parts are joined in this fixed order and blank parts are dropped: "SELECT a", "FROM t",
        ' "" and "ORDER BY a" give "SELECT a", CRLF, "FROM t", CRLF, "ORDER BY a".
        AddSQLPart(sql, SelectClause)
        AddSQLPart(sql, FromClause)
        AddSQLPart(sql, WhereClause)
        AddSQLPart(sql, OrderByClause)

        Return sql
    End Function

    ''' <summary>
    ''' ByRef, so the caller's string grows directly. A part that is Nothing or holds only spaces,
    ''' tabs and line breaks is skipped without adding a separator.
    ''' </summary>
    Private Sub AddSQLPart(ByRef sql As String, sqlToAdd As String)
        If sqlToAdd Is Nothing OrElse sqlToAdd.Trim.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "").Length = 0 Then
            'Nothing to add
            Return
        End If

        ' The CRLF goes only between parts, so the joined query never starts with a line break.
        If sql.Length > 0 Then
            sql += vbCrLf
        End If
        sql += sqlToAdd
    End Sub

    ''' <summary>
    ''' When parsing the static select query for the generic code, the ordinal position is of importance (for reading from data reader)
    ''' Therefore for an initial/static query, no nested comma is allowed (comma within brackets is allowed)
    ''' 
    ''' Do NOT change allow the possibility of GROUP BY. This would disturb the processing.
    ''' 
    ''' </summary>
    ''' <param name="SQLQuerySelect"></param>
    ''' <returns></returns>
    Public Function SplitSelectQueryToLines(SQLQuerySelect As String) As List(Of String)
        ' Null, empty or whitespace-only input, tabs and line breaks included, yields Nothing
        ' rather than an empty list; ValidateAndParseSQLToColumns treats both as a failure to
        ' split.
        If SQLQuerySelect Is Nothing OrElse SQLQuerySelect.Length = 0 OrElse String.IsNullOrEmpty(SQLQuerySelect) OrElse String.IsNullOrWhiteSpace(SQLQuerySelect) OrElse String.IsNullOrWhiteSpace(SQLQuerySelect.Replace(vbTab, " ").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")) Then
            Return Nothing
        End If


        'Replace tab with space
        SQLQuerySelect = SQLQuerySelect.Replace(vbTab, " ")

        SQLQuerySelect = SQLQuerySelect.Trim
        If SQLQuerySelect.Length() = 0 Then
            Return Nothing
        End If

        ' One entry per top-level select item, in select order; the entry position must match the
        ' column_ordinal SQL Server reports, because the caller reads Columns(LineNumber - 1).
        Dim result As New List(Of String)

        Dim InsideComment As Boolean = False
        Dim InsideCommentAsterisk As Boolean = False
        Dim InsideBrackets As Boolean = False
        Dim InsideBracketsRound As Boolean = False
        Dim InsideSingleQuotes As Boolean = False
        Dim InsideDoubleQuotes As Boolean = False
        ' Nesting depths for block comments and parentheses; they only count while the matching
        ' flag is set and are reset to 1 whenever the flag is first set.
        Dim CounterMLComments As Integer = 1
        Dim CounterRoundBrackets As Integer = 1
        Dim SQLCode As String = ""
        Dim c As String
        Dim next_c As String
        Dim prev_c As String = ""
        Dim line As String = ""
        ' Collects top-level words outside comments, brackets, parentheses and quotes into
        ' wordList, which is used only for the UNION/INTERSECT/EXCEPT check after the scan.
        Dim lastUsefulWord As String = ""

        Dim wordList As New List(Of String)
        For i As Integer = 0 To SQLQuerySelect.Length() - 1
            c = SQLQuerySelect.Substring(i, 1)
            If i < SQLQuerySelect.Length() - 1 Then
                next_c = SQLQuerySelect.Substring(i + 1, 1)
            Else
                next_c = ""
            End If

            ' "[" opens a bracketed identifier only outside comments and quotes; inside quotes it
            ' is kept as text, and inside a comment it is dropped.
            If c = "[" Then
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideSingleQuotes AndAlso Not InsideDoubleQuotes Then
                    InsideBrackets = True
                    line += c
                ElseIf InsideSingleQuotes OrElse InsideDoubleQuotes Then
                    line += c
                End If
            ElseIf c = "]" Then
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideSingleQuotes AndAlso Not InsideDoubleQuotes Then
                    ' A "]" next to another "]" is the escaped form and keeps the identifier open.
                    ' For [a]]b] the first "]" has next_c "]" and the second has prev_c "]", so
                    ' only the last "]" closes it.
                    If prev_c <> "]" AndAlso next_c <> "]" Then
                        InsideBrackets = False
                    End If
                    line += c
                ElseIf InsideSingleQuotes OrElse InsideDoubleQuotes Then
                    line += c
                End If
            ElseIf c = "'" Then
                ' Quotes toggle string state only outside brackets, so an apostrophe in [O'Brien]
                ' does not start a string; a doubled '' toggles twice and leaves the state
                ' unchanged.
                If Not InsideComment AndAlso Not InsideCommentAsterisk Then
                    If Not InsideBrackets Then
                        InsideSingleQuotes = Not InsideSingleQuotes
                    End If

                    line += c
                    ' Only the closing quote reaches the current word, since characters between
                    ' quotes are never added; a keyword written inside a string literal is
                    ' therefore not seen by the UNION check.
                    If Not InsideSingleQuotes Then
                        lastUsefulWord += c
                    End If

                End If
            ElseIf c = ControlChars.Quote Then
                If Not InsideComment AndAlso Not InsideCommentAsterisk Then
                    If Not InsideBrackets Then
                        InsideDoubleQuotes = Not InsideDoubleQuotes
                    End If

                    line += c
                    If Not InsideDoubleQuotes Then
                        lastUsefulWord += c
                    End If
                End If
            ElseIf c = ";" Then
                ' A top-level semicolon aborts the whole split. Inside a comment, bracket, string
                ' or parentheses it raises nothing and is also not copied into the line.
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes AndAlso Not InsideBracketsRound Then
                    Throw New MultipleStatementsException
                End If
            ElseIf (c = "*" AndAlso prev_c = "/") OrElse (c = "/" AndAlso next_c = "*") OrElse (c = "/" AndAlso prev_c = "*") OrElse (c = "*" AndAlso next_c = "/") Then
                'ML Comments: /* xyz */
                If (c = "*" AndAlso prev_c = "/") OrElse (c = "/" AndAlso next_c = "*") Then
                    If Not InsideComment AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes Then
                        'Check if there is already a /*
                        If InsideCommentAsterisk Then
                            CounterMLComments = CounterMLComments + 1
                        Else
                            CounterMLComments = 1
                            InsideCommentAsterisk = True
                        End If
                    End If
                ElseIf (c = "/" AndAlso prev_c = "*") OrElse (c = "*" AndAlso next_c = "/") Then
                    If Not InsideComment AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes Then
                        'Check if there is the end of a /*
                        If InsideCommentAsterisk Then
                            If CounterMLComments = 1 Then
                                InsideCommentAsterisk = False
                            Else
                                CounterMLComments = CounterMLComments - 1
                            End If

                        Else
                            InsideCommentAsterisk = False
                        End If

                    End If
                End If
            ElseIf (c = "-" AndAlso prev_c = "-") OrElse (c = "-" AndAlso next_c = "-") Then
                'Comment: --xyz
                If Not InsideCommentAsterisk AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes AndAlso Not InsideBracketsRound Then
                    'IMPORTANT: Inline comments not supported since the line which could contain a comment might get added
                    InsideComment = True
                End If
            ElseIf c = "(" OrElse c = ")" Then
                ' Parentheses are tracked only outside comments, brackets and quotes, and the
                ' parenthesis itself is kept in the line so function calls stay intact.
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes Then
                    'Check if there is already a (
                    If c = "(" Then
                        ' Depth counting keeps inner commas in one entry: "ISNULL(a, COALESCE(b,
                        ' c))" goes to depth 1, then 2, back to 1 and out, producing a single
                        ' entry.
                        If InsideBracketsRound Then
                            CounterRoundBrackets = CounterRoundBrackets + 1
                        Else
                            CounterRoundBrackets = 1
                            InsideBracketsRound = True
                        End If
                    Else
                        If InsideBracketsRound Then
                            If CounterRoundBrackets = 1 Then
                                InsideBracketsRound = False
                            Else
                                CounterRoundBrackets = CounterRoundBrackets - 1
                            End If
                        Else
                            InsideBracketsRound = False
                        End If
                    End If
                    line += c
                ElseIf InsideBrackets OrElse InsideSingleQuotes Then
                    line += c
                End If
            ElseIf c = vbCr OrElse c = vbLf Then
                ' A line break ends a "--" comment. After the first entry it also closes the
                ' current entry, so "SELECT a," newline "b -- note" newline "c" yields "a", "b",
                ' "c"; on the first entry only a space is added and the entry continues.
                If InsideComment Then
                    InsideComment = False
                    If result.Count > 0 Then
                        'This is not the first line (results contains the list)
                        'Remove possible comment
                        line = line.Trim
                        If line.Length > 0 Then
                            result.Add(line.Trim)
                        End If
                        line = ""
                    Else
                        'This is the first line
                        line += " "

                    End If

                ElseIf InsideSingleQuotes OrElse InsideDoubleQuotes OrElse InsideBrackets OrElse InsideBracketsRound Then
                    ' Inside strings, brackets or parentheses a line break is kept as one CRLF: CR
                    ' becomes CRLF, the LF after it is skipped via prev_c, and a lone LF also
                    ' becomes CRLF.
                    If Not prev_c = vbCr Then
                        line += vbCrLf
                    End If

                ElseIf Not (InsideCommentAsterisk) Then
                    'Replace with space only when outside a comment
                    line += " "
                    ' At top level a line break acts as a space and also ends the current word.
                    If lastUsefulWord.Length > 0 Then
                        wordList.Add(lastUsefulWord)
                        lastUsefulWord = ""
                    End If

                End If

            ElseIf c = "," Then
                'Ignore commas with functions
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideBrackets AndAlso Not InsideBracketsRound AndAlso Not InsideSingleQuotes AndAlso Not InsideDoubleQuotes Then
                    ' A top-level comma ends the entry; blank entries, for example from ",,", are
                    ' dropped.
                    line = line.Trim
                    If line.Length > 0 Then
                        result.Add(line.Trim)
                    End If
                    line = ""
                    If lastUsefulWord.Length > 0 Then
                        wordList.Add(lastUsefulWord)
                        lastUsefulWord = ""
                    End If
                ElseIf InsideBracketsRound OrElse InsideBrackets OrElse InsideSingleQuotes OrElse InsideDoubleQuotes Then
                    'Comma inside function or within brackets is to be added to the line            
                    line += c
                End If
            ElseIf Not InsideCommentAsterisk AndAlso Not InsideComment Then
                'Normal chars
                line += c
                'Only add the chars that are chars and if they are not part of a comment
                If Not InsideBracketsRound AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes Then
                    'Only store the chars, which are not inside a function
                    If c = " " AndAlso lastUsefulWord.Length > 0 Then
                        ' A space ends the current word, but the space itself starts the next one,
                        ' which is why each word is trimmed before the keyword check: "a union b"
                        ' gives "a", " union", " b".
                        wordList.Add(lastUsefulWord)
                        lastUsefulWord = ""
                    End If
                    lastUsefulWord += c

                End If
            End If

            prev_c = c
        Next

        ' Flushes the word still pending when the input ends without a trailing space.
        If lastUsefulWord.Length > 0 Then
            wordList.Add(lastUsefulWord)
        End If

        If wordList.Count > 0 Then

            ' Runs after the scan over every collected top-level word, so one UNION, INTERSECT or
            ' EXCEPT anywhere outside parentheses rejects the query, while "(SELECT 1 UNION SELECT
            ' 2)" inside parentheses is never inspected.
            For Each word In wordList
                word = word.ToUpper.Trim
                If word = "UNION" OrElse word = "INTERSECT" OrElse word = "EXCEPT" Then
                    Throw New SQLKeywordNotSupportedException
                End If
            Next
        End If

        ' Whatever follows the last top-level comma becomes the final entry.
        If line.Length > 0 Then
            line = line.Trim
            If line.Length > 0 Then
                result.Add(line.Trim)
            End If
        End If


        ' IMPORTANT: Only if first clause is SQL Query at beginning (GROUP BY might be used later)
        ' Remove the SELECT from the first part
        ' SELECT ALL, SELECT DISTINCT, SELECT DISTINCT TOP x, SELECT TOP X, SELECT / SELECT ALL / SELECT DISTINCT
        ' SELECT TOP X PERCENT / SELECT DISTINCT TOP X PERCENT
        ' SELECT TOP X WITH TIES / SELECT DISTINCT TOP X WITH TIES
        If result.Count > 0 Then
            ' Strips the leading SELECT and any ALL/DISTINCT, TOP n, PERCENT and WITH TIES,
            ' case-insensitively and only at the start of the first entry: "SELECT DISTINCT TOP 10
            ' PERCENT a" becomes "a".
            Dim patternStartReplaceWithNothing = "^select{1}\s*((all|distinct){0,1}\s*(top\s*\d+\s*(percent){0,1}\s*(with\s*ties){0,1}){0,1}){0,1}"
            Dim regexStartReplaceWithNothing = New System.Text.RegularExpressions.Regex(patternStartReplaceWithNothing, RegexOptions.IgnoreCase)
            ' Only result(0) is changed; later entries keep any SELECT text they contain.
            result(0) = regexStartReplaceWithNothing.Replace(result(0), "").Trim
        End If


        Return result
    End Function

    ''' <summary>
    ''' Makes sure the select clause columns have no invalid syntax such as:
    ''' ; or /* */ - = These are disgareded if in the select clause
    ''' --  Any text after end of line
    ''' </summary>
    ''' <param name="SQLClause"></param>
    ''' <returns></returns>
    Private Function IsValidClause(SQLClause As String) As Boolean
        ' Null, empty or whitespace-only clauses count as valid, so optional where and order-by
        ' clauses pass.
        If SQLClause Is Nothing OrElse SQLClause.Length = 0 OrElse String.IsNullOrEmpty(SQLClause) OrElse String.IsNullOrWhiteSpace(SQLClause) OrElse String.IsNullOrWhiteSpace(SQLClause.Replace(vbTab, " ").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")) Then
            Return True
        End If

        'Replace tab with space
        SQLClause = SQLClause.Replace(vbTab, " ")

        SQLClause = SQLClause.Trim
        If SQLClause.Length() = 0 Then
            Return False
        End If

        Dim Columns As New List(Of String)

        Dim LineAboveIsInvalid As Boolean = True
        Dim InsideComment As Boolean = False
        Dim InsideCommentAsterisk As Boolean = False
        Dim InsideBrackets As Boolean = False
        Dim InsideBracketsRound As Boolean = False
        Dim InsideSingleQuotes As Boolean = False
        Dim InsideDoubleQuotes As Boolean = False
        Dim CounterMLComments As Integer = 1
        Dim CounterRoundBrackets As Integer = 1
        Dim SQLCode As String = ""
        Dim c As String
        Dim next_c As String
        Dim prev_c As String = ""
        Dim line As String = ""
        For i As Integer = 0 To SQLClause.Length() - 1
            c = SQLClause.Substring(i, 1)
            If i < SQLClause.Length() - 1 Then
                next_c = SQLClause.Substring(i + 1, 1)
            Else
                next_c = ""
            End If

            If c = "[" Then
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideSingleQuotes AndAlso Not InsideDoubleQuotes Then
                    InsideBrackets = True
                    line += c
                ElseIf InsideSingleQuotes OrElse InsideDoubleQuotes Then
                    line += c
                End If
            ElseIf c = "]" Then
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideSingleQuotes AndAlso Not InsideDoubleQuotes Then
                    If prev_c <> "]" AndAlso next_c <> "]" Then
                        InsideBrackets = False
                    End If
                    line += c
                ElseIf InsideSingleQuotes OrElse InsideDoubleQuotes Then
                    line += c
                End If
            ElseIf c = "'" Then
                If Not InsideComment AndAlso Not InsideCommentAsterisk Then
                    If Not InsideBrackets Then
                        InsideSingleQuotes = Not InsideSingleQuotes
                    End If

                    line += c
                End If
            ElseIf c = ControlChars.Quote Then
                If Not InsideComment AndAlso Not InsideCommentAsterisk Then
                    If Not InsideBrackets Then
                        InsideDoubleQuotes = Not InsideDoubleQuotes
                    End If

                    line += c
                End If
            ElseIf c = ";" Then
                ' A top-level semicolon raises MultipleStatementsException from here too, so the
                ' from, where and order-by clauses get the same single-statement check as the
                ' select list.
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes AndAlso Not InsideBracketsRound Then
                    Throw New MultipleStatementsException
                End If
            ElseIf (c = "*" AndAlso prev_c = "/") OrElse (c = "/" AndAlso next_c = "*") OrElse (c = "/" AndAlso prev_c = "*") OrElse (c = "*" AndAlso next_c = "/") Then
                'ML Comments: /* xyz */
                If (c = "*" AndAlso prev_c = "/") OrElse (c = "/" AndAlso next_c = "*") Then
                    If Not InsideComment AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes Then
                        'Check if there is already a /*
                        If InsideCommentAsterisk Then
                            CounterMLComments = CounterMLComments + 1
                        Else
                            CounterMLComments = 1
                            InsideCommentAsterisk = True
                        End If
                    End If
                ElseIf (c = "/" AndAlso prev_c = "*") OrElse (c = "*" AndAlso next_c = "/") Then
                    If Not InsideComment AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes AndAlso Not InsideBracketsRound Then
                        'Check if there is the end of a /*
                        If InsideCommentAsterisk Then
                            If CounterMLComments = 1 Then
                                InsideCommentAsterisk = False
                            Else
                                CounterMLComments = CounterMLComments - 1
                            End If

                        Else
                            InsideCommentAsterisk = False
                        End If

                    End If
                End If
            ElseIf (c = "-" AndAlso prev_c = "-") OrElse (c = "-" AndAlso next_c = "-") Then
                'Comment: --xyz
                If Not InsideCommentAsterisk AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes AndAlso Not InsideBracketsRound Then
                    InsideComment = True
                    ' "FROM t -- note" reaches this point, making the function return False, which
                    ' the caller turns into SQLInlineCommentNotSupportedException.
                    LineAboveIsInvalid = False
                End If
            ElseIf c = "(" OrElse c = ")" Then
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideBrackets AndAlso Not InsideDoubleQuotes AndAlso Not InsideSingleQuotes Then
                    'Check if there is already a (
                    If c = "(" Then
                        If InsideBracketsRound Then
                            CounterRoundBrackets = CounterRoundBrackets + 1
                        Else
                            CounterRoundBrackets = 1
                            InsideBracketsRound = True
                        End If
                    Else
                        If InsideBracketsRound Then
                            If CounterRoundBrackets = 1 Then
                                InsideBracketsRound = False
                            Else
                                CounterRoundBrackets = CounterRoundBrackets - 1
                            End If
                        Else
                            InsideBracketsRound = False
                        End If
                    End If
                    line += c
                ElseIf InsideBrackets OrElse InsideSingleQuotes Then
                    line += c
                End If
            ElseIf c = vbCr OrElse c = vbLf Then
                If InsideComment Then
                    InsideComment = False
                    ' Entry collection mirrors SplitSelectQueryToLines; the outcome still depends
                    ' only on LineAboveIsInvalid.
                    If Columns.Count > 0 Then
                        'This is not the first line (columns contains the first line)
                        'Remove possible comment
                        line = line.Trim
                        If line.Length > 0 Then
                            Columns.Add(line.Trim)
                        End If
                        line = ""
                    Else
                        'This is the first line
                        line += " "

                    End If

                ElseIf InsideSingleQuotes OrElse InsideDoubleQuotes OrElse InsideBrackets OrElse InsideBracketsRound Then
                    If Not prev_c = vbCr Then
                        line += vbCrLf
                    End If

                ElseIf Not (InsideCommentAsterisk) Then
                    'Replace with space only when outside a comment
                    line += " "
                End If
            ElseIf c = "," Then
                'Ignore commas with functions
                If Not InsideComment AndAlso Not InsideCommentAsterisk AndAlso Not InsideBrackets AndAlso Not InsideBracketsRound AndAlso Not InsideSingleQuotes AndAlso Not InsideDoubleQuotes Then
                    line = line.Trim
                    If line.Length > 0 Then
                        Columns.Add(line.Trim)
                    End If
                    line = ""
                ElseIf InsideBracketsRound OrElse InsideBrackets OrElse InsideSingleQuotes OrElse InsideDoubleQuotes Then
                    'Comma inside function or within brackets is to be added to the line            
                    line += c
                End If
            ElseIf Not InsideCommentAsterisk AndAlso Not InsideComment Then
                'Normal chars
                line += c
            End If

            prev_c = c
        Next

        If line.Length > 0 Then
            line = line.Trim
            If line.Length > 0 Then
                Columns.Add(line.Trim)
            End If
        End If

        Return LineAboveIsInvalid

    End Function

    ''' <summary>
    ''' Given one select entry and the column name SQL Server reported for it, returns the
    ''' expression that produces the column, or Nothing if the name does not appear in the entry.
    ''' </summary>
    Public Function GetOriginalColumnNameForAlias(SQLLine As String, ColumnAlias As String) As String
        ' Tries [alias], "alias", 'alias' and then the bare name, each by last occurrence and
        ' ignoring case, so a quoted alias at the end wins over the same text earlier in the
        ' expression.
        Dim backupSearch As String = "[" & ColumnAlias & "]"
        Dim idx As Integer = SQLLine.LastIndexOf(backupSearch, StringComparison.CurrentCultureIgnoreCase)

        If idx = -1 Then
            backupSearch = """" & ColumnAlias & """"
            idx = SQLLine.LastIndexOf(backupSearch, StringComparison.CurrentCultureIgnoreCase)
        End If

        If idx = -1 Then
            backupSearch = "'" & ColumnAlias & "'"
            idx = SQLLine.LastIndexOf(backupSearch, StringComparison.CurrentCultureIgnoreCase)
        End If

        If idx = -1 Then
            backupSearch = ColumnAlias
            idx = SQLLine.LastIndexOf(backupSearch, StringComparison.CurrentCultureIgnoreCase)
        End If

        If idx = -1 Then
            Return Nothing
        End If

        Dim result As String

        ' A name at position 0 or right after "." is the column itself, not an alias, so the whole
        ' entry is returned: "t.Name" with name "Name" gives "t.Name".
        If idx = 0 OrElse SQLLine.Substring(idx - 1, 1) = "." Then
            result = SQLLine
        Else
            result = SQLLine.Substring(0, idx).Trim
            ' Drops a trailing AS keyword: "t.Name AS [Full Name]" with name "Full Name" gives
            ' prefix "t.Name AS" and then "t.Name".
            If result.EndsWith("as", StringComparison.CurrentCultureIgnoreCase) Then
                result = result.Substring(0, result.Length - 2).Trim
            End If

        End If

        Return result
    End Function

    ''' <summary>
    ''' Sends the query to sp_describe_first_result_set, so SQL Server describes the first result
    ''' set's columns (name, column_ordinal, system_type_name per row) instead of returning data
    ''' rows.
    ''' </summary>
    Private Function GetSchema(sql As String) As DataSet
        Try

            ' The query is passed through conn.Literal before being placed as the @tsql argument
            ' of the wrapper statement.
            sql = conn.Literal(sql)
            ' Wrap existing query inside query for TSQL 'EXEC sp_describe_result_set @tsql = <query>, @params = NULL, @browse_information_mode = 0;
            Dim newQuery As String = String.Format("EXEC sp_describe_first_result_set @tsql = {0}, @params = NULL, @browse_information_mode = 0;", sql)

            'Use transaction never for sce
            Dim BackedupTransactionType = easyCommand.UseTransaction

            ' Parameter lists are cleared so values from an earlier command use are not sent with
            ' the describe call.
            easyCommand.Sql = newQuery
            easyCommand.ParamNames = Nothing
            easyCommand.ParamValues = Nothing
            ' The describe call runs without a transaction whatever the connection type.
            easyCommand.UseTransaction = ConnectionStringHelper.ExecuteQueryCommand.TransactionTypes.None
            Dim resultds = easyMenu.GetDataSet(env, easyCommand)

            ' Puts back the transaction mode chosen in the constructor before returning the
            ' described columns.
            easyCommand.UseTransaction = BackedupTransactionType
            Return resultds


        Catch ex As Exact.Data.EDLException
            'Remove the re-try meesage (starting with
            'Request failed. Retrying in 1268. Error while processing unit of work step “DataHandling.Generic:DataHandling.Generic.fn_GetExecuteProcedure.DescribeFirstResultSet” of component “DataHandler”. Error while processing unit of work step “DataHandling.Generic:DataHandling.Generic.fn_GetExecuteProcedure.DescribeFirstResultSet” of component “DataHandler.SQL”. Error while processing step “DataHandling.Generic:DataHandling.Generic.fn_GetExecuteProcedure.DescribeFirstResultSet” in unit of work “Exec” of component “Data Handler” of application “Common Part” installation “TestTwee”. An error occurred while evaluating expression "DecimalSeparator" : Encountered unknown identifier 'DecimalSeparator'.

            Dim idx = ex.Message.IndexOf(" : ")
            ' Keeps only the text after the first " : " in the message, so "... evaluating
            ' expression : Encountered unknown identifier" surfaces as "Encountered unknown
            ' identifier" with the same code; without " : " the exception is rethrown unchanged.
            If idx > -1 Then
                Throw New Exact.Data.EDLException(ex.Code, ex.Message.Substring(idx + 3))
            End If

            Throw

        Catch ex As Exception
            ' Any other exception passes through unchanged.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the described columns keyed by lower-cased alias, Nothing for an empty query when
    ''' AllowEmptySQL is set, or throws on the first structural problem or on the collected column
    ''' problems.
    ''' </summary>
    Function ValidateAndParseSQLToColumns(AllowEmptySQL As Boolean, SelectClause As String, FromClause As String, WhereClause As String, OrderByClause As String, DefinitionID As Object, Optional RetreiveAllColumns As Boolean = False) As Dictionary(Of String, ColumnInfo)

        If Not RetreiveAllColumns Then
            ' Null or blank becomes "" so the Replace calls below can run.
            If String.IsNullOrWhiteSpace(SelectClause) Then
                SelectClause = ""
            End If
            Dim SelectClauseWithoutEnters = SelectClause.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "")
            ' A select clause ending in '*', after line breaks and tabs are removed, or holding an
            ' entry that ends in '*', switches to all-columns mode and is replaced by "SELECT *".
            ' So "SELECT a, t.*" and "SELECT t.*, a" are treated like "SELECT *".
            Dim SelectEntries As List(Of String) = SplitSelectQueryToLines(SelectClause)
            If (SelectClauseWithoutEnters.Length > 0 AndAlso SelectClauseWithoutEnters.Substring(SelectClauseWithoutEnters.Length - 1) = "*") OrElse (SelectEntries IsNot Nothing AndAlso SelectEntries.Exists(Function(entry) entry.EndsWith("*"))) Then
                RetreiveAllColumns = True
            End If
        End If

        ' In all-columns mode the whole select clause is replaced, so the per-entry checks below
        ' are skipped and column names come straight from SQL Server.
        If RetreiveAllColumns Then
            SelectClause = "SELECT *"
        End If

        Dim Sql As String = BuildQuery(SelectClause, FromClause, WhereClause, OrderByClause)
        ' Only possible when every clause is blank; in all-columns mode the select part is "SELECT
        ' *", so the query is never empty.
        If Sql.Length = 0 Then
            If AllowEmptySQL Then
                Return Nothing
            Else
                Throw New MissingSQLQueryException
            End If

        End If
        ' Gathers per-column problems so all of them can be reported in one exception.
        Dim exceptions As New ValidateSQLQueryExceptions

        'Validate select columns, creates select columns list
        Dim Columns As List(Of String) = Nothing
        If Not RetreiveAllColumns Then
            ' MultipleStatementsException, SQLKeywordNotSupportedException and any other exception
            ' reach the caller unchanged.
            Try
                Columns = SplitSelectQueryToLines(SelectClause)
            Catch ex As MultipleStatementsException
                Throw
            Catch ex As SQLKeywordNotSupportedException
                Throw
            Catch ex As Exception
                Throw
            End Try
            ' Nothing here means the select clause was blank after the all-columns decision.
            If Columns Is Nothing OrElse Columns.Count = 0 Then
                Throw New QueryCouldNotBeSplitIntoLinesException
            End If


            Dim SearchIndex As Integer = 0
            Dim SearchString As String
            For Each Line In Columns
                ' ContainsInvalidKeyword looks only at how each entry begins, so "exec x" as a
                ' select entry is rejected before anything is sent to the server.
                If ContainsInvalidKeyword(Line) Then
                    Throw New NotSupportedSQLStatementsException
                End If

                SearchString = Line.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "")

                'Check alias are not digit only
                Dim idx As Integer = InStr(SearchString, " as ")
                ' InStr is 1-based and finds the space before "as", so idx + 3 as a 0-based index
                ' is the first character after " as ": in "price as 1st" InStr gives 6 and index 9
                ' is "1".
                If idx > 0 Then
                    If Char.IsDigit(SearchString, idx + 3) Then
                        Dim DigitAliasName As String = SearchString.Substring(idx + 3)

                        ' ColumnNr for this error is a running count of digit aliases found, not
                        ' the entry's position in the select list.
                        SearchIndex = SearchIndex + 1
                        exceptions.Errors.Add(New ValidateSQLQueryException(SearchIndex, DigitAliasName, ValidateSQLQueryException.TypeEnum.AliasMustStartWithALetter))
                    End If

                End If
            Next
            ' Digit aliases stop the method before any server round trip.
            If exceptions.Errors.Count > 0 Then
                Throw exceptions
            End If
        End If


        'PArse all other clauses
        If FromClause IsNot Nothing Then
            Try
                ' The from, where and order-by clauses are scanned only when FromClause is not
                ' Nothing; a "--" in any of them raises SQLInlineCommentNotSupportedException, a
                ' top-level ";" raises MultipleStatementsException.
                If Not IsValidClause(FromClause) OrElse Not IsValidClause(WhereClause) OrElse Not IsValidClause(OrderByClause) Then
                    Throw New SQLInlineCommentNotSupportedException
                End If
            Catch ex As Exception
                Throw
            End Try
        End If


        'Gets alias's of columns
        Dim dsSchema = GetSchema(Sql)

        ' A missing table or zero rows means the server described no result columns for the query.
        If dsSchema Is Nothing OrElse dsSchema.Tables.Count = 0 OrElse dsSchema.Tables(0).Rows.Count = 0 Then
            Throw New MissingSQLSchemaException
        End If

        Dim dsColumnsInfo As New Dictionary(Of String, ColumnInfo)
        Dim AliasName As String
        Dim LineNumber As Integer
        Dim ColumnNameToAdd As String
        Dim IsNoProblem As Boolean
        ' One row per result column; column_ordinal is 1-based, so ordinal 2 maps to Columns(1).
        For Each dr As DataRow In dsSchema.Tables(0).Rows
            AliasName = dr("name").ToString
            ColumnNameToAdd = AliasName
            LineNumber = dr("column_ordinal")
            IsNoProblem = False

            If RetreiveAllColumns Then
                IsNoProblem = True
                ' Keys are lower-cased, so duplicate names are matched ignoring case; a second
                ' "Id" becomes "Id1", and if "Id1" is also taken, "Id2".
                If dsColumnsInfo.ContainsKey(AliasName.ToLower) Then
                    Dim suffix As Integer = 1

                    Dim ColumnAliasNew As String = AliasName & suffix.ToString
                    While dsColumnsInfo.ContainsKey(ColumnAliasNew.ToLower)
                        suffix = suffix + 1
                        ColumnAliasNew = AliasName & suffix.ToString
                    End While
                    AliasName = ColumnAliasNew
                End If
            Else
                ' In explicit mode an unnamed expression gives an empty name (AliasMissing), a
                ' name with a line break is rejected, and a name already used, ignoring case, is
                ' reported as AliasAlreadyInUse.
                If AliasName = "" Then
                    exceptions.Errors.Add(New ValidateSQLQueryException(LineNumber, AliasName, ValidateSQLQueryException.TypeEnum.AliasMissing))
                ElseIf AliasName.IndexOf(vbCr) > -1 OrElse AliasName.IndexOf(vbCrLf) > -1 OrElse AliasName.IndexOf(vbLf) > -1 Then
                    exceptions.Errors.Add(New ValidateSQLQueryException(LineNumber, AliasName, ValidateSQLQueryException.TypeEnum.AliasWithEnterNotSupported))
                ElseIf dsColumnsInfo.ContainsKey(AliasName.ToLower) Then
                    exceptions.Errors.Add(New ValidateSQLQueryException(LineNumber, AliasName, ValidateSQLQueryException.TypeEnum.AliasAlreadyInUse))
                Else
                    IsNoProblem = True
                End If
            End If


            If IsNoProblem Then
                ' Names longer than 128 characters are reported rather than stored.
                If AliasName.Length > 128 Then
                    exceptions.Errors.Add(New ValidateSQLQueryException(LineNumber, AliasName, ValidateSQLQueryException.TypeEnum.AliasTooLong))
                Else
                    Dim info As New ColumnInfo
                    With info
                        .AliasName = AliasName
                        If Not RetreiveAllColumns Then
                            ' Uses the select entry at the same ordinal to find the expression
                            ' behind the alias.
                            ColumnNameToAdd = GetOriginalColumnNameForAlias(Columns(LineNumber - 1), .AliasName)
                        End If
                        .ColumnName = ColumnNameToAdd
                        ' system_type_name is the full type text, for example "nvarchar(50)",
                        ' which DataTypeGroup classifies by prefix.
                        .DataType = dr("system_type_name")

                        ' A Nothing result from GetOriginalColumnNameForAlias is reported here
                        ' instead of storing a column without a source.
                        If .ColumnName Is Nothing OrElse .ColumnName.Length = 0 Then
                            exceptions.Errors.Add(New ValidateSQLQueryException(LineNumber, AliasName, ValidateSQLQueryException.TypeEnum.AliasColumnNameCouldNotBeDetermined))
                        Else
                            ' The key is the lower-cased alias, including any numeric suffix from
                            ' all-columns mode; the stored AliasName keeps its casing.
                            dsColumnsInfo.Add(AliasName.ToLower, info)
                        End If
                    End With
                End If
            End If

        Next




        ' Runs after every described column has been checked, so the caller receives all alias
        ' problems at once.
        If exceptions.Errors.Count > 0 Then
            Throw exceptions
        End If

        Return dsColumnsInfo
    End Function

    ''' <summary>
    ''' Lower-cases and trims the entry, then tests whether it begins with any entry of
    ''' InvalidSqlWords; a word anywhere else in the entry is not checked.
    ''' </summary>
    Private Function ContainsInvalidKeyword(line As String) As Boolean
        line = line.ToLower.Trim

        For Each k In InvalidSqlWords
            If line.StartsWith(k) Then
                Return True
            End If
        Next


        Return False

    End Function

    ''' <summary>
    ''' Must stay lower case, because the tested line is lower-cased before comparison.
    ''' </summary>
    Dim InvalidSqlWords As New List(Of String) From {"delete", "truncate", "exec", "execute", "insert", "create", "alter", "declare", "drop"}

    ''' <summary>
    ''' Thrown by SplitSelectQueryToLines when UNION, INTERSECT or EXCEPT appears as a top-level
    ''' word; like the other nested exceptions it carries no data and is told apart by its type.
    ''' </summary>
    Public Class SQLKeywordNotSupportedException
        Inherits FunctionalException
        Sub New()
            MyBase.New()
        End Sub
    End Class


    ''' <summary>
    ''' Thrown when a ";" appears outside comments, brackets, strings and parentheses.
    ''' </summary>
    Public Class MultipleStatementsException
        Inherits FunctionalException
        Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Thrown when every clause is blank and AllowEmptySQL is False.
    ''' </summary>
    Public Class MissingSQLQueryException
        Inherits FunctionalException
        Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Thrown when splitting the select clause gives Nothing or no entries.
    ''' </summary>
    Public Class QueryCouldNotBeSplitIntoLinesException
        Inherits FunctionalException
        Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Thrown when SQL Server returns no column description for the built query.
    ''' </summary>
    Public Class MissingSQLSchemaException
        Inherits FunctionalException
        Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Thrown when a select entry begins with one of InvalidSqlWords.
    ''' </summary>
    Public Class NotSupportedSQLStatementsException
        Inherits FunctionalException
        Sub New()
            MyBase.New()
        End Sub
    End Class


    ''' <summary>
    ''' Thrown when the from, where or order-by clause holds a "--" comment.
    ''' </summary>
    Public Class SQLInlineCommentNotSupportedException
        Inherits FunctionalException
        Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Aggregate thrown once with every per-column problem found.
    ''' </summary>
    Public Class ValidateSQLQueryExceptions
        Inherits FunctionalException

        Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Created empty with the exception and filled by ValidateAndParseSQLToColumns before the
        ''' exception is thrown.
        ''' </summary>
        Public Property Errors As New List(Of ValidateSQLQueryException)

    End Class

    ''' <summary>
    ''' One per-column problem; ColumnNr is the column_ordinal for server-side checks and a running
    ''' count for digit-alias checks.
    ''' </summary>
    Public Class ValidateSQLQueryException
        Inherits FunctionalException

        Enum TypeEnum
            AliasMissing = 0
            AliasWithEnterNotSupported = 1
            AliasAlreadyInUse = 2
            AliasTooLong = 3
            AliasMustStartWithALetter = 4
            AliasColumnNameCouldNotBeDetermined = 5
        End Enum

        Sub New(ColumnNr As Integer, AliasName As String, Type As TypeEnum)
            Me.ColumnNr = ColumnNr
            Me.AliasName = AliasName
            Me.Type = Type
        End Sub

        Public Property ColumnNr As Integer
        Public Property Type As TypeEnum
        Public Property AliasName As String
    End Class


    ''' <summary>
    ''' Result of ValidateAndParseSQLToColumns for one column: the source expression, its alias and
    ''' the SQL Server type text.
    ''' </summary>
    Public Class ColumnInfo
        Public Property ColumnName As String
        Public Property AliasName As String
        Public Property DataType As String
        Public ReadOnly Property DataTypeGroup As String
            Get
                ' Classifies by prefix of the lower-cased type text, so "nvarchar(50)" gives
                ' "String" and "decimal(18,2)" gives "Double"; an unmatched type such as
                ' "sql_variant" is returned as written.
                Dim _dataType = DataType.ToLower
                If _dataType.StartsWith("int") OrElse _dataType.StartsWith("long") OrElse _dataType.StartsWith("smallint") OrElse _dataType.StartsWith("bigint") Then
                    Return "Integer"
                End If
                If _dataType.StartsWith("char") OrElse _dataType.StartsWith("nchar") OrElse _dataType.StartsWith("varchar") OrElse _dataType.StartsWith("nvarchar") OrElse _dataType.StartsWith("text") OrElse _dataType.StartsWith("ntext") OrElse _dataType.StartsWith("xml") OrElse _dataType.StartsWith("json") Then
                    Return "String"
                End If
                If _dataType.StartsWith("decimal") OrElse _dataType.StartsWith("float") OrElse _dataType.StartsWith("real") OrElse _dataType.StartsWith("numeric") OrElse _dataType.StartsWith("money") OrElse _dataType.StartsWith("smallmoney") Then
                    Return "Double"
                End If
                ' "tinyint" starts with "t", so it misses the integer checks above and lands in
                ' the Boolean group.
                If _dataType.StartsWith("bit") OrElse _dataType.StartsWith("tinyint") Then
                    Return "Boolean"
                End If
                ' The "date" prefix already covers datetime, datetime2 and datetimeoffset; the
                ' later prefixes in this test only matter for smalldatetime and time.
                If _dataType.StartsWith("date") OrElse _dataType.StartsWith("time") OrElse _dataType.StartsWith("datetime") OrElse _dataType.StartsWith("datetime2") OrElse _dataType.StartsWith("datetimeoffset") OrElse _dataType.StartsWith("smalldatetime") Then
                    Return "DateTime"
                End If
                If _dataType.StartsWith("binary") OrElse _dataType.StartsWith("varbinary") OrElse _dataType.StartsWith("image") Then
                    Return "Byte[]"
                End If
                If _dataType.StartsWith("uniqueidentifier") Then
                    Return "Guid"
                End If
                Return DataType
            End Get
        End Property

        ''' <summary>
        ''' Derived from DataTypeGroup; String, Byte[], Guid and unmatched types return Nothing.
        ''' </summary>
        Public ReadOnly Property DefaultFormattingOption As String
            Get
                If DataTypeGroup = "Integer" Then
                    ' Integer columns whose column or alias name ends in "hid", ignoring case, get
                    ' "A"; all other Integer columns get "7".
                    If ColumnName.ToLower.EndsWith("hid") OrElse AliasName.ToLower.EndsWith("hid") Then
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
                End If
                Return Nothing
            End Get
        End Property
    End Class
End Class
