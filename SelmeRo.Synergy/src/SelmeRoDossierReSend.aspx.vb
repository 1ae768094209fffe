' Lists dossiers that are awaiting status updates and lets an authorized user resend a reminder
' for one of them. Page_Load runs the role, admin, settings, license and realize-role checks, and
' any failure sets ReadOnly. ReadOnly hides the list and the refresh button and skips both the
' resend and the data load. On postback with a nonzero hidden ID, ReSendDossier looks up that one
' dossier and sends a reminder through the Stiply client helper. GetData then fills the shared
' Dossiers field, which RequestDossiers_OnGetData renders as rows.
Imports System
Imports Exact.Data
Imports Exact.Core
Imports Exact.Web.UI.Controls
Imports Exact.Web.Standard
Imports Exact.Common
Imports SelmeRo.Application
Imports SelmeRo.Synergy.General
Imports SelmeRo.Synergy.General.Queries
Imports System.Collections.Generic
Imports System.Linq

Partial Public Class SelmeRoDossierReSend
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Filled by GetData during Page_Load and read later by RequestDossiers_OnGetData. It stays
    ''' Nothing when the page is ReadOnly.
    ''' </summary>
    Dim Dossiers As List(Of StatusUpdateDossierInfo) = Nothing

#Region " General Page Stuff "
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = 10
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Access is denied unless the user has both the SelmeRo manager role and admin rights.
        If Not env.IsUserInRole(LicensedRole.HRSelmeRoManager) OrElse Not env.IsAdmin Then
            AccessDenied()
        End If

        If Not SelmeRo.Synergy.General.Validators.SettingsOK(env) Then
            ErrorMsg.Errors.Add(term.ConstructTerm(20005, "Missing", 8799, ":Settings"))
            [ReadOnly] = True
        Else
            lvRequestDossiers.Visible = True
        End If

        If Not General.Validators.SelmeRoIsLicensed(env, ErrorMsg) Then
            [ReadOnly] = True
        End If

        If [ReadOnly] Then
            btnRefresh.Visible = False
            lvRequestDossiers.Visible = False
        End If

        ' The setting value is passed below as the absence type ID, whose RealizeRole the user
        ' must hold.
        Dim RoleTypeSetting = env.Setting(SettingType.Absences, "AlreTorSelmeRoReqTypeDossier")

        Dim qb = New QueryBuilder(conn)
        qb.Select = "RealizeRole"
        qb.From = "AbsenceTypes"
        qb.AppendWhereParameter("ID", 1)

        ' executeScalar returns only the RealizeRole of the absence type named by the setting.
        Dim RealizeRoleObj = conn.Query(qb, RoleTypeSetting, EDLQueryOptions.executeScalar)

        If Not env.IsUserInRole(RealizeRoleObj) Then
            [ReadOnly] = True
            ErrorMsg.Errors.Add(term.String(0, "U heeft niet de juiste rol om de status van de dossiers bij te werken."))
        End If

        ' The resend runs only on postback and before GetData, so the list is loaded after any
        ' reminder has been sent.
        If IsPostBack AndAlso Not [ReadOnly] Then
            ReSendDossier()
        End If

        GetData()
    End Sub


