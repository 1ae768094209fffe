Imports System.Web
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports Exact.Core
Imports Exact.Data
Imports Exact.Common
Imports Exact.Web.Standard
Imports SelmeRo.Synergy.General
Imports SelmeRo.Application

''' <summary>
''' Page that lists Stiply-linked dossiers and deletes one of them on postback. Page_Load does the
''' access checks and sets [ReadOnly]. On postback it then runs DeleteDossier, and after that
''' GetData fills Dossiers. RequestDossiers_OnGetData later renders that list.
''' </summary>
Public Class SelmeRoDossierDelete
    Inherits Base

    #Region "Properties"
    ''' <summary>
    ''' Filled by GetData during Load and read when the list renders. It stays Nothing while the
    ''' page is read-only.
    ''' </summary>
    Private Dossiers As List(Of DeleteDossierInfo) = Nothing
    #End Region

    #Region "Page and Binding event handlers"

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = CType(10, UserLicenseType)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Both conditions are required. A user without the licensed role is denied, and so is any
        ' user who is not an admin.
        If Not env.IsUserInRole(CType(93, LicensedRole), "") OrElse Not env.IsAdmin Then
            AccessDenied()
        End If

        ' When settings are missing, an error is shown and the page is read-only. The dossier list
        ' is made visible only when the settings pass.
        If Not General.Validators.SettingsOK(env) Then
            ErrorMsg.Errors.Add(term.ConstructTerm(20005, "Missing", 8799, ":Settings"))
            [ReadOnly] = True
        Else
            lvRequestDossiers.Visible = True
        End If

        ' ErrorMsg is passed in so the license check can add its own message. The page only
        ' records the result as read-only.
        If Not General.Validators.SelmeRoIsLicensed(env, ErrorMsg) Then
            [ReadOnly] = True
        End If

        ' This runs after both checks, so either failure hides the list even though the settings
        ' branch set it visible.
        If [ReadOnly] Then
            btnRefresh.Visible = False
            lvRequestDossiers.Visible = False
        End If

        ' The setting falls back to -1 when it is absent.
        Dim rt As Object = env.Setting(SettingType.Sage, "AlreTorSelmeRoReqTypeDossier", -1)

        ' The query reads the RealizeRole of the absence type. Its ID parameter is filled by rt
        ' when the query runs below.
        Dim qr = New QueryBuilder(conn)
        qr.Select = "RealizeRole"
        qr.From = "AbsenceTypes"
        qr.AppendWhereParameter("ID", 1)
        Dim rn As Object = conn.Query(qr, rt, EDLQueryOptions.ScalarValue, Nothing)

        ' Only users in that role may delete. Everyone else gets a read-only page with a message
        ' that they lack the role.
        If env.IsUserInRole(rn, "") = False Then
            [ReadOnly] = True
            ErrorMsg.Errors.Add(term.String(0, "U heeft niet de juiste rol om de dossiers te verwijderen."))
        End If

        ' The deletion runs before GetData, so the list rendered afterwards no longer contains the
        ' deleted dossier.
        If IsPostBack AndAlso Not [ReadOnly] Then
            ' Delete the dossier
            DeleteDossier()
        End If

        GetData()

    End Sub

    Private Sub GetData()
        If Not [ReadOnly] Then
            ' Passing 0 as the ID loads the full list. DeleteDossier passes one specific ID to the
            ' same query instead.
            Dim ddq = New Queries.GetDossiersToDelete(env, True)
            Dossiers = ddq.GetDossiersToDelete_DossierInProgress("", 0)
        End If
    End Sub

    Private Sub DeleteDossier()
        ' DeleteHID carries the ID of the dossier to delete. Nothing or 0 means no deletion was
        ' requested on this postback.
        If DeleteHID.Value Is Nothing Then Return

        If Not DeleteHID.Value = 0 Then
            ' We have and dossierID coming. No other posibilites fired in this check.
            Dim ddq = New Queries.GetDossiersToDelete(env, False)
            ' The dossier is looked up again by the posted ID. Deletion goes ahead only when
            ' exactly one match comes back; otherwise a warning names the ID.
            Dim Dossier As List(Of DeleteDossierInfo) = ddq.GetDossiersToDelete_DossierInProgress("", CInt(DeleteHID.Value))
            Dim ValidDossier As Boolean = (Dossier IsNot Nothing AndAlso Dossier.Count = 1)
            Dim ToCancelID As String = ""

            If Not ValidDossier Then
                ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.wrnWarning
                ErrorMsg.Errors.Add(term.String(0, $"Dossier met nummer {Tools.FormatHumanID(CStr(DeleteHID.Value))} is niet geschikt om te verwijderen."))
                If Not String.IsNullOrWhiteSpace(ToCancelID) Then
                    ErrorMsg.Errors.Add(ToCancelID)
                End If
            Else
                ' Both the helper and the client are disposed by Using blocks. The client is
                ' picked by the dossier's ConnectionId.
                Using shp As StiplyClientHelper = StiplyClientHelper.Instance(env)
                    Using stiply As StiplyClient = shp.GetClient(Dossier(0).ConnectionId, False)
                        Try
                            ' A CancelFirst value of 1 becomes True for the delete call.
                            shp.DeleteDossier(stiply, Dossier(0), CancelFirst.Value = 1)
                            ErrorMsg.Errors.Add(term.String(0, $"Dossier {Tools.FormatHumanID(CStr(DeleteHID.Value))} is verwijderd!"))
                            ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.infInfo
                        Catch ex As Exception
                            ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.wrnWarning
                            ErrorMsg.Errors.Add(ex.Message)
                            If ex.InnerException IsNot Nothing Then
                                ErrorMsg.Errors.Add(ex.InnerException.Message)
                            End If
                        End Try
                    End Using
                End Using
            End If
            ' Clearing both fields stops a later postback, such as a refresh, from repeating the
            ' deletion.
            DeleteHID.Value = Nothing
            CancelFirst.Value = 0
        End If
    End Sub

    Public Sub RequestDossiers_OnGetData()
        If [ReadOnly] OrElse Not lvRequestDossiers.Visible Then Return

        ' With no dossiers, one row spanning every column shows "No data found."
        If Dossiers Is Nothing OrElse Dossiers.Count = 0 Then
            lvRequestDossiers.RowStart(0)
            lvRequestDossiers.RowCell(env.Term.String(6450, "No data found."), "colspan=""" & CStr(lvRequestDossiers.ColSpan) & """", True)
            lvRequestDossiers.RowEnd()
            Exit Sub
        End If
        Dim I As Integer = 0
        ' Each dossier gets one row. The cells are its formatted ID linked to its request, its
        ' title, its signee count, its signee list and a delete icon.
        For Each dossier As DeleteDossierInfo In Dossiers
            With lvRequestDossiers
                .RowStart(I)
                .RowCellStandardRef(Tools.FormatHumanID(CStr(dossier.ExternalKey)), StandardRef.sfrDossier, GetRequestID(dossier.ExternalKey))
                .RowCell(dossier.Title, , True)
                .RowCell(CStr(dossier.Signees.Count), , True)
                Dim signees As String = ""
                ' Names and emails are HTML-encoded before being joined with line breaks, so two
                ' signees give "Name1 (mail1)<br />Name2 (mail2)".
                For Each s As DeleteDossierInfoSignee In dossier.Signees
                    If signees.Length > 0 Then
                        signees &= "<br />"
                    End If
                    signees &= $"{HttpUtility.HtmlEncode(s.Name)} ({HttpUtility.HtmlEncode(s.Email)})"
                Next
                .RowCell(signees)
                If [ReadOnly] Then
                    .RowCellSpace()
                Else
                    ' The icon passes the dossier's ExternalKey to the client-side DeleteDossier
                    ' function. On the server, DeleteDossier reads the ID to delete from
                    ' DeleteHID.
                    .RowCellImageRef("delete.svg", "#", "onClick=""DeleteDossier('" & CStr(dossier.ExternalKey) & "');""")
                End If
                .RowEnd()
            End With
            I += 1
        Next
    End Sub

    ''' <summary>
    ''' Maps a dossier's HID to the ID of its Absences row, which is the target of the dossier link.
    ''' It runs once for every rendered row.
    ''' </summary>
    Private Function GetRequestID(HID As Integer) As String
        Dim qr = New QueryBuilder(conn)
        qr.Select = "ID"
        qr.From = "Absences"
        qr.AppendWhereParameter("HID", 1)
        Return CStr(conn.Query(qr, HID, EDLQueryOptions.ScalarValue, Nothing))
    End Function
    #End Region

End Class
