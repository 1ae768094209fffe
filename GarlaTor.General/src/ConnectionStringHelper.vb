Imports GarlaTor.General.Models
Imports Exact.Data
Imports System.Data.SqlClient
Imports Exact.Core

''' <summary>
''' Keeps a list of named database connections and runs SQL against them. GetConnections builds that
''' list: one Synergy entry, one Globe entry per active back-office company row, and up to five
''' custom entries. The custom connection strings are stored encrypted in environment settings and
''' are decrypted with a passphrase built from the connection name. GetDataSet and ExecuteNonQuery
''' take an ExecuteQueryCommand and route it by connection type: Synergy and Globe go to an
''' Exact.Data connection taken from the environment, and custom ones go to a new SqlConnection.
''' Each path can wrap the statement in a transaction and keeps the work only when CommitTransaction
''' is set; otherwise it rolls the work back.
''' </summary>
Public Class ConnectionStringHelper

    ''' <summary>
    ''' Describes one statement to run: the target connection, the SQL text, its parameters and how
    ''' to wrap it in a transaction. Callers fill it in and pass it to GetDataSet or
    ''' ExecuteNonQuery.
    ''' </summary>
    Public Class ExecuteQueryCommand
        ''' <summary>
        ''' The Exact paths honor ExactTransaction and SqlQueryTransaction, and the direct SQL paths
        ''' honor SqlConnectionTransaction and SqlQueryTransaction. Any other value runs the
        ''' statement on that path without a transaction.
        ''' </summary>
        Enum TransactionTypes
            None
            ExactTransaction
            SqlConnectionTransaction
            SqlQueryTransaction
        End Enum

        Public Property Connection As ConnectionString
        Public Property Sql As String
        ''' <summary>
        ''' Read only by the direct SQL path, where it must have the same count as ParamValues or no
        ''' parameters are added at all. The Exact paths pass ParamValues by position and never read
        ''' the names.
        ''' </summary>
        Public Property ParamNames As List(Of String)
        Public Property ParamValues As List(Of Object)
        Public Property UseTransaction As TransactionTypes = TransactionTypes.None
        ''' <summary>
        ''' Defaults to False, which makes every transactional run roll back after the statement, so
        ''' a caller that wants its changes kept must set it to True. With None it has no effect.
        ''' </summary>
        Public Property CommitTransaction As Boolean = False

    End Class

    Private ReadOnly Property PassPhraseConnectionString(ConnectionName As String) As String
        Get
            ' The passphrase is the connection name followed by a fixed suffix, so a ciphertext
            ' only decrypts under the exact name it was encrypted with. Renaming a connection
            ' therefore requires re-encrypting its string.
            Return ConnectionName & "EasyListConnectionString"
        End Get
    End Property

    Public Function DecryptConnectionString(ConnectionStringEncrypted As String, ConnectionName As String) As String
        Return AES_Decrypt(ConnectionStringEncrypted, PassPhraseConnectionString(ConnectionName))
    End Function
    ''' <summary>
    ''' Shares the name-based passphrase with DecryptConnectionString, so its output is what
    ''' GetConnectionString reads back when stored after that name's 30-character field.
    ''' </summary>
    Public Function EncryptConnectionString(ConnectionString As String, ConnectionName As String) As String
        Return AES_Encrypt(ConnectionString, PassPhraseConnectionString(ConnectionName))
    End Function

    Private Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim encrypted As String = ""
        Try
            Dim hash(31) As Byte
            ' ASCII encoding turns each non-ASCII character of the passphrase into '?', so names
            ' that differ only in such characters derive the same key.
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            ' The 16-byte MD5 digest fills a 32-byte key. The first copy covers bytes 0 to 15 and
            ' the second starts at 15, so byte 15 ends up holding digest byte 0, bytes 16 to 30
            ' hold digest bytes 1 to 15, and byte 31 stays zero. AES_Decrypt builds the identical
            ' layout; changing either one alone breaks every stored string.
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            ' ECB with the default PKCS7 padding of RijndaelManaged; AES_Decrypt must set the same
            ' mode.
            AES.Mode = System.Security.Cryptography.CipherMode.ECB
            Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateEncryptor
            Dim Buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            ' The plain text is UTF-8 encoded and the cipher bytes are returned as Base64, which
            ' is the form AES_Decrypt expects.
            encrypted = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return encrypted
        Catch ex As Exception
            ' Errors propagate unchanged, and the Finally block still disposes both crypto
            ' objects.
            Throw
        Finally
            AES.Dispose()
            Hash_AES.Dispose()
        End Try
    End Function
    Private Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim decrypted As String = ""
        Try
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = System.Security.Cryptography.CipherMode.ECB
            Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateDecryptor
            ' Invalid Base64 and a wrong key that breaks the padding both throw here and land in
            ' the Catch below.
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            decrypted = System.Text.Encoding.UTF8.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return decrypted
        Catch ex As Exception
            ' Every failure is replaced by this fixed message with no inner exception, so callers
            ' cannot see the underlying cause.
            Throw New ApplicationException("Connecion string could not be decrypted.")
        Finally
            AES.Dispose()
            Hash_AES.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns False for blank names without building the list. Otherwise it does the full lookup,
    ''' which queries the database and decrypts every custom setting on each call.
    ''' </summary>
    Public Function ConnectionNameExists(ByRef env As Exact.Core.Environment, name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then
            Return False
        Else
            Return GetConnectionStringByName(env, name) IsNot Nothing
        End If
    End Function

    Public Function GetConnectionStringByName(ByRef env As Exact.Core.Environment, name As String) As ConnectionString
        If String.IsNullOrWhiteSpace(name) Then
            Return Nothing
        Else
            Dim connections As List(Of ConnectionString) = GetConnections(env)
            If connections Is Nothing OrElse connections.Count = 0 Then
                Return Nothing
            Else
                For Each c As ConnectionString In connections
                    ' Case-insensitive, and the first match in GetConnections order wins: Synergy,
                    ' then the Globe entries, then the custom ones. For example, "globe12" finds
                    ' the entry named Globe12.
                    If String.Compare(c.Name, name, True) = 0 Then
                        Return c
                    End If
                Next
                Return Nothing
            End If
        End If
    End Function

    Public Function GetConnectionString(ByRef env As Exact.Core.Environment, Index As Integer) As ConnectionString
        ' Only indexes 1 to 5 exist; for example, 3 reads the custom setting AlreTorConnection3.
        If Index < 1 OrElse Index > 5 Then Return Nothing
        Dim SettingName As String = "AlreTorConnection" & Index.ToString
        Return GetConnectionString(env, SettingName)
    End Function

    Public Function GetConnectionString(ByRef env As Exact.Core.Environment, SettingName As String) As ConnectionString
        'Gets connectionstring from the settings of the environment and decrypts it.

        Dim connectionStringEncrypted As String = env.Setting(SettingType.Custom, SettingName)
        ' A missing or blank setting means the slot is unused, and nothing is logged for it.
        If String.IsNullOrWhiteSpace(connectionStringEncrypted) Then
            Return Nothing
        Else
            Try
                ' The value is a 30-character name field, with trailing spaces trimmed, followed
                ' by the Base64 ciphertext encrypted under that name. If the value is shorter than
                ' 30 characters, Left returns all of it and Substring(30) then throws, which the
                ' Catch below logs.
                Dim ConnectionName As String = Left(connectionStringEncrypted, 30).Trim()
                Dim connectionStringDecrypted As String = DecryptConnectionString(connectionStringEncrypted.Substring(30), ConnectionName)
                ' Always typed Custom, which makes GetDataSet and ExecuteNonQuery use a direct
                ' SqlConnection for it.
                Return New ConnectionString() With {.Name = ConnectionName, .ConnectionString = connectionStringDecrypted, .ConnectionType = ConnectionString.ConnectionTypes.Custom}
            Catch ex As Exception
                Dim msg As String = String.Format("Error reading connectionstring {0}: {1}", SettingName, ex.Message)
                If ex.InnerException IsNot Nothing Then
                    msg &= String.Format(". {0}", ex.InnerException.Message)
                End If
                ' Failures are logged and turned into Nothing, so one bad setting drops only that
                ' slot from GetConnections instead of failing the whole list.
                env.LogError(System.Web.HttpContext.Current, msg)

                Return Nothing
            End Try
        End If
    End Function

    Public Function GetConnections(ByRef env As Exact.Core.Environment) As List(Of ConnectionString)
        'Gets the Globe and AlreTorConnectionStrings and returns them as a list of Custom Connections.
        'Globes
        Dim result As New List(Of ConnectionString)
        ' The Synergy entry carries no connection string because GetDataSet and ExecuteNonQuery
        ' serve it through the environment's own connection.
        result.Add(New ConnectionString() With {.Name = "Synergy", .ConnectionString = "", .ConnectionType = ConnectionString.ConnectionTypes.Synergy})
        ' Each active, back-office-enabled bedrnr value becomes a Globe entry. The result is
        ' indexed as an array from 0 to UBound, and a Nothing result skips this step.
        Dim arr As Object = env.Connection.QueryUnsecure("select bedrnr from bedryf where Active = 1 and BackOfficeEnabled = 1 order by bedrnr", Nothing, CType(2048, EDLQueryOptions), Nothing, -1)
        If arr IsNot Nothing Then
            For i As Integer = 0 To UBound(arr)
                ' For example, bedrnr 12 yields the name Globe12.
                result.Add(New ConnectionString() With {.Name = String.Format("Globe{0}", arr(i)), .ConnectionString = "", .ConnectionType = ConnectionString.ConnectionTypes.Globe})
            Next
        End If
        'Non-Globes
        For i As Integer = 1 To 5
            ' Slots that are blank or fail to decrypt return Nothing and are left out, so the list
            ' can hold fewer than five custom entries.
            Dim conn As ConnectionString = GetConnectionString(env, i)
            If conn IsNot Nothing Then result.Add(conn)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Runs a query on the given Exact.Data connection and returns its DataSet, wrapped as
    ''' cmd.UseTransaction asks. With CommitTransaction False, the Finally block rolls the work back
    ''' after the result is read, even on success.
    ''' </summary>
    Private Function GetDataSet_Exact(ByRef env As Exact.Core.Environment, ByRef cmd As ExecuteQueryCommand, ByRef connToUse As EDLConnection) As DataSet
        Dim DateTimeNow As DateTime = DateTime.Now
        ' The prefix comes from the current second: an even second gives EQ; otherwise a multiple
        ' of 3 gives EM, of 5 gives ET, of 7 gives EN, and any other second gives EA.
        Dim transactionPrefix As String = If(DateTimeNow.Second Mod 2 = 0, "EQ", If(DateTimeNow.Second Mod 3 = 0, "EM", If(DateTimeNow.Second Mod 5 = 0, "ET", If(DateTimeNow.Second Mod 7 = 0, "EN", "EA"))))
        ' Second 10 gives EQ plus an 18-digit timestamp, 20 characters in all. Second 9 gives EM
        ' plus the tick count. Second 11 gives EA plus a 32-character GUID hex string, which the
        ' next line cuts to 32 characters.
        Dim randomstring As String = If((DateTimeNow.Second Mod 2 = 0 OrElse DateTimeNow.Second Mod 5 = 0), DateTimeNow.ToString("yyyyMMddHHmmssffff"), If((DateTimeNow.Second Mod 3 = 0 OrElse DateTimeNow.Second Mod 7 = 0), DateTimeNow.Ticks.ToString(), System.Guid.NewGuid().ToString().Replace("-", "")))
        Dim transactionname As String = transactionPrefix & randomstring
        ' SQL Server limits transaction names to 32 characters.
        If Len(transactionname) > 32 Then transactionname = Left(transactionname, 32)
        Dim tranBegin As String = ""
        Dim tranCommit As String = ""
        Dim tranRollback As String = ""
        Dim ExactTransaction As Exact.Data.EDLTransaction = Nothing

        If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.ExactTransaction Then
            ' Read-uncommitted isolation on the passed connection.
            ExactTransaction = connToUse.CreateTransaction(IsolationLevel.ReadUncommitted)
        ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
            'Set the transaction strings
            If connToUse.QueryUnsecure("select @@TRANCOUNT", Nothing, CType(16, EDLQueryOptions), Nothing, -1) = 0 Then '@@TRANCOUNT == 0 when no transaction yet
                tranBegin = "begin tran " & transactionname
            Else
                tranBegin = "save tran " & transactionname
            End If
            tranCommit = "commit tran " & transactionname
            tranRollback = "rollback tran " & transactionname
            'Begin the transaction
            connToUse.QueryUnsecure(tranBegin, Nothing, CType(0, EDLQueryOptions), Nothing, -1)
        End If

        Try
            Dim ds As DataSet
            If cmd.ParamValues Is Nothing OrElse cmd.ParamValues.Count = 0 Then
                ' Parameters go by position, as an array in ParamValues order.
                ds = connToUse.QueryUnsecure(cmd.Sql, Nothing, CType(8192, EDLQueryOptions), Nothing, -1)
            Else
                ds = connToUse.QueryUnsecure(cmd.Sql, cmd.ParamValues.ToArray, CType(8192, EDLQueryOptions), Nothing, -1)
            End If
            'Commit the transaction
            If cmd.CommitTransaction Then
                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.ExactTransaction Then
                    If ExactTransaction IsNot Nothing Then ExactTransaction.Commit()
                ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                    ' Only a transaction begun here is committed; a savepoint is left for the
                    ' outer transaction to commit or roll back.
                    If tranBegin.StartsWith("begin tran") Then connToUse.QueryUnsecure(tranCommit, Nothing, CType(0, EDLQueryOptions), Nothing, -1)
                End If
            End If
            Return ds
        Catch ex As Exception
            'Rollback the transaction
            If cmd.CommitTransaction Then
                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.ExactTransaction Then
                    If ExactTransaction IsNot Nothing Then ExactTransaction.Rollback()
                ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                    connToUse.QueryUnsecure(tranRollback, Nothing, CType(0, EDLQueryOptions), Nothing, -1)
                End If
            End If
            Throw
        Finally
            ' Also runs after success: with CommitTransaction False the statement's effects never
            ' persist, while the DataSet already obtained still holds its rows.
            If Not cmd.CommitTransaction Then
                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.ExactTransaction Then
                    ExactTransaction.Rollback()
                ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                    connToUse.QueryUnsecure(tranRollback, Nothing, CType(0, EDLQueryOptions), Nothing, -1)
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Handles transactions the same way as GetDataSet_Exact but runs the statement with
    ''' ExecUnsecure and returns nothing. The name generation and the commit and rollback rules
    ''' match that method line for line, so any change must be made in both.
    ''' </summary>
    Private Sub ExecuteNonQuery_Exact(ByRef env As Exact.Core.Environment, ByRef cmd As ExecuteQueryCommand, ByRef connToUse As EDLConnection)
        Dim DateTimeNow As DateTime = DateTime.Now
        Dim transactionPrefix As String = If(DateTimeNow.Second Mod 2 = 0, "EQ", If(DateTimeNow.Second Mod 3 = 0, "EM", If(DateTimeNow.Second Mod 5 = 0, "ET", If(DateTimeNow.Second Mod 7 = 0, "EN", "EA"))))
        Dim randomstring As String = If((DateTimeNow.Second Mod 2 = 0 OrElse DateTimeNow.Second Mod 5 = 0), DateTimeNow.ToString("yyyyMMddHHmmssffff"), If((DateTimeNow.Second Mod 3 = 0 OrElse DateTimeNow.Second Mod 7 = 0), DateTimeNow.Ticks.ToString(), System.Guid.NewGuid().ToString().Replace("-", "")))
        Dim transactionname As String = transactionPrefix & randomstring
        If Len(transactionname) > 32 Then transactionname = Left(transactionname, 32)
        Dim tranBegin As String = ""
        Dim tranCommit As String = ""
        Dim tranRollback As String = ""
        Dim ExactTransaction As Exact.Data.EDLTransaction = Nothing

        If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.ExactTransaction Then
            ExactTransaction = connToUse.CreateTransaction(IsolationLevel.ReadUncommitted)
        ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
            'Set the transaction strings
            If connToUse.QueryUnsecure("select @@TRANCOUNT", Nothing, CType(16, EDLQueryOptions), Nothing, -1) = 0 Then '@@TRANCOUNT == 0 when no transaction yet
                tranBegin = "begin tran " & transactionname
            Else
                tranBegin = "save tran " & transactionname
            End If
            tranCommit = "commit tran " & transactionname
            tranRollback = "rollback tran " & transactionname
            'Begin the transaction
            connToUse.QueryUnsecure(tranBegin, Nothing, CType(0, EDLQueryOptions), Nothing, -1)
        End If

        Try
            If cmd.ParamValues Is Nothing OrElse cmd.ParamValues.Count = 0 Then
                ' ParamNames is ignored here; the values go in list order.
                connToUse.ExecUnsecure(cmd.Sql, Nothing, CType(0, EDLQueryOptions), Nothing, -1)
            Else
                connToUse.ExecUnsecure(cmd.Sql, cmd.ParamValues.ToArray, CType(0, EDLQueryOptions), Nothing, -1)
            End If

            'Commit the transaction
            If cmd.CommitTransaction Then
                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.ExactTransaction Then
                    If ExactTransaction IsNot Nothing Then ExactTransaction.Commit()
                ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                    If tranBegin.StartsWith("begin tran") Then connToUse.QueryUnsecure(tranCommit, Nothing, CType(0, EDLQueryOptions), Nothing, -1)
                End If
            End If
        Catch ex As Exception
            'Rollback the transaction
            If cmd.CommitTransaction Then
                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.ExactTransaction Then
                    If ExactTransaction IsNot Nothing Then ExactTransaction.Rollback()
                ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                    connToUse.QueryUnsecure(tranRollback, Nothing, CType(0, EDLQueryOptions), Nothing, -1)
                End If
            End If
            Throw
        Finally
            ' Rolls back on success as well when CommitTransaction is False, matching
            ' GetDataSet_Exact.
            If Not cmd.CommitTransaction Then
                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.ExactTransaction Then
                    ExactTransaction.Rollback()
                ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                    connToUse.QueryUnsecure(tranRollback, Nothing, CType(0, EDLQueryOptions), Nothing, -1)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens a fresh SqlConnection from the decrypted connection string held in cmd.Connection, so
    ''' any transaction lives only as long as this call.
    ''' </summary>
    Private Function GetDataSet_Sql(ByRef cmd As ExecuteQueryCommand) As DataSet
        Dim ConnectionString As String = cmd.Connection.ConnectionString
        Dim CommandText As String = cmd.Sql

        Dim TransactionString As String = "Easy" & System.Guid.NewGuid().ToString().Replace("-", "")
        ' "Easy" plus 32 hex digits is 36 characters; keeping the first 32 fits SQL Server's limit
        ' on transaction names.
        TransactionString = TransactionString.Substring(0, 32)
        Dim tranBegin As String = "begin tran " & TransactionString
        Dim tranCommit As String = "commit tran " & TransactionString
        Dim tranRollback As String = "rollback tran " & TransactionString

        Using conX As New SqlConnection(ConnectionString)
            conX.Open()
            Dim transaction As SqlTransaction = Nothing
            Try
                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                    ' A named SqlClient transaction. SqlClient requires each command on this
                    ' connection to carry it, which is why it is assigned to the command below.
                    transaction = conX.BeginTransaction(TransactionString)
                ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                    ' In the text-based variant, begin tran runs as its own batch and leaves the
                    ' transaction open on the connection for the commands that follow.
                    Dim cmdX As New SqlCommand(tranBegin, conX)
                    cmdX.ExecuteNonQuery()
                End If
                Dim cmd_Exec = New SqlCommand(CommandText, conX)
                ' Parameters are added only when both lists are present, non-empty and of equal
                ' length; any mismatch runs the SQL with no parameters.
                If cmd.ParamValues IsNot Nothing AndAlso cmd.ParamValues.Count > 0 AndAlso cmd.ParamNames IsNot Nothing AndAlso cmd.ParamNames.Count > 0 AndAlso cmd.ParamValues.Count = cmd.ParamNames.Count Then
                    For i As Integer = 0 To cmd.ParamValues.Count - 1
                        cmd_Exec.Parameters.AddWithValue(cmd.ParamNames(i), cmd.ParamValues(i))
                    Next
                End If

                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                    cmd_Exec.Transaction = transaction
                End If
                Dim da = New SqlDataAdapter(cmd_Exec)
                Dim ds As New DataSet
                ' Fill adds one table for each result set the SQL returns.
                da.Fill(ds)
                da.Dispose()
                'Commit the transaction
                If cmd.CommitTransaction Then
                    If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                        If transaction IsNot Nothing Then transaction.Commit()
                    ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                        Dim cmdX = New SqlCommand(tranCommit, conX)
                        cmdX.ExecuteNonQuery()
                    End If
                Else
                    If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                        If transaction IsNot Nothing Then transaction.Rollback()
                    ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                        Dim cmdX = New SqlCommand(tranRollback, conX)
                        cmdX.ExecuteNonQuery()
                    End If
                End If

                Return ds
            Catch ex As Exception
                'Rollback the transaction
                If Not cmd.CommitTransaction Then
                    If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                        If transaction IsNot Nothing Then transaction.Rollback()
                    ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                        Dim cmdX = New SqlCommand(tranRollback, conX)
                        cmdX.ExecuteNonQuery()
                    End If
                End If
                Throw
            Finally
                ' Closes the connection even after errors; Using disposes it again at End Using.
                If conX.State = ConnectionState.Open Then conX.Close()
                conX.Dispose()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Mirrors GetDataSet_Sql but runs the statement with ExecuteNonQuery and discards the
    ''' affected-row count. Transaction naming, parameter handling and the commit rules are the
    ''' same.
    ''' </summary>
    Private Sub ExecuteNonQuery_Sql(ByRef cmd As ExecuteQueryCommand)
        Dim TransactionString As String = "Easy" & System.Guid.NewGuid().ToString().Replace("-", "")
        TransactionString = TransactionString.Substring(0, 32)
        Dim tranBegin As String = "begin tran " & TransactionString
        Dim tranCommit As String = "commit tran " & TransactionString
        Dim tranRollback As String = "rollback tran " & TransactionString

        Using conX As New SqlConnection(cmd.Connection.ConnectionString)
            conX.Open()

            Dim transaction As SqlTransaction = Nothing
            Try
                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                    transaction = conX.BeginTransaction(TransactionString)
                ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                    Dim cmdX As New SqlCommand(tranBegin, conX)
                    cmdX.ExecuteNonQuery()
                End If
                Dim cmd_Exec = New SqlCommand(cmd.Sql, conX)
                If cmd.ParamValues IsNot Nothing AndAlso cmd.ParamValues.Count > 0 AndAlso cmd.ParamNames IsNot Nothing AndAlso cmd.ParamNames.Count > 0 AndAlso cmd.ParamValues.Count = cmd.ParamNames.Count Then
                    For i As Integer = 0 To cmd.ParamValues.Count - 1
                        cmd_Exec.Parameters.AddWithValue(cmd.ParamNames(i), cmd.ParamValues(i))
                    Next
                End If

                If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                    cmd_Exec.Transaction = transaction
                End If
                cmd_Exec.ExecuteNonQuery()
                'Commit the transaction
                If cmd.CommitTransaction Then
                    If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                        If transaction IsNot Nothing Then transaction.Commit()
                    ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                        Dim cmdX = New SqlCommand(tranCommit, conX)
                        cmdX.ExecuteNonQuery()
                    End If
                Else
                    ' Rolls back when CommitTransaction is False, so a non-committing call leaves
                    ' the database unchanged.
                    If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                        If transaction IsNot Nothing Then transaction.Rollback()
                    ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                        Dim cmdX = New SqlCommand(tranRollback, conX)
                        cmdX.ExecuteNonQuery()
                    End If
                End If
            Catch ex As Exception
                'Rollback the transaction
                If Not cmd.CommitTransaction Then
                    If cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlConnectionTransaction Then
                        If transaction IsNot Nothing Then transaction.Rollback()
                    ElseIf cmd.UseTransaction = ExecuteQueryCommand.TransactionTypes.SqlQueryTransaction Then
                        Dim cmdX = New SqlCommand(tranRollback, conX)
                        cmdX.ExecuteNonQuery()
                    End If
                End If
                Throw
            Finally
                If conX.State = ConnectionState.Open Then conX.Close()
                conX.Dispose()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing command or connection instead of throwing.
    ''' </summary>
    Public Function GetDataSet(ByRef env As Exact.Core.Environment, ByRef cmd As ExecuteQueryCommand) As DataSet
        If cmd Is Nothing OrElse cmd.Connection Is Nothing Then
            Return Nothing
        End If

        If cmd.Connection.ConnectionType = ConnectionString.ConnectionTypes.Synergy Then
            Return GetDataSet_Exact(env, cmd, env.Connection)
        ElseIf cmd.Connection.ConnectionType = ConnectionString.ConnectionTypes.Globe Then
            ' Globe commands run on the back-office connection for cmd.Connection.Division.
            Return GetDataSet_Exact(env, cmd, env.BackOffice(cmd.Connection.Division).Connection)
        Else
            ' Custom and any other type go through a direct SqlConnection.
            Return GetDataSet_Sql(cmd)
        End If
    End Function

    ''' <summary>
    ''' Routes the same way as GetDataSet; a missing command or connection returns without doing
    ''' anything.
    ''' </summary>
    Public Sub ExecuteNonQuery(ByRef env As Exact.Core.Environment, ByRef cmd As ExecuteQueryCommand)
        If cmd Is Nothing OrElse cmd.Connection Is Nothing Then
            Return
        End If

        If cmd.Connection.ConnectionType = ConnectionString.ConnectionTypes.Synergy Then
            ExecuteNonQuery_Exact(env, cmd, env.Connection)
        ElseIf cmd.Connection.ConnectionType = ConnectionString.ConnectionTypes.Globe Then
            ExecuteNonQuery_Exact(env, cmd, env.BackOffice(cmd.Connection.Division).Connection)
        Else
            ExecuteNonQuery_Sql(cmd)
        End If
    End Sub
End Class