#End Region

    Private Sub GetData()
        If [ReadOnly] Then
            Exit Sub
        End If

        Dim query = New GetDossiersToUpdate(env, True)
        Dossiers = query.GetDossiersToUpdate("", 0)
    End Sub

    Private Sub ReSendDossier()
        ' An empty or zero hidden value means no resend was requested.
        If ResendHID.Value Is Nothing OrElse ResendHID.Value = 0 Then
            Exit Sub
        End If

        Dim query = New GetDossiersToUpdate(env, False)
        Dim singleDoss = query.GetDossiersToUpdate("", CInt(ResendHID.Value))

        ' The dossier qualifies only if exactly one row matches. Zero rows or several rows are
        ' both reported as not eligible.
        Dim IsValidSingle As Boolean = singleDoss IsNot Nothing AndAlso singleDoss.Count = 1

        Dim ConnId As String = ""

        If Not IsValidSingle Then
            ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.NoMessages
            ErrorMsg.Errors.Add(term.String(0, $"Dossier met nummer {Tools.FormatHumanID(CStr(ResendHID.Value))} is niet geschikt om opnieuw uit te nodigen."))
            If Not String.IsNullOrWhiteSpace(ConnId) Then
                ErrorMsg.Errors.Add(ConnId)
            End If
        Else
            ' The helper and the client are disposed when the Using blocks end, whether the send
            ' succeeds or throws.
            Using stipclienthelper = StiplyClientHelper.Instance(env)
                Using client = stipclienthelper.GetClient(singleDoss(0).ConnectionId, False)
                    Try

                        stipclienthelper.SendReminder(client, singleDoss(0).ID, "", singleDoss(0).ExternalKey)

                        ErrorMsg.Errors.Add(term.String(0, $"De herinnering voor dossier {Tools.FormatHumanID(CStr(ResendHID.Value))} is verzonden!"))

                        ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.Informational
                    Catch ex As Exception
                        ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.NoMessages
                        ErrorMsg.Errors.Add(ex.Message)
                        If ex.InnerException IsNot Nothing Then
                            ErrorMsg.Errors.Add(ex.InnerException.Message)
                        End If
                    End Try
                End Using
            End Using
        End If

        ' Clearing the hidden value stops a later postback from resending the same reminder.
        ResendHID.Value = Nothing
    End Sub

    Public Sub RequestDossiers_OnGetData()
        If [ReadOnly] Then
            Exit Sub
        End If

        If Not lvRequestDossiers.Visible Then
            Exit Sub
        End If


        ' With no dossiers, a single row spanning every column shows the no-data text.
        If (Dossiers Is Nothing OrElse Dossiers.Count = 0) Then
            With lvRequestDossiers
                .RowStart(0)
                .RowCell(env.Term.String(6450, "No data found."), "colspan=""" & .ColSpan & """", True)
                .RowEnd()
            End With
            Exit Sub
        End If


        Dim idx As Integer = 0

        For Each Dossier In Dossiers
            With lvRequestDossiers
                .RowStart(idx)
                ' Each row runs its own query through GetRequestID to find the Absences ID used
                ' for the link.
                .RowCellStandardRef(Tools.FormatHumanID(CStr(Dossier.ExternalKey)), StandardRef.ActiveFocusFields, GetRequestID(Dossier.ExternalKey), "", "")
                .RowCell(Dossier.Title, "", True)
                .RowCell(CStr(Dossier.Signees.Count), "", True)
                .RowCell(Dossier.LastStatus, "", True)
                If Dossier.LastStatusDate.HasValue Then
                    .RowCellDate(Dossier.LastStatusDate.Value, DateTimeFormat.ddMMMyyyy_HHmm)
                Else
                    .RowCellSpace()
                End If

                Dim last As String = ""

                For Each sign In Dossier.Signees
                    If last.Length > 0 Then
                        last &= "<br />"
                    End If

                    ' Each signee line is HTML-encoded on its own before the lines are joined with
                    ' "<br />". Names and emails are escaped, while the break tags stay markup.
                    ' When a signee has no status date, the date and time parts come out empty and
                    ' leave trailing spaces.
                    last &= System.Web.HttpUtility.HtmlEncode(String.Format("{0} ({1}) - {2} {3} {4}", sign.Name, sign.Email, sign.LastStatus, If(Not sign.LastStatusDate.HasValue, "", env.FormatDateTime(sign.LastStatusDate.Value, DateTimeFormat.ddMMMyyyy)), If(Not sign.LastStatusDate.HasValue, "", env.FormatDateTime(sign.LastStatusDate.Value, DateTimeFormat.HHmm))))
                Next
                .RowCell(last, "", False)


                If [ReadOnly] Then
                    .RowCellSpace()
                Else
                    ' The click handler passes the dossier's external key to the client-side
                    ' ReSendDossier script.
                    .RowCellImageRef("sent.svg", "#", "onClick=""ReSendDossier('" & Dossier.ExternalKey & "');""")
                End If
                .RowEnd()
            End With
            idx = idx + 1
        Next
    End Sub

    ''' <summary>
    ''' Looks up the Absences row whose HID equals the given value and returns its ID as a string,
    ''' using a scalar query.
    ''' </summary>
    Private Function GetRequestID(ByVal HID As Integer) As String
        Dim qb = New QueryBuilder(conn)
        qb.Select = "ID"
        qb.From = "Absences"
        qb.AppendWhereParameter("HID", 1)

        Return CStr(conn.Query(qb, HID, EDLQueryOptions.executeScalar))
    End Function

End Class
