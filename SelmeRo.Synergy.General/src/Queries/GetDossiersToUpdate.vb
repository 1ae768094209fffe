' Builds status-update descriptions of open dossiers and their signees from request records of two
' configured request types. The constructor resolves both request types from user settings, and
' GetDossiersToUpdate then queries the dossier rows and, for each one, queries its signee rows.
' Query results come back as two-dimensional arrays that are read by column position through the
' two private enums.
Imports SelmeRo.Application.Components.Dossiers.Models
Imports Exact.Core
Imports Exact.Data
Namespace Queries

    Public Class GetDossiersToUpdate
        ''' <summary>
        ''' Each value is a column index into a GetDataDossier result row and must follow that
        ''' query's AppendSelect order, so StiplyID = 3 reads the fourth selected column,
        ''' FreeTextField_15.
        ''' </summary>
        Private Enum DossierFields As Integer
            ID = 0
            HID = 1
            Description = 2
            StiplyID = 3
            LastStatus = 4
            LastStatusDate = 5
            Connectie = 6
        End Enum

        ''' <summary>
        ''' Column indexes into a GetDataSignees result row, in that query's AppendSelect order:
        ''' Email = 3 is the fourth column, the resolved email expression.
        ''' </summary>
        Private Enum SigneeFields As Integer
            ID = 0
            HID = 1
            Name = 2
            Email = 3
            Role = 4
            StiplyID = 5
            LastStatus = 6
            LastStatusDate = 7
        End Enum

        Private ReadOnly env As Exact.Core.Environment
        Private ReadOnly conn As EDLConnection
        Private ReadOnly RequestType_Dossier As Integer
        Private ReadOnly RequestType_Signee As Integer
        Private ReadOnly ValidationOnly As Boolean = False

        Public Sub New(ByRef env As Exact.Core.Environment, Optional ValidationMode As Boolean = False)
            Me.env = env
            Me.conn = env.Connection
            Me.ValidationOnly = ValidationMode
            ' Both settings default to 0 when unset, and the check below rejects any value under
            ' 1, so both types must be configured before the class can be constructed.
            RequestType_Dossier = CInt(env.Setting(SettingType.UserChosen, "AlreTorSelmeRoReqTypeDossier", 0))
            RequestType_Signee = CInt(env.Setting(SettingType.UserChosen, "AlreTorSelmeRoReqTypeSigner", 0))

            If RequestType_Dossier < 1 OrElse RequestType_Signee < 1 Then Throw New Exception("Missing Settings")
        End Sub

        ''' <summary>
        ''' An ID takes precedence over an HID; with neither, every open dossier of the configured
        ''' type is returned.
        ''' </summary>
        Public Function GetDossiersToUpdate(Optional ID As String = "", Optional HID As Integer = 0) As List(Of StatusUpdateDossierInfo)
            Dim DossiersInfo As Object = GetDataDossier(ID, HID)

            ' When the query returns Nothing, the caller gets Nothing rather than an empty list.
            If DossiersInfo Is Nothing Then
                Return Nothing
            End If

            Dim result As New List(Of StatusUpdateDossierInfo)

            ' UBound without a dimension argument gives the upper bound of the first dimension,
            ' which indexes the result rows.
            For i As Integer = 0 To UBound(DossiersInfo)
                Dim dossier As New StatusUpdateDossierInfo With {
                  .ID = DossiersInfo(i, DossierFields.StiplyID),
                  .Title = DossiersInfo(i, DossierFields.Description),
                  .ExternalKey = DossiersInfo(i, DossierFields.HID),
                  .LastStatus = DossiersInfo(i, DossierFields.LastStatus),
                  .LastStatusDate = DossiersInfo(i, DossierFields.LastStatusDate),
                  .Signees = New List(Of StatusUpdateDossierInfoSignee),
                  .ConnectionId = DossiersInfo(i, DossierFields.Connectie)
                }

                ' The dossier's own ID (column 0) links it to its signees, which reference it
                ' through RelatedRequestID.
                Dim SigneesInfo As Object = GetDataSignees(DossiersInfo(i, DossierFields.ID))
                If SigneesInfo IsNot Nothing Then
                    For j As Integer = 0 To UBound(SigneesInfo)

                        dossier.Signees.Add(New StatusUpdateDossierInfoSignee With {
                               .Email = SigneesInfo(j, SigneeFields.Email),
                               .ExternalKey = SigneesInfo(j, SigneeFields.ID),
                               .ID = SigneesInfo(j, SigneeFields.StiplyID),
                               .LastStatus = SigneesInfo(j, SigneeFields.LastStatus),
                               .LastStatusDate = SigneesInfo(j, SigneeFields.LastStatusDate),
                               .Name = SigneesInfo(j, SigneeFields.Name)
                            })
                    Next
                End If


                result.Add(dossier)
            Next

            Return result
        End Function

        Private Function GetDataDossier(Optional ID As String = "", Optional HID As Integer = 0) As Object
            Dim Parameters As New List(Of Object)
            Dim sel As New QueryBuilder(conn)
            With sel
                .AppendSelect("a.ID")
                .AppendSelect("a.HID")
                .AppendSelect("a.Description")
                .AppendSelect("a.FreeTextField_15 as StiplyID")
                .AppendSelect("a.FreeTextField_14 as LastStatus")
                .AppendSelect("a.StartDateActual as LastStatusDate")
                .AppendSelect("a.FreeIntField_05 as Connectie")
                .From = "Absences a"
                ' Each parameter's number is the list count right after it is added, so the
                ' numbers are 1-based and match the array order passed to Query.
                Parameters.Add(RequestType_Dossier)
                .AppendWhereParameter("a.Type", Parameters.Count)
                .AppendWhere("a.Status", 1)
                ' An ID that is blank or only whitespace falls through to the HID filter, and an
                ' HID of 0 or less adds no key filter at all.
                If Not String.IsNullOrWhiteSpace(ID) Then
                    Parameters.Add(ID)
                    .AppendWhereParameter("a.ID", Parameters.Count)
                ElseIf HID > 0 Then
                    Parameters.Add(HID)
                    .AppendWhereParameter("a.HID", Parameters.Count)
                End If

                .AppendOrderBy("a.StartDateActual, a.HID")
            End With

            Return conn.Query(sel, Parameters.ToArray)
        End Function

        Private Function GetDataSignees(ID As String) As Object
            Dim Parameters As New List(Of Object)
            Dim sel As New QueryBuilder(conn)
            With sel
                .AppendSelect("a.ID")
                .AppendSelect("a.HID")
                ' The name comes from the linked contact person if one matched, otherwise from the
                ' linked employee, otherwise from FreeTextField_02. Collating every branch to
                ' database_default keeps the CASE from mixing collations.
                .AppendSelect("case 
when cp.cnt_ID is not null then cp.FullName collate database_default 
when h.res_id is not null then h.fullname collate database_default 
else a.FreeTextField_02 collate database_default 
end as Name")
                .AppendSelect("case 
when cp.cnt_ID is not null then cp.cnt_email collate database_default 
when h.res_id is not null then case when a.FreeBoolField_05 = 1 then h.mail collate database_default else h.email collate database_default end 
else a.FreeTextField_03 collate database_default 
end as Email")
                .AppendSelect("a.FreeIntField_01 as Role")
                .AppendSelect("a.FreeTextField_15 as StiplyID")
                .AppendSelect("a.FreeTextField_14 as LastStatus")
                .AppendSelect("a.StartDateActual as LastStatusDate")
                .From = "Absences a"
                .AppendFrom(JoinType.Left_Join, "cicntp cp", "cp.cnt_id = a.CustomerContactID")
                ' An EmpID of 0 is turned into NULL so that it matches no employee and the CASE
                ' falls back to the free-text fields.
                .AppendFrom(JoinType.Left_Join, "humres h", "h.res_id = case when a.EmpID = 0 then NULL else a.EmpID end")
                Parameters.Add(RequestType_Signee)
                .AppendWhereParameter("a.Type", Parameters.Count)
                .AppendWhere("a.Status", 1)
                Parameters.Add(ID)
                .AppendWhereParameter("a.RelatedRequestID", Parameters.Count)
                ' The signee order is FreeIntField_05 then HID, and GetDossiersToUpdate adds
                ' signees in exactly this order.
                .OrderBy = "a.FreeIntField_05, a.HID"
            End With

            Return conn.Query(sel, Parameters.ToArray)
        End Function

    End Class
End Namespace
