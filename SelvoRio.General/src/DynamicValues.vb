' Replaces @-tokens for the current user, division and relative dates in text, in two modes.
' ResolveSql turns each token into a SQL literal, quoting text and dates unless the token already
' sits inside a quoted string. ResolveValue yields plain display values, and it runs a value that
' starts with @SELECT as a scalar query instead. Both modes send each match through TokenValue,
' which reads user fields from the environment or builds a date with DateToken and ApplyOffset.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Exact.Core
Imports Exact.Data

Public Module DynamicValues
    Private Const SQL_DATE_FORMAT As String = "yyyy-MM-ddTHH:mm:ss"
    Private Const VALUE_DATE_FORMAT As String = "yyyy-MM-dd"
    Private Const VALUE_DATETIME_FORMAT As String = "yyyy-MM-dd HH:mm:ss"
    Private ReadOnly SelectPattern As New Regex("^@SELECT\b", RegexOptions.IgnoreCase)
    Private ReadOnly TokenPattern As New Regex("@(" &
        "USERID|REALUSERID|USERNAME|" &
        "ME|" &
        "DIVISIONGROUP|DIVISION|COSTCENTER|" &
        "SECURITYLEVEL|" &
        "TODAY|NOW|STARTOFWEEK|ENDOFWEEK|STARTOFMONTH|ENDOFMONTH|STARTOFYEAR|ENDOFYEAR" &
        ")(?:([+-])(\d+)([DMY]?))?(?![A-Za-z0-9_])", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Lets ToSqlLiteral leave numbers unquoted and lets value mode choose between date and
    ''' date-time formatting.
    ''' </summary>
    Private Enum TokenKinds
        Number
        Text
        DateOnly
        DateAndTime
    End Enum

    Public Function ResolveSql(env As Environment, sql As String) As String
        If String.IsNullOrEmpty(sql) Then Return sql

        ' The original sql is passed along because Regex.Replace reports each match index against
        ' the unmodified input, and that input is what IsInsideQuotes must scan.
        Return TokenPattern.Replace(sql, Function(m) SqlReplacement(env, m, sql))
    End Function

    Public Function ResolveValue(env As Environment, conn As EDLConnection, value As String, DateOnly As Boolean) As String
        If String.IsNullOrWhiteSpace(value) Then Return value

        '@SELECT nog de oude notatie, waarbij je de hele query gewoon uitvoert.
        Dim trimmedValue As String = value.Trim()
        If SelectPattern.IsMatch(trimmedValue) Then
            ' Substring(1) drops only the @, so the query runs as SELECT ... after its own tokens
            ' are resolved in SQL mode.
            Return SelectValue(env, conn, trimmedValue.Substring(1), DateOnly)
        End If

        Return TokenPattern.Replace(value, Function(m) ValueReplacement(env, m, DateOnly))
    End Function

    ''' <summary>
    ''' Numbers go in as given, and an empty number becomes null. Text has each single quote
    ''' doubled, so it's becomes 'it''s', or it''s when the token already sits between quotes.
    ''' </summary>
    Public Function ToSqlLiteral(rawValue As String, IsNumber As Boolean, InsideQuotes As Boolean) As String
        If rawValue Is Nothing Then rawValue = ""

        If IsNumber Then
            If rawValue.Length = 0 Then Return "null"
            Return rawValue
        End If

        Dim escaped = rawValue.Replace("'", "''")
        If InsideQuotes Then Return escaped
        Return "'" & escaped & "'"
    End Function

    Public Function IsInsideQuotes(input As String, index As Integer) As Boolean
        If String.IsNullOrEmpty(input) OrElse index <= 0 Then Return False

        Dim quoteCount = 0
        For pos = 0 To Math.Min(index, input.Length) - 1
            If input(pos) = "'"c Then quoteCount += 1
        Next

        Return quoteCount Mod 2 = 1
    End Function

    Private Function SqlReplacement(env As Environment, m As Match, input As String) As String
        Dim kind As TokenKinds
        Dim rawValue = TokenValue(env, m, kind, False)
        If rawValue Is Nothing Then Return m.Value

        Return ToSqlLiteral(rawValue, kind = TokenKinds.Number, IsInsideQuotes(input, m.Index))
    End Function

    Private Function ValueReplacement(env As Environment, m As Match, DateOnly As Boolean) As String
        Dim kind As TokenKinds
        Dim value = TokenValue(env, m, kind, True, DateOnly)
        If value Is Nothing Then Return m.Value

        Return value
    End Function

    Private Function TokenValue(env As Environment, m As Match, ByRef kind As TokenKinds, AsValue As Boolean, Optional DateOnly As Boolean = False) As String
        ' User and organisation tokens return early. A missing text value becomes an empty string,
        ' which ToSqlLiteral turns into ''.
        Select Case m.Groups(1).Value.ToUpperInvariant()
            Case "USERID", "ME"
                kind = TokenKinds.Number
                Return env.ResourceID.ToString(CultureInfo.InvariantCulture)
            Case "REALUSERID"
                kind = TokenKinds.Number
                Return env.RealResourceID.ToString(CultureInfo.InvariantCulture)
            Case "SECURITYLEVEL"
                kind = TokenKinds.Number
                Return env.SecurityLevel.ToString(CultureInfo.InvariantCulture)
            Case "USERNAME"
                kind = TokenKinds.Text
                Return If(env.UserName, "")
            Case "DIVISION"
                kind = TokenKinds.Text
                Return If(env.Division, "")
            Case "DIVISIONGROUP"
                kind = TokenKinds.Text
                Return If(env.DivisionGroup, "")
            Case "COSTCENTER"
                kind = TokenKinds.Text
                Return If(env.CostCenter, "")
        End Select

        ' Every other token is a date, and ToUpperInvariant lets lowercase tokens such as @today
        ' resolve too.
        Dim resolvedDate = ApplyOffset(DateToken(m.Groups(1).Value.ToUpperInvariant()), m)
        If m.Groups(1).Value.ToUpperInvariant() = "NOW" Then
            kind = TokenKinds.DateAndTime
        Else
            kind = TokenKinds.DateOnly
        End If

        ' SQL mode uses the format with the T separator even when the caller asked for dates only.
        If Not AsValue Then
            Return resolvedDate.ToString(SQL_DATE_FORMAT)
        End If

        ' In value mode NOW keeps its time unless DateOnly is set, while all other date tokens are
        ' truncated to the day.
        If DateOnly OrElse kind = TokenKinds.DateOnly Then
            Return resolvedDate.ToString(VALUE_DATE_FORMAT)
        End If

        Return resolvedDate.ToString(VALUE_DATETIME_FORMAT)
    End Function

    Private Function DateToken(token As String) As Date
        Dim today As Date = Date.Today
        Select Case token
            Case "NOW"
                Return Date.Now
            Case "STARTOFWEEK"
                ' With Wednesday as today, DaysSinceMonday gives 2, so the week runs from two days
                ' back to four days ahead, Monday through Sunday.
                Return today.AddDays(-DaysSinceMonday(today))
            Case "ENDOFWEEK"
                Return today.AddDays(6 - DaysSinceMonday(today))
            Case "STARTOFMONTH"
                Return New Date(today.Year, today.Month, 1)
            Case "ENDOFMONTH"
                ' The first day of the next month minus one day gives the last day for any month
                ' length, including a leap-year February.
                Dim nextMonth = New Date(today.Year, today.Month, 1).AddMonths(1)
                Return nextMonth.AddDays(-1)
            Case "STARTOFYEAR"
                Return New Date(today.Year, 1, 1)
            Case "ENDOFYEAR"
                Return New Date(today.Year, 12, 31)
            ' TODAY falls through to here.
            Case Else
                Return today
        End Select
    End Function

    Private Function DaysSinceMonday(value As Date) As Integer
        ' Shifts DayOfWeek, where Sunday is 0, so Monday gives 0 and Sunday gives 6.
        Return (CInt(value.DayOfWeek) + 6) Mod 7
    End Function

    Private Function ApplyOffset(value As Date, m As Match) As Date
        If Not m.Groups(2).Success Then Return value

        Dim amount As Integer
        ' A digit run too long for Integer fails TryParse, and the date is then kept without an
        ' offset.
        If Not Integer.TryParse(m.Groups(3).Value, amount) Then Return value
        If m.Groups(2).Value = "-" Then amount = -amount

        Select Case m.Groups(4).Value.ToUpperInvariant()
            Case "M"
                ' AddMonths and AddYears clamp to the last valid day, so a date on the 31st plus
                ' 1M can land on the 30th.
                Return value.AddMonths(amount)
            Case "Y"
                Return value.AddYears(amount)
            Case Else
                Return value.AddDays(amount)
        End Select
    End Function

    Private Function SelectValue(env As Environment, conn As EDLConnection, sql As String, DateOnly As Boolean) As String
        '@SELECT nog de oude notatie, waarbij je de hele query gewoon uitvoert.
        If conn Is Nothing Then Return Nothing

        Try
            Return ScalarToValue(conn.QueryUnsecure(ResolveSql(env, sql)), DateOnly)
        Catch ex As Exception
            ' The failure is logged with the current HTTP context and swallowed, so the caller
            ' receives Nothing instead of an exception.
            env.LogError(System.Web.HttpContext.Current, "Easy List: de query voor een standaardwaarde is mislukt: " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Function ScalarToValue(data As Object, DateOnly As Boolean) As String
        If data Is Nothing OrElse TypeOf data Is DBNull Then Return Nothing

        If TypeOf data Is Date Then
            Dim d As Date = CDate(data)
            ' A date with no time of day is shown without a time, which matches the format the
            ' date tokens produce.
            If DateOnly OrElse d.TimeOfDay.Ticks = 0 Then Return d.ToString(VALUE_DATE_FORMAT)
            Return d.ToString(VALUE_DATETIME_FORMAT)
        End If

        Return Convert.ToString(data)
    End Function
End Module
