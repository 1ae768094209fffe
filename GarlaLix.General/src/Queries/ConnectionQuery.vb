' Stores and reads two channels of connection settings, calendar and e-mail, each in its own named
' row of GarlaLixConnections. Both the connection info and the auth token are serialized to XML
' and encrypted under a key chosen per channel and per column. Every read or save first resolves
' the channel's row ID through GetConnectionsRecordID, which inserts a blank row when none exists,
' so later updates target a row that is there. Saving connection info also nulls the stored token
' whenever the credentials differ from the stored ones.
Imports GarlaLix.General.Models.Settings
Namespace Queries
''' <summary>
''' Keeps one row per connection in GarlaLixConnections, holding the connection info and the
''' access token as encrypted XML. Calendar and e-mail use separate rows and separate keys.
''' </summary>
Public Class ConnectionQuery

    Private env As Exact.Core.Environment
    Private conn As Exact.Data.EDLConnection

    Public Sub New(ByRef env As Exact.Core.Environment, ByRef conn As Exact.Data.EDLConnection)
        Me.env = env
        Me.conn = conn
    End Sub

    ''' <summary>
    ''' GetConnectionsRecordID finds rows by these names, so renaming one leaves existing rows
    ''' unmatched and a new blank row gets created.
    ''' </summary>
    Private Const CONNECTION_NAME_CALENDAR As String = "Calendar"
    Private Const CONNECTION_NAME_EMAIL As String = "E-mail"

    ''' <summary>
    ''' One key per channel and column; every read and write picks its key with the same IsEmail
    ''' test as the row name, so key and row must stay paired.
    ''' </summary>
    Private Const PASS_KEY_CONNECTION_CALENDAR As String = "Key_DK_Connection"
    Private Const PASS_KEY_TOKEN_CALENDAR As String = "Key_DK_Token"
    Private Const PASS_KEY_CONNECTION_EMAIL As String = "Key_DK_Connection_Email"
    Private Const PASS_KEY_TOKEN_EMAIL As String = "Key_DK_Token_Email"

    ' Inserts a default record into the GarlaLixConnections table if it does not exist
    ' This record is used to store the connection info and token for the application
    Private Sub InsertEmptyRecord(IsEmail As Boolean)
        Dim passKeyConnection As String = If(IsEmail, PASS_KEY_CONNECTION_EMAIL, PASS_KEY_CONNECTION_CALENDAR)
        Dim passKeyToken As String = If(IsEmail, PASS_KEY_TOKEN_EMAIL, PASS_KEY_TOKEN_CALENDAR)
        Dim connectionName As String = If(IsEmail, CONNECTION_NAME_EMAIL, CONNECTION_NAME_CALENDAR)

        Dim encryptedConnectionInfo As String = EncryptionHelper.EncryptValue(GarlaTor.General.Serializers.Object2Xml(Of GarlaLix.General.Models.Settings.ConnectionInfo)(
            New GarlaLix.General.Models.Settings.ConnectionInfo With {
                    .ClientId = "",
                    .ClientSecret = "",
                    .TenantId = ""
            }, True), passKeyConnection, conn)
        ' Both dates lie a year in the past, so the blank token already carries an expired
        ' expiration date; GetAuthToken builds the same placeholder for empty or legacy values.
        Dim encryptedAuthToken As String = EncryptionHelper.EncryptValue(GarlaTor.General.Serializers.Object2Xml(Of GarlaLix.General.Models.Settings.AuthToken)(
            New GarlaLix.General.Models.Settings.AuthToken With {
                    .access_token = "",
                    .expires_in = 0,
                    .ext_expires_in = 0,
                    .token_creation_date = Date.Now.AddYears(-1),
                    .token_expiration_date = Date.Now.AddYears(-1),
                    .token_type = ""
            }, True), passKeyToken, conn)

        ' ID is not set here; GetConnectionsRecordID reads it back by Name after the insert.
        Dim ib As New Exact.Data.InsertBuilder(conn) With {
            .Table = "GarlaLixConnections"
        }
        ib.AppendField("Name", connectionName)
        ib.AppendField("ConnectionInfo", encryptedConnectionInfo)
        ib.AppendField("AuthToken", encryptedAuthToken)

        conn.Exec(ib)
    End Sub

    ''' <summary>
    ''' If the query returns Nothing, a ConnectionInfo with empty ClientId, ClientSecret and
    ''' TenantId is returned instead of decrypting.
    ''' </summary>
    Private Function GetConnectionInfo(IsEmail As Boolean) As GarlaLix.General.Models.Settings.ConnectionInfo

        Dim passKeyConnection As String = If(IsEmail, PASS_KEY_CONNECTION_EMAIL, PASS_KEY_CONNECTION_CALENDAR)

        Dim connInfo As GarlaLix.General.Models.Settings.ConnectionInfo = Nothing
        Dim recordId = GetConnectionsRecordID(IsEmail)
        Dim result = conn.QueryUnsecure($"select top 1 ConnectionInfo from GarlaLixConnections where ID = @P1", recordId, Exact.Data.EDLQueryOptions.PreferNoLocking)
        If result Is Nothing Then
            connInfo = New GarlaLix.General.Models.Settings.ConnectionInfo With {
                    .ClientId = "",
                    .ClientSecret = "",
                    .TenantId = ""
            }
        Else
            ' Deserialize from XmlText
            connInfo = GarlaTor.General.Serializers.Xml2Object(Of GarlaLix.General.Models.Settings.ConnectionInfo)(EncryptionHelper.DecryptValue(result, passKeyConnection, conn))

            ' Backward compatibility: if data was stored with legacy encryption, re-save it with the current encryption
            If EncryptionHelper.IsLegacyFormat(result) AndAlso connInfo IsNot Nothing Then
                ' The value was just decrypted, so saving the same fields rewrites it in the
                ' current format, and the token is kept because the stored copy compares equal.
                ' Any error here is swallowed and the decrypted info is still returned.
                Try
                    SaveConnectionInfo(connInfo, IsEmail)
                Catch ex As Exception
                End Try
            End If
        End If
        Return connInfo
    End Function

    Public Function GetConnectionInfoCalendar() As GarlaLix.General.Models.Settings.ConnectionInfo
        Return GetConnectionInfo(False)
    End Function

    Public Function GetConnectionInfoEmail() As GarlaLix.General.Models.Settings.ConnectionInfo
        Return GetConnectionInfo(True)
    End Function

    ''' <summary>
    ''' Encrypts and writes the info to the channel's row; GetConnectionsRecordID runs first, so the
    ''' row is created if missing.
    ''' </summary>
    Private Sub SaveConnectionInfo(ByRef info As GarlaLix.General.Models.Settings.ConnectionInfo, IsEmail As Boolean)
        Dim passKeyConnection As String = If(IsEmail, PASS_KEY_CONNECTION_EMAIL, PASS_KEY_CONNECTION_CALENDAR)
        Dim recordId = GetConnectionsRecordID(IsEmail)
        ' Invalidate token only if TenantId, ClientId or ClientSecret changed (check before saving)
        Dim prevInfo As GarlaLix.General.Models.Settings.ConnectionInfo = ReadStoredConnectionInfo(recordId, passKeyConnection)
        Dim clearToken As Boolean
        ' TenantId and ClientId are compared trimmed and case-insensitively, ClientSecret exactly,
        ' with Nothing counting as empty. Example: stored TenantId "Abc" and new " abc " match,
        ' but secret "x" against "X" differs and clears the token. A missing or unreadable stored
        ' copy also clears it.
        If prevInfo IsNot Nothing AndAlso
                String.Compare(If(prevInfo.TenantId, "").Trim, If(info.TenantId, "").Trim, True) = 0 AndAlso
                String.Compare(If(prevInfo.ClientId, "").Trim, If(info.ClientId, "").Trim, True) = 0 AndAlso
                String.Compare(If(prevInfo.ClientSecret, ""), If(info.ClientSecret, ""), False) = 0 Then
            clearToken = False
        Else
            clearToken = True
        End If

        Dim encryptedInfo As String = EncryptionHelper.EncryptValue(GarlaTor.General.Serializers.Object2Xml(Of GarlaLix.General.Models.Settings.ConnectionInfo)(info, True), passKeyConnection, conn)

        Dim ub As New Exact.Data.UpdateBuilder(conn) With {
            .Table = "GarlaLixConnections"
        }
        ub.AppendSetValue("ConnectionInfo", encryptedInfo)
        If clearToken Then
            ' Writes NULL to AuthToken; GetAuthToken then returns its expired placeholder until
            ' SaveAuthToken stores a new token.
            ub.AppendSetValue("AuthToken", CType(Nothing, Exact.Data.QueryBuilder))
        End If
        ub.AppendSetValue("SysModified", Date.Now)
        ub.AppendWhere("ID", recordId)
        conn.Exec(ub)
    End Sub

    ' Returns the stored connection info for the given record and pass key, or Nothing on failure
    Private Function ReadStoredConnectionInfo(recordID As Integer, passKey As String) As GarlaLix.General.Models.Settings.ConnectionInfo
        Dim storedXml As String
        Try
            Dim storedResult = conn.QueryUnsecure($"select top 1 ConnectionInfo from GarlaLixConnections where ID = @P1", recordID, Exact.Data.EDLQueryOptions.PreferNoLocking)
            ' A NULL, empty or blank column gives Nothing, which SaveConnectionInfo treats as
            ' changed credentials.
            If storedResult Is Nothing OrElse TypeOf storedResult Is System.DBNull OrElse String.IsNullOrWhiteSpace(CStr(storedResult)) Then
                Return Nothing
            End If
            storedXml = EncryptionHelper.DecryptValue(CStr(storedResult), passKey, conn)
            Return GarlaTor.General.Serializers.Xml2Object(Of GarlaLix.General.Models.Settings.ConnectionInfo)(storedXml)
        Catch ex As Exception
            ' Decryption or deserialization failures also give Nothing instead of an exception, so
            ' an unreadable stored value does not stop a save.
            Return Nothing
        End Try
    End Function

    Public Sub SaveConnectionInfoCalendar(ByRef info As GarlaLix.General.Models.Settings.ConnectionInfo)
        SaveConnectionInfo(info, False)
    End Sub

    Public Sub SaveConnectionInfoEmail(ByRef info As GarlaLix.General.Models.Settings.ConnectionInfo)
        SaveConnectionInfo(info, True)
    End Sub


    Private Function GetAuthToken(IsEmail As Boolean) As GarlaLix.General.Models.Settings.AuthToken
        Dim passKeyToken As String = If(IsEmail, PASS_KEY_TOKEN_EMAIL, PASS_KEY_TOKEN_CALENDAR)
        Dim authToken As GarlaLix.General.Models.Settings.AuthToken = Nothing
        Dim recordId = GetConnectionsRecordID(IsEmail)
        Dim rtnVal = conn.QueryUnsecure($"select top 1 AuthToken from GarlaLixConnections where ID = @P1",
                recordId,
                Exact.Data.EDLQueryOptions.PreferNoLocking)
        ' A missing, NULL, blank or legacy-format token is not decrypted; the placeholder is
        ' returned instead, so legacy tokens are dropped rather than re-saved, unlike connection
        ' info.
        If rtnVal Is Nothing OrElse TypeOf rtnVal Is System.DBNull OrElse String.IsNullOrWhiteSpace(CStr(rtnVal)) _
           OrElse EncryptionHelper.IsLegacyFormat(CStr(rtnVal)) Then
            authToken = New GarlaLix.General.Models.Settings.AuthToken With {
                .access_token = "",
                .expires_in = 0,
                .ext_expires_in = 0,
                .token_creation_date = Date.Now.AddYears(-1),
                .token_expiration_date = Date.Now.AddYears(-1),
                .token_type = ""
            }
        Else
            authToken = GarlaTor.General.Serializers.Xml2Object(Of GarlaLix.General.Models.Settings.AuthToken)(EncryptionHelper.DecryptValue(CStr(rtnVal), passKeyToken, conn))
        End If
        Return authToken

    End Function

    Public Function GetAuthTokenCalendar() As GarlaLix.General.Models.Settings.AuthToken
        Return GetAuthToken(False)
    End Function

    Public Function GetAuthTokenEmail() As GarlaLix.General.Models.Settings.AuthToken
        Return GetAuthToken(True)
    End Function

    ''' <summary>
    ''' Takes the channel flag directly and overwrites the token without any comparison, also
    ''' stamping SysModified.
    ''' </summary>
    Public Sub SaveAuthToken(ByRef info As GarlaLix.General.Models.Settings.AuthToken, IsEmail As Boolean)
        Dim passKeyToken As String = If(IsEmail, PASS_KEY_TOKEN_EMAIL, PASS_KEY_TOKEN_CALENDAR)
        Dim recordId As Integer = GetConnectionsRecordID(IsEmail)
        Dim encryptedToken = EncryptionHelper.EncryptValue(GarlaTor.General.Serializers.Object2Xml(Of GarlaLix.General.Models.Settings.AuthToken)(info, True), passKeyToken, conn)
        Dim ub As New Exact.Data.UpdateBuilder(conn) With {
            .Table = "GarlaLixConnections"
        }
        ub.AppendSetValue($"AuthToken", encryptedToken)
        ub.AppendSetValue("SysModified", Date.Now)
        ub.AppendWhere("ID", recordId)
        conn.Exec(ub)
    End Sub

    ''' <summary>
    ''' Looks the row up by channel name; on first use it inserts a blank row and queries again.
    ''' Example: a first GetAuthTokenEmail call with no "E-mail" row inserts one with empty info and
    ''' a placeholder token, then returns its new ID.
    ''' </summary>
    Private Function GetConnectionsRecordID(IsEmail As Boolean) As Integer
        Dim connectionName As String = If(IsEmail, CONNECTION_NAME_EMAIL, CONNECTION_NAME_CALENDAR)
        Dim rtnVal = conn.QueryUnsecure($"select top 1 ID from GarlaLixConnections where Name = @P1", connectionName, Exact.Data.EDLQueryOptions.PreferNoLocking)
        If rtnVal Is Nothing Then
            InsertEmptyRecord(IsEmail)

            rtnVal = conn.QueryUnsecure($"select top 1 ID from GarlaLixConnections where Name = @P1", connectionName, Exact.Data.EDLQueryOptions.PreferNoLocking)
        End If
        Return rtnVal
    End Function

End Class
End Namespace
