' Reads and writes which humres employees take part in calendar and e-mail synchronisation,
' together with the per-user calendar and mailbox data kept as XML in GarlaLixHumres. The flag
' column names come from Settings.GetColumnName_Calendar and GetColumnName_Email, and when a name
' is blank each reader returns False or Nothing without querying. The Get methods build filtered
' queries with QueryBuilder and deserialize the XML columns into User objects. The Save methods
' serialize those objects back and write one statement per user, inserting or updating by LinkID,
' through the connection and environment stored by the constructor.
Imports Exact.Core
Imports Exact.Data
Imports GarlaTor.General
Imports GarlaLix.General.Models

Namespace Queries
    ''' <summary>
    ''' Finds the humres employees who take part in calendar or e-mail sync. Their choices are
    ''' stored in GarlaLixHumres, keyed by LinkID = res_id.
    ''' </summary>
    Public Class UserQuery
        Private env As Environment
        Private conn As EDLConnection

        Public Sub New(ByRef env As Environment, ByRef conn As EDLConnection)
            Me.env = env
            Me.conn = conn
        End Sub

        ''' <summary>
        ''' True only when a humres row exists for UserId with the calendar flag column equal to 1.
        ''' The query selects the constant 1, so any returned value counts, and no row gives Nothing
        ''' and thus False.
        ''' </summary>
        Public Function SynchronizeCalendarForUser(UserId As Integer) As Boolean
            Dim fieldName As String = Settings.GetColumnName_Calendar(env)

            If String.IsNullOrWhiteSpace(fieldName) Then
                Return False
            End If

            Dim qryHumres As New QueryBuilder(conn)

            With qryHumres
                .Select = "1"
                .From = "humres"
                .AppendWhereParameter("res_id", 1)
                .AppendWhere(fieldName, 1)
            End With

            ' UserId is passed as the query parameter for res_id.
            Dim data = conn.Query(qryHumres, UserId, EDLQueryOptions.SingleValue)

            If data Is Nothing Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Unlike the calendar check, this selects the flag value itself. It returns False both
        ''' when no row exists and when the returned value is false.
        ''' </summary>
        Public Function SynchronizeEmailForUser(UserId As Integer) As Boolean
            Dim fieldName As String = Settings.GetColumnName_Email(env)

            If String.IsNullOrWhiteSpace(fieldName) Then
                Return False
            End If

            Dim qryHumres As New QueryBuilder(conn)

            With qryHumres
                .Select = fieldName
                .From = "humres"
                .AppendWhereParameter("res_id", 1)
            End With

            Dim data = conn.Query(qryHumres, UserId, EDLQueryOptions.SingleValue)

            If data Is Nothing OrElse Not data Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Each returned user has calendar flag 1 and a mail ending in the company calendar domain.
        ''' A ForSpecificUser greater than 0 narrows the result to that res_id, while 0 (the
        ''' default) or a negative value returns all matching users. Returns Nothing when the flag
        ''' column name is blank or no rows come back.
        ''' </summary>
        Public Function GetUsersForCalendar(Optional ForSpecificUser As Integer = 0) As List(Of User)
            Dim fieldName As String = Settings.GetColumnName_Calendar(env)

            If String.IsNullOrWhiteSpace(fieldName) Then
                Return Nothing
            End If

            Dim domain As String = env.Setting(SettingType.Company, "GarlaLixCalEmailDomain", "")
            Dim qryHumres As New QueryBuilder(conn)

            With qryHumres
                .Select = "h.res_id, h.fullname, h.mail, o.Calendars"
                .From = "humres h"
                ' The left join keeps employees who have no GarlaLixHumres row yet. Their
                ' Calendars column is empty, so Calendar stays Nothing.
                .AppendFrom(JoinType.LeftJoin, "GarlaLixHumres o", "o.LinkID = h.res_id")
                .AppendWhere(String.Format("h.{0}", fieldName), 1)
                .AppendWhere("h.mail", Operators.NotLike, Nothing)
                ' The pattern is % followed by the domain setting, so only mails ending in that
                ' domain match. With the default empty setting the pattern is a bare %, and the
                ' domain check passes any mail value.
                .AppendWhere("h.mail", Operators.Like, "%" & domain)

                If ForSpecificUser > 0 Then
                    .AppendWhere("h.res_id", ForSpecificUser)
                End If
            End With

            Dim data = conn.Query(qryHumres)

            If data Is Nothing Then
                Return Nothing
            End If

            Dim result As New List(Of User)

            For I = 0 To UBound(data)
                Dim user As New User With {
                    .Id = data(I, 0),
                    .FullName = data(I, 1),
                    .EMail = data(I, 2)
                }

                ' Column 3 holds the Calendars XML, which is deserialized into a UserCalendar.
                ' Positions 0 to 3 follow the order of the Select text above.
                If Not String.IsNullOrWhiteSpace(data(I, 3)) Then
                    user.Calendar = Serializers.Xml2Object(Of UserCalendar)(data(I, 3))
                End If

                result.Add(user)
            Next

            Return result
        End Function

        Public Function GetUsersForEmail(Optional ForSpecificUser As Integer = 0) As List(Of User)
            Dim fieldName As String = Settings.GetColumnName_Email(env)

            If String.IsNullOrWhiteSpace(fieldName) Then
                Return Nothing
            End If

            ' The e-mail list is filtered by its own domain setting, separate from the calendar
            ' one, so the two lists can differ for the same employee.
            Dim domain As String = env.Setting(SettingType.Company, "GarlaLixEmailEmailDomain", "")
            Dim qryHumres As New QueryBuilder(conn)

            With qryHumres
                .Select = "h.res_id, h.fullname, h.mail, o.MailBoxes, o.MailBoxesOut"
                .From = "humres h"
                .AppendFrom(JoinType.LeftJoin, "GarlaLixHumres o", "o.LinkID = h.res_id")
                .AppendWhere(String.Format("h.{0}", fieldName), 1)
                .AppendWhere("h.mail", Operators.NotLike, Nothing)
                .AppendWhere("h.mail", Operators.Like, "%" & domain)

                If ForSpecificUser > 0 Then
                    .AppendWhere("h.res_id", ForSpecificUser)
                End If
            End With

            Dim data = conn.Query(qryHumres)

            If data Is Nothing Then
                Return Nothing
            End If

            Dim result As New List(Of User)

            For I = 0 To UBound(data)
                Dim user As New User With {
                    .Id = data(I, 0),
                    .FullName = data(I, 1),
                    .EMail = data(I, 2)
                }

                ' MailBoxes and MailBoxesOut are deserialized independently, so a user can end up
                ' with one list set and the other left Nothing.
                If Not String.IsNullOrWhiteSpace(data(I, 3)) Then
                    user.MailFolders = Serializers.Xml2Object(Of List(Of UserMailBox))(data(I, 3))
                End If

                If Not String.IsNullOrWhiteSpace(data(I, 4)) Then
                    user.MailFoldersOut = Serializers.Xml2Object(Of List(Of UserMailBox))(data(I, 4))
                End If

                result.Add(user)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Employees whose calendar flag is 0, with emp_type E, emp_stat A, and mail in the
        ''' calendar domain. No GarlaLixHumres data is loaded.
        ''' </summary>
        Public Function GetUsersWithoutCalendar() As List(Of User)
            Dim fieldName As String = Settings.GetColumnName_Calendar(env)

            If String.IsNullOrWhiteSpace(fieldName) Then
                Return Nothing
            End If

            Dim domain As String = env.Setting(SettingType.Company, "GarlaLixCalEmailDomain", "")
            Dim qryHumres As New QueryBuilder(conn)

            With qryHumres
                .Select = "h.res_id, h.fullname, h.mail"
                .From = "humres h"
                ' Flag 0 is the complement of the calendar list's filter on 1, so an employee
                ' whose flag holds any other value appears in neither list.
                .AppendWhere(String.Format("h.{0}", fieldName), 0)
                .AppendWhere("h.mail", Operators.NotLike, Nothing)
                .AppendWhere("h.mail", Operators.Like, "%" & domain)
                .AppendWhere("emp_type", "E")
                .AppendWhere("emp_stat", "A")
            End With

            Dim data = conn.Query(qryHumres)

            If data Is Nothing Then
                Return Nothing
            End If

            Dim result As New List(Of User)

            For I = 0 To UBound(data)
                Dim user As New User With {
                    .Id = data(I, 0),
                    .FullName = data(I, 1),
                    .EMail = data(I, 2)
                }

                result.Add(user)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Writes each user's Calendar as XML, one statement per user. The existence check on
        ''' LinkID picks insert for a new employee and update otherwise. Users whose Calendar is
        ''' Nothing are skipped, so their stored Calendars value is left as it was rather than
        ''' cleared, and an empty list runs no statement.
        ''' </summary>
        Public Sub SaveUsersForCalendar(ByRef users As List(Of User))
            Dim SQL As String = "if not exists(select * from GarlaLixHumres where LinkID = @P1)" & vbCrLf &
                        vbTab & "insert into GarlaLixHumres(LinkID, Calendars) values(@P1, @P2)" & vbCrLf &
                    "else" & vbCrLf &
                        vbTab & "update GarlaLixHumres set Calendars = @P2 where LinkID = @P1"

            For Each user As User In users
                If Not (user.Calendar Is Nothing) Then
                    Dim xml = Serializers.Object2Xml(user.Calendar, True)

                    ' Parameters bind in array order: user.Id to @P1 and the XML to @P2.
                    conn.ExecUnsecure(SQL, New Object() {user.Id, xml})
                End If
            Next
        End Sub


        ''' <summary>
        ''' Uses the same insert-or-update pattern as SaveUsersForCalendar, but writes both mailbox
        ''' columns together.
        ''' </summary>
        Public Sub SaveUsersForEmail(ByRef users As List(Of User))
            Dim SQL As String = "if not exists(select * from GarlaLixHumres where LinkID = @P1)" & vbCrLf &
                            vbTab & "insert into GarlaLixHumres(LinkID, MailBoxes, MailboxesOut) " &
                            "values(@P1, @P2, @P3)" & vbCrLf &
                        "else" & vbCrLf &
                            vbTab &
                            "update GarlaLixHumres set MailBoxes = @P2, MailBoxesOut = @P3 where LinkID = @P1"

            For Each user As User In users
                ' Only MailFolders gates the write, so MailFoldersOut is serialized and stored
                ' with it whatever its value. A user with MailFoldersOut set but MailFolders
                ' Nothing is not saved at all.
                If Not (user.MailFolders Is Nothing) Then
                    Dim xmlMailFolders = Serializers.Object2Xml(user.MailFolders, True)
                    Dim xmlMailFoldersOut = Serializers.Object2Xml(user.MailFoldersOut, True)

                    ' Parameters bind in array order: Id to @P1, the MailBoxes XML to @P2 and the
                    ' MailBoxesOut XML to @P3.
                    conn.ExecUnsecure(SQL, New Object() {user.Id, xmlMailFolders, xmlMailFoldersOut})
                End If
            Next
        End Sub

    End Class
End Namespace
