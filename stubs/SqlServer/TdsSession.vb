' Stand-in for SQL Server: one client's session. Answers pre-login and login (any user and password),
' runs SQL batches and sp_executesql calls on its own SQLite connection to the host database through
' Exact.Data.TSql.ToSqlite, and maps transactions (requests and T-SQL) to SQLite transactions and savepoints.
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Class TdsSession
    Implements IDisposable

    Private Shared ReadOnly TransactionPattern As New Regex("^\s*(begin|save|commit|rollback)(?:\s+(?:tran|transaction|work)\b)?(?:\s+(\w+))?\s*;?\s*$", RegexOptions.IgnoreCase)
    Private Shared ReadOnly ChangePattern As New Regex("\b(insert|update|delete)\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly SetPattern As New Regex("^\s*set\s+[\w\s,;-]*$", RegexOptions.IgnoreCase)

    Private ReadOnly cn As SqliteConnection
    Private tranCount As Integer
    Private tranId As Long
    Private ReadOnly savepoints As New List(Of String)

    Public Sub New()
        ' The SQL Server functions (getdate, isnull, ...) that the host connection registers with SQLite.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(Exact.Data.EDLConnection).TypeHandle)
        cn = New SqliteConnection("Data Source=" & Exact.Data.HostDatabase.FilePath & ";Version=3;BinaryGUID=False;DateTimeFormat=ISO8601;Default Timeout=30")
        cn.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cn.Close()
    End Sub

    ''' <summary>The reply to one client message.</summary>
    Public Function Answer(type As Byte, status As Byte, message As Byte()) As Byte()
        Dim reply As New TdsWriter()
        ' A pooled connection that is used again asks to be reset: an open transaction ends.
        If (status And &H8) <> 0 AndAlso tranCount > 0 Then RollbackTran("", reply)
        Select Case type
            Case &H12 : PreLogin(reply)
            Case &H10 : Login(message, reply)
            Case &H1 : Batch(message, reply)
            Case &H3 : Rpc(message, reply)
            Case &HE : TransactionRequest(message, reply)
            Case &H6 : reply.Done(&HFD, TdsWriter.DoneAttention, 0, 0)
            Case Else
                reply.Error("The SQL Server stand-in does not handle TDS messages of type 0x" & type.ToString("X2") & ".")
                reply.Done(&HFD, TdsWriter.DoneError, 0, 0)
        End Select
        Return reply.ToArray()
    End Function

    ''' <summary>Version 15.0.2000, no encryption, no MARS.</summary>
    Private Sub PreLogin(reply As TdsWriter)
        ' The encryption option is 2, meaning encryption is not supported, so a client that
        ' demands encryption cannot connect; SQL Server can negotiate TLS here.
        Dim options As (Token As Byte, Data As Byte())() = {(0, New Byte() {15, 0, &H7, &HD0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Dim offset = options.Length * 5 + 1
        For Each o In options
            reply.Bytes({o.Token, CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(o.Data.Length)})
            offset += o.Data.Length
        Next
        reply.Bytes({&HFF})
        For Each o In options
            reply.Bytes(o.Data)
        Next
    End Sub

    ''' <summary>Accepts any login; names the database the client asked for.</summary>
    Private Sub Login(message As Byte(), reply As TdsWriter)
        Dim database = "host"
        If message.Length >= 72 Then
            Dim r As New TdsReader(message) With {.Position = BitConverter.ToUInt16(message, 68)}
            Dim length = BitConverter.ToUInt16(message, 70)
            If length > 0 Then database = r.Chars(length)
        End If
        ' The database the client asked for is named without being looked up, and every name uses
        ' the same SQLite file; SQL Server refuses a login to a database that does not exist.
        reply.EnvChange(1, database, "master")
        reply.EnvChange(7, TdsWriter.Collation, New Byte() {})
        ' The packet size is always 4096, whatever size the login asked for; SQL Server grants the
        ' requested size within its limits.
        reply.EnvChange(4, CStr(TdsServer.PacketSize), CStr(TdsServer.PacketSize))
        reply.LoginAck()
        reply.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Batch(message As Byte(), reply As TdsWriter)
        Dim r As New TdsReader(message)
        r.SkipAllHeaders()
        Dim affected As Long
        Dim ok = Execute(r.Rest(), New Dictionary(Of String, Object), reply, &HFD, affected)
        reply.Done(&HFD, If(ok, If(affected >= 0, TdsWriter.DoneCount, 0), TdsWriter.DoneError), 0, Math.Max(affected, 0))
    End Sub

    ''' <summary>A remote procedure call: sp_executesql runs its statement with its parameters.</summary>
    Private Sub Rpc(message As Byte(), reply As TdsWriter)
        Dim ok = False
        Dim affected As Long = -1
        Try
            Dim r As New TdsReader(message)
            r.SkipAllHeaders()
            Dim nameLength = r.ReadUShort()
            Dim proc = If(nameLength = &HFFFF, "#" & r.ReadUShort(), r.Chars(nameLength))
            r.ReadUShort()
            Dim values As New List(Of (Name As String, Value As Object))
            Do While Not r.AtEnd AndAlso r.Peek() <> &HFF AndAlso r.Peek() <> &H80
                Dim name = r.BVarChar()
                r.ReadByte()
                values.Add((name, r.TypedValue()))
            Loop
            If proc <> "#10" AndAlso Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("The SQL Server stand-in runs no stored procedure but sp_executesql, not " & proc & ".")
            End If
            Dim parameters As New Dictionary(Of String, Object)
            ' The second value, the parameter declarations, is skipped, so parameter types are not
            ' checked and OUTPUT parameters are not returned, as they are by sp_executesql.
            For Each p In values.Skip(2)
                parameters(p.Name) = p.Value
            Next
            ok = Execute(CStr(values(0).Value), parameters, reply, &HFF, affected)
        Catch ex As Exception
            reply.Error(ex.Message)
        End Try
        reply.ReturnStatus(If(ok, 0, 1))
        reply.Done(&HFE, If(ok, If(affected >= 0, TdsWriter.DoneCount, 0), TdsWriter.DoneError), 0, Math.Max(affected, 0))
    End Sub

    ''' <summary>Runs a batch; writes its result sets, or an error token. affected is -1 when no row was changed by a statement.</summary>
    Private Function Execute(sql As String, parameters As Dictionary(Of String, Object), reply As TdsWriter, doneToken As Byte, ByRef affected As Long) As Boolean
        affected = -1
        Try
            ' A transaction statement is handled here only when it is the whole batch; among other
            ' statements it is passed on with the rest of the text.
            Dim m = TransactionPattern.Match(sql)
            If m.Success Then
                Dim name = m.Groups(2).Value
                Select Case m.Groups(1).Value.ToLowerInvariant()
                    Case "begin" : BeginTran(reply)
                    Case "save" : SaveTran(name)
                    Case "commit" : CommitTran(reply)
                    Case "rollback" : RollbackTran(name, reply)
                End Select
                Return True
            End If
            ' A batch made only of SET statements has no effect here, unlike SQL Server, where
            ' options such as NOCOUNT change the session.
            If SetPattern.IsMatch(sql) Then Return True
            ' sp_describe_first_result_set is described as the host connection describes it.
            Dim described = Exact.Data.EDLConnection.Describe(cn, Nothing, sql)
            If described IsNot Nothing Then
                Dim rows = described.Rows.Cast(Of DataRow)().Select(Function(r) r.ItemArray).ToList()
                reply.ResultSet({"name", "column_ordinal", "system_type_name"}, {ColumnKind.NVarChar, ColumnKind.Int, ColumnKind.NVarChar}, rows)
                reply.Done(doneToken, TdsWriter.DoneMore Or TdsWriter.DoneCount, &HC1, rows.Count)
                Return True
            End If
            Using cmd = cn.CreateCommand()
                cmd.CommandText = Exact.Data.TSql.ToSqlite(Regex.Replace(sql, "@@TRANCOUNT", CStr(tranCount), RegexOptions.IgnoreCase))
                For Each p In parameters
                    Dim v = p.Value
                    If TypeOf v Is Boolean Then v = If(CBool(v), 1, 0)
                    cmd.Parameters.Add(New SqliteParameter(p.Key, v))
                Next
                Using reader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            Dim rows As New List(Of Object())
                            Do While reader.Read()
                                Dim values(reader.FieldCount - 1) As Object
                                reader.GetValues(values)
                                rows.Add(values)
                            Loop
                            Dim names(reader.FieldCount - 1) As String
                            Dim kinds(reader.FieldCount - 1) As ColumnKind
                            For i = 0 To names.Length - 1
                                names(i) = reader.GetName(i)
                                kinds(i) = KindOf(reader, i, rows)
                            Next
                            reply.ResultSet(names, kinds, rows)
                            reply.Done(doneToken, TdsWriter.DoneMore Or TdsWriter.DoneCount, &HC1, rows.Count)
                        End If
                    Loop While reader.NextResult()
                    ' A batch of queries only changes no rows: -1, as SQL Server counts it.
                    affected = reader.RecordsAffected
                    If affected <= 0 AndAlso Not ChangePattern.IsMatch(sql) Then affected = -1
                End Using
            End Using
            Return True
        Catch ex As Exception
            reply.Error(Regex.Replace(ex.Message, "^SQLite error\r?\n", ""))
            Return False
        End Try
    End Function

    ''' <summary>The TDS type of a column: from its values, or from its declared type when all are NULL.</summary>
    Private Shared Function KindOf(reader As IDataReader, column As Integer, rows As List(Of Object())) As ColumnKind
        Dim declared = ""
        Try
            declared = reader.GetDataTypeName(column)
        Catch
        End Try
        Dim kind As ColumnKind? = Nothing
        Dim longText = False
        For Each row In rows
            Dim v = row(column)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            Dim k = KindOf(v.GetType(), declared)
            ' Column types come from the values returned, not from metadata as in SQL Server:
            ' whole numbers within the Int32 range go out as int unless the column is declared
            ' bigint.
            If k = ColumnKind.BigInt AndAlso Not declared.Equals("bigint", StringComparison.OrdinalIgnoreCase) AndAlso Math.Abs(Convert.ToInt64(v)) <= Integer.MaxValue Then k = ColumnKind.Int
            If TypeOf v Is String AndAlso CStr(v).Length > 4000 OrElse TypeOf v Is Byte() AndAlso CType(v, Byte()).Length > 8000 Then longText = True
            If kind Is Nothing OrElse kind.Value = k Then
                kind = k
            ElseIf {kind.Value, k}.All(Function(x) x = ColumnKind.Int OrElse x = ColumnKind.BigInt) Then
                kind = ColumnKind.BigInt
            ElseIf {kind.Value, k}.All(Function(x) x = ColumnKind.Int OrElse x = ColumnKind.BigInt OrElse x = ColumnKind.Float) Then
                kind = ColumnKind.Float
            Else
                kind = ColumnKind.NVarChar
            End If
        Next
        If kind Is Nothing Then
            Try
                kind = KindOf(reader.GetFieldType(column), declared)
            Catch
                kind = ColumnKind.NVarChar
            End Try
        End If
        If longText AndAlso kind.Value = ColumnKind.NVarChar Then Return ColumnKind.NVarCharMax
        If longText AndAlso kind.Value = ColumnKind.VarBinary Then Return ColumnKind.VarBinaryMax
        Return kind.Value
    End Function

    Private Shared Function KindOf(t As Type, declared As String) As ColumnKind
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : Return ColumnKind.Int
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return ColumnKind.BigInt
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return ColumnKind.Float
            Case TypeCode.Boolean : Return ColumnKind.Bit
            Case TypeCode.DateTime : Return ColumnKind.DateTime
        End Select
        If t Is GetType(Byte()) Then Return ColumnKind.VarBinary
        Return ColumnKind.NVarChar
    End Function

    ''' <summary>A transaction manager request: begin, commit, rollback or save.</summary>
    Private Sub TransactionRequest(message As Byte(), reply As TdsWriter)
        Try
            Dim r As New TdsReader(message)
            r.SkipAllHeaders()
            Dim request = r.ReadUShort()
            Select Case request
                Case 5
                    r.ReadByte()
                    BeginTran(reply)
                Case 7, 8
                    Dim name = r.Chars(r.ReadByte() \ 2)
                    Dim beginAgain = Not r.AtEnd AndAlso (r.ReadByte() And 1) = 1
                    If request = 7 Then CommitTran(reply) Else RollbackTran(name, reply)
                    If beginAgain Then BeginTran(reply)
                Case 9
                    SaveTran(r.Chars(r.ReadByte() \ 2))
                Case Else
                    Throw New NotSupportedException("The SQL Server stand-in does not handle distributed transactions (request " & request & ").")
            End Select
            reply.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            reply.Error(ex.Message)
            reply.Done(&HFD, TdsWriter.DoneError, 0, 0)
        End Try
    End Sub

    Private Function Descriptor() As Byte()
        Return BitConverter.GetBytes(tranId)
    End Function

    ''' <summary>The outermost begin starts a SQLite transaction; nested ones only count, as in SQL Server.</summary>
    Private Sub BeginTran(reply As TdsWriter)
        If tranCount = 0 Then
            RunRaw("BEGIN")
            tranId += 1
            reply.EnvChange(8, Descriptor(), New Byte() {})
        End If
        tranCount += 1
    End Sub

    Private Sub SaveTran(name As String)
        If tranCount = 0 Then Throw New InvalidOperationException("Cannot issue SAVE TRANSACTION when there is no BEGIN TRANSACTION.")
        RunRaw("SAVEPOINT """ & name & """")
        savepoints.Add(name)
    End Sub

    Private Sub CommitTran(reply As TdsWriter)
        If tranCount = 0 Then Throw New InvalidOperationException("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        tranCount -= 1
        If tranCount = 0 Then
            RunRaw("COMMIT")
            savepoints.Clear()
            reply.EnvChange(9, New Byte() {}, Descriptor())
        End If
    End Sub

    ''' <summary>Rolls back to a savepoint of that name, or else the whole transaction.</summary>
    Private Sub RollbackTran(name As String, reply As TdsWriter)
        If tranCount = 0 Then Throw New InvalidOperationException("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        ' A name that matches no savepoint rolls back the whole transaction; SQL Server raises an
        ' error unless the name is that of the outermost transaction.
        Dim i = savepoints.FindLastIndex(Function(s) s.Equals(name, StringComparison.OrdinalIgnoreCase))
        If name <> "" AndAlso i >= 0 Then
            RunRaw("ROLLBACK TO """ & name & """")
            savepoints.RemoveRange(i + 1, savepoints.Count - i - 1)
        Else
            RunRaw("ROLLBACK")
            tranCount = 0
            savepoints.Clear()
            reply.EnvChange(10, New Byte() {}, Descriptor())
        End If
    End Sub

    Private Sub RunRaw(sql As String)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
