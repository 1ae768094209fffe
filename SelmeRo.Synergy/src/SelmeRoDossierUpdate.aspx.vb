' Admin page that lists dossiers eligible for a status update and lets the user update one
' dossier's status through the Stiply client. Page_Load runs the role, settings, license and
' realize-role checks, and any failed check sets ReadOnly. On a postback with no failed check,
' UpdateDossier acts on the dossier number held in the hidden UpdateHID field. GetData then fills
' the shared Dossiers field, and RequestDossiers_OnGetData renders it. Because the update runs
' before GetData, the list shown after a postback is loaded after the update.
Imports System.Web
Imports System.Web.UI
Imports SelmeRo.Synergy.General
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.Standard
Imports Exact.Web.UI.Controls

Public Class SelmeRoDossierUpdate
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Filled by GetData during Page_Load and read by RequestDossiers_OnGetData; it stays Nothing
    ''' when the page is read-only.
    ''' </summary>
    Private Dossiers As List(Of StatusUpdateDossierInfo) = Nothing

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        MyBase.AppSecurityLevel = 10
        MyBase.AppUserLicenseType = UserLicenseType.Admin
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not env.IsUserInRole(LicensedRole.AdviceUser, "", "", 3) OrElse Not env.IsAdmin Then
            AccessDenied()
        End If

        ' The list view is made visible only when the settings are valid, so a settings failure
        ' leaves it at its declared visibility.
        If Not General.Validators.SettingsOK(env) Then
            ErrorMsg.Errors.Add(term.ConstructTerm(20005, "Missing", 8799, ":Settings"))
            [ReadOnly] = True
        Else
            lvRequestDossiers.Visible = True
        End If

        If Not General.Validators.SelmeRoIsLicensed(env, ErrorMsg) Then
            [ReadOnly] = True
        End If

        ' ReadOnly can be set here by the settings or license check, and both the refresh button
        ' and the list are hidden.
        If [ReadOnly] Then
            btnRefresh.Visible = False
            lvRequestDossiers.Visible = False
        End If

        ' Check if the user has the right role to update dossier status.
        Dim AddDossierRequestRole = env.Setting(SettingType.General, "AlreTorSelmeRoReqTypeDossier", -1)
        Dim qbGetRole As New QueryBuilder(conn)
        qbGetRole.Select = "RealizeRole"
        qbGetRole.From = "AbsenceTypes"
        qbGetRole.AppendWhereParameter("ID", 1)
        ' Reads the RealizeRole of the absence type whose ID is stored in the
        ' AlreTorSelmeRoReqTypeDossier setting; -1 is the fallback when that setting is absent.
        Dim ReqForRole = conn.Query(qbGetRole, AddDossierRequestRole, EDLQueryOptions.TryAddQuotes, Nothing, -1)

        ' This check runs after the block that hides the button and list, so failing it keeps them
        ' visible. GetData and RequestDossiers_OnGetData both return early on ReadOnly, so no rows
        ' are rendered.
        If Not env.IsUserInRole(ReqForRole, "", "", 3) Then
            [ReadOnly] = True
            ErrorMsg.Errors.Add(term.String(0, "U heeft niet de juiste rol om de status van de dossiers bij te werken."))
        End If

        ' The update runs only on a postback with every check passed.
        If IsPostBack AndAlso Not [ReadOnly] Then
            UpdateDossier()
        End If

        GetData()
    End Sub

    Private Sub GetData()
        If Not [ReadOnly] Then
            Dim query As New Queries.GetDossiersToUpdate(env, True)
            Dossiers = query.GetDossiersToUpdate("", 0)
        End If
    End Sub

    Private Sub UpdateDossier()
        ' Nothing or 0 in UpdateHID means no update was requested on this postback.
        If Not UpdateHID.Value Is Nothing AndAlso Not UpdateHID.Value = 0 Then
            Dim query As Queries.GetDossiersToUpdate = New Queries.GetDossiersToUpdate(env, False)
            Dim dossier As List(Of StatusUpdateDossierInfo) = query.GetDossiersToUpdate("", CInt(UpdateHID.Value))
            ' Only exactly one match counts as eligible; no result, an empty list or several
            ' matches all produce the error below.
            Dim success As Boolean = (Not dossier Is Nothing AndAlso dossier.Count = 1)
            Dim warning As String = ""

            If Not success Then
                ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.ErrorsOnly
                ErrorMsg.Errors.Add(term.String(0, $"Dossier met nummer {Tools.FormatHumanID(CStr(UpdateHID.Value))} is niet geschikt om bij te werken."))

                If Not String.IsNullOrWhiteSpace(warning) Then
                    ErrorMsg.Errors.Add(warning)
                End If
            Else
                ' The client is chosen by the dossier's ConnectionId. Both the helper and the
                ' client are disposed when the blocks end, even if the update throws.
                Using client As StiplyClientHelper = StiplyClientHelper.Instance(env)
                    Using stiplyClient = client.GetClient(dossier.Item(0).ConnectionId, False)
                        Try
                            Dim updatedDossier = client.UpdateDossier(stiplyClient, dossier.Item(0))

                            ErrorMsg.Errors.Add(term.String(0, $"Dossier {Tools.FormatHumanID(CStr(updatedDossier.ExternalKey))} is bijgewerkt!"))
                            ErrorMsg.Errors.Add(term.String(0, "Status: " & updatedDossier.NewStatus))

                            For Each signee In updatedDossier.Signees
                                ErrorMsg.Errors.Add(term.String(0, $"Ondertekenaar: {signee.Name} ({signee.Email}). Status: {signee.NewStatus}"))
                            Next signee

                            ' The success lines were added to the Errors collection, so the mode
                            ' is switched to InfoOnly to show them as information.
                            ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.InfoOnly
                        Catch ex As Exception
                            ' Only the outer message and one level of inner exception are shown.
                            ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.ErrorsOnly
                            ErrorMsg.Errors.Add(ex.Message)

                            If Not ex.InnerException Is Nothing Then
                                ErrorMsg.Errors.Add(ex.InnerException.Message)
                            End If
                        End Try
                    End Using
                End Using
            End If

            ' Cleared so a later postback does not send the same dossier number again.
            UpdateHID.Value = Nothing
        End If
    End Sub

    Public Sub RequestDossiers_OnGetData()
        If [ReadOnly] OrElse Not lvRequestDossiers.Visible Then
            Exit Sub
        End If

        ' An empty or missing list renders one row spanning all columns.
        If Dossiers Is Nothing OrElse Dossiers.Count = 0 Then
            lvRequestDossiers.RowStart(0)
            lvRequestDossiers.RowCell(env.Term.String(6450, "No data found."), "colspan=""" & CStr(lvRequestDossiers.ColSpan) & """", True)
            lvRequestDossiers.RowEnd()
            Exit Sub
        End If

        Dim rowIndex = 0
        For Each info As StatusUpdateDossierInfo In Dossiers
            With lvRequestDossiers
                .RowStart(rowIndex)

                ' Dossier ID.
                .RowCellStandardRef(Tools.FormatHumanID(CStr(info.ExternalKey)), StandardRef.Absence, GetRequestID(info.ExternalKey), "", "")
                ' Dossier Description.
                .RowCell(info.Title, "", True)
                ' Signers count.
                .RowCell(CStr(info.Signees.Count), "", True)

                ' The status and status date are the last sent status for the dossier.
                .RowCell(info.LastStatus, "", True)
                ' An empty cell keeps the row's column count aligned when no status date exists.
                If info.LastStatusDate.HasValue Then
                    .RowCellDate(info.LastStatusDate.Value, DateTimeFormat.Default, "")
                Else
                    .RowCellSpace(1, "")
                End If

                ' List signees and last signer status.
                Dim signeesString = ""
                ' Each signee's line is HTML-encoded before the <br /> tags are added between
                ' lines. A signee without a status date gets empty strings for both date parts,
                ' leaving only trailing spaces after the status.
                For Each signee In info.Signees
                    If signeesString.Length > 0 Then
                        signeesString = signeesString & "<br />"
                    End If

                    signeesString = signeesString & HttpUtility.HtmlEncode(String.Format("{0} ({1}) - {2} {3} {4}", signee.Name, signee.Email, signee.LastStatus, If(signee.LastStatusDate Is Nothing, "", env.FormatDateTime(signee.LastStatusDate.Value, DateTimeFormat.WeekDayShort)), If(signee.LastStatusDate Is Nothing, "", env.FormatDateTime(signee.LastStatusDate.Value, DateTimeFormat.CCYYMMDDHH))))
                Next
                .RowCell(signeesString, "", False)

                ' Update dossier level.
                If [ReadOnly] Then
                    .RowCellSpace(1, "")
                Else
                    ' The dossier's ExternalKey is written into the onClick call, which identifies
                    ' the row to update.
                    .RowCellImageRef("refresh.svg", "#", "onClick=""UpdateDossier('" & CStr(info.ExternalKey) & "');""", "", "")
                End If

                .RowEnd()
            End With

            rowIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' Looks up the ID of the Absences row whose HID equals the dossier number. This ID is used for
    ''' the row's standard reference link.
    ''' </summary>
    Private Function GetRequestID(ByVal HID As Integer) As String
        Dim qb As New QueryBuilder(conn) With {
            .Select = "ID",
            .From = "Absences"
        }
        qb.AppendWhereParameter("HID", 1)
        Return CStr(conn.Query(qb, HID, EDLQueryOptions.TryAddQuotes, Nothing, -1))
    End Function

End Class
