' Three pages sit here: one that lists dossiers and sends a chosen one, one that forwards straight
' to a request form, and one that forwards to a license page. On the send page, Page_Load runs the
' role, settings, license and approve-role checks, any of which can set ReadOnly. On a postback
' that is not read-only, it sends the dossier whose number is in SendHID. Only after that does
' GetData fill the Dossiers field, which RequestDossiers_OnGetData later renders.
' RequestType_Error is filled in SendDossier and then read by DeleteErrorRequests.
Imports System.Web.UI.HtmlControls
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports SelmeRo.Synergy.General

Public Class SelmeRoDossierSend
  Inherits Base

  ''' <summary>
  ''' GetData fills this list during Page_Load, and RequestDossiers_OnGetData reads it. It stays
  ''' Nothing when the page is read-only.
  ''' </summary>
  Private Dossiers As List(Of SelmeRo.Synergy.General.CreateDossier) = Nothing
  ''' <summary>
  ''' A value of -1 means no error request type is set. SendDossier loads the setting before it
  ''' calls DeleteErrorRequests, and DeleteErrorRequests does nothing while the value is still -1.
  ''' </summary>
  Private RequestType_Error As Integer = -1

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
    MultiBrowserSupport = True
    AppSecurityLevel = Exact.Common.AlreTorAppTypes.SelmeRo
    AppUserLicenseType = Exact.Common.UserLicenseType.SelmeRo
  End Sub

  Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Access needs both the licensed role and admin rights; if either is missing, AccessDenied is
    ' called.
    If Not env.IsUserInRole(Exact.Common.LicensedRole.EasySelmeRo, "", "", 3) OrElse Not env.IsAdmin Then
      AccessDenied()
    End If

    If Not General.Validators.SettingsOK(env) Then
      ErrorMsg.Errors.Add(term.ConstructTerm(20005, "Missing", 8799, ":Settings"))
      [ReadOnly] = True
    Else
      lvRequestDossiers.Visible = True
    End If

    If Not General.Validators.SelmeRoIsLicensed(env, ErrorMsg) Then
      [ReadOnly] = True
    End If

    ' ReadOnly may have been set by either check above. Both checks run before this block, so
    ' their failures also hide the buttons and the list.
    If [ReadOnly] Then
      btnNew.Visible = False
      btnRefresh.Visible = False
      lvRequestDossiers.Visible = False
    End If

    ' The setting falls back to -1 when the person has no value for it.
    Dim ReqType = env.Setting(Exact.Core.SettingType.Person, "AlreTorSelmeRoReqTypeDossier", -1)

    ' Only if you can request this reqtype you can create a dossier
    Dim c As New Exact.Data.QueryBuilder(conn)
    ' Reads the ApproveRole of the AbsenceTypes row whose ID is the configured dossier request
    ' type; the current user must hold that role to send.
    c.Select = "ApproveRole"
    c.From = "AbsenceTypes"
    c.AppendWhereParameter("ID", Exact.Data.DbType.Int32)

    Dim Role As Object = conn.Query(c, ReqType, Exact.Data.EDLQueryOptions.Optimistic, Nothing, -1)

    ' This check comes after the hiding block, so a failure here stops sending and listing, but
    ' the buttons keep their visibility.
    If env.IsUserInRole(Role, "", "", 3) = False Then
      [ReadOnly] = True
      ErrorMsg.Errors.Add(term.String(0, "U heeft niet de juiste rol om de dossiers te verzenden."))
    End If


    ' Every postback that is not read-only tries a send. SendDossier itself returns at once when
    ' SendHID is empty or 0.
    If IsPostBack Then
      If Not [ReadOnly] Then
        SendDossier()
      End If
    End If

    ' Loading after the send means the list reflects the state left by the send.
    GetData()

  End Sub

  Private Sub GetData()
    If Not [ReadOnly] Then
      ' This call passes 0, whereas SendDossier passes the number taken from SendHID.
      Dim Tool As New Queries.GetDossiersToCreate(env, True)
      Dossiers = Tool.GetDossiersToCreate("", 0, True)
    End If
  End Sub

  Private Sub SendDossier()
    ' Each row's send image calls the client function SendDossier with the dossier's ExternalKey,
    ' which makes this hidden field the dossier to send.
    If SendHID.Value IsNot Nothing AndAlso SendHID.Value <> 0 Then

      RequestType_Error = env.Setting(Exact.Core.SettingType.Person, "AlreTorSelmeRoReqTypeError", -1)

      ' The dossier is queried again by its number instead of reusing the listed data. Only
      ' exactly one result can pass; zero or several results give the not-ready message.
      Dim Dossiers = (New Queries.GetDossiersToCreate(env, False)).GetDossiersToCreate("", CInt(SendHID.Value), True)

      Dim IsDossierValid As Boolean = False
      Dim DossierInvalidMessage As String = ""
      If Dossiers IsNot Nothing AndAlso Dossiers.Count = 1 Then
        ' DossierIsValid reports failure by throwing. Its message, joined to any inner message
        ' with ". ", becomes a second error line.
        Try
          General.Validators.DossierIsValid(env, Dossiers(0).Dossier)
          IsDossierValid = True
        Catch ex As Exception
          DossierInvalidMessage = ex.Message
          If ex.InnerException IsNot Nothing Then
            DossierInvalidMessage = DossierInvalidMessage & ". " & ex.InnerException.Message
          End If
        End Try
      Else
        IsDossierValid = False
      End If

      If Not IsDossierValid Then
        ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.Errors
        ErrorMsg.Errors.Add(term.String(0, String.Format("Dossier met nummer {0} is nog niet geschikt om te verzenden.", Exact.Core.Tools.FormatHumanID(CStr(SendHID.Value)))))

        If Not String.IsNullOrWhiteSpace(DossierInvalidMessage) Then
          ErrorMsg.Errors.Add(DossierInvalidMessage)
        End If

      Else

        ' Both the helper and the client are disposed when the send ends, whether it succeeded or
        ' failed.
        Using Model As StiplyClientHelper = StiplyClientHelper.Instance(env)
          Using client = Model.GetClient(Dossiers(0).ConnectionId, False)
            Try
              Model.CreateDossier(client, Dossiers(0))
              ErrorMsg.Errors.Add(term.String(0, "Dossier is verzonden!"))
              ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.Success

              ' Only runs after CreateDossier succeeds. An exception from CreateDossier jumps to
              ' the Catch, so no error requests are removed.
              DeleteErrorRequests(Dossiers(0).Dossier.ExternalKey)

            Catch ex As Exception
              ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.Errors
              ErrorMsg.Errors.Add(ex.Message)
              If ex.InnerException IsNot Nothing Then ErrorMsg.Errors.Add(ex.InnerException.Message)
            End Try
          End Using
        End Using

      End If

      ' Clearing the field keeps a later postback from sending the same dossier again.
      SendHID.Value = Nothing

    End If
  End Sub

  ''' <summary>
  ''' Looks up the Absences ID for the given HID and deletes rows of the error request type whose
  ''' FreeGuidField_01 equals that ID. When no row matches the HID, it exits without deleting.
  ''' Exceptions are swallowed, so the success message already added stays.
  ''' </summary>
  Private Sub DeleteErrorRequests(HID As Integer)
    If RequestType_Error <> -1 Then


      Try

        Dim ID As Object = conn.QueryUnsecure("select ID from Absences where HID = @P1", HID, Exact.Data.EDLQueryOptions.Optimistic, Nothing, -1)

        If ID Is Nothing Then Exit Sub

        Dim sql As String = "delete from Absences where Type = @P1 and FreeGuidField_01 = @P2;"

        conn.ExecUnsecure(sql, New Object() {RequestType_Error, ID}, Exact.Data.EDLQueryOptions.None, Nothing, -1)


      Catch ex As Exception

      End Try

    End If
  End Sub


  ''' <summary>
  ''' The list view calls this to render its rows; it depends on Dossiers having been filled by
  ''' GetData earlier in the request.
  ''' </summary>
  Public Sub RequestDossiers_OnGetData()

    If Not [ReadOnly] AndAlso lvRequestDossiers.Visible Then

      ' With no data, a single row spans all columns and shows the no-data text.
      If Dossiers Is Nothing Then
        lvRequestDossiers.RowStart(0)
        lvRequestDossiers.RowCell(env.Term.String(6450, "No data found."), "colspan=""" & lvRequestDossiers.ColSpan & """", True)
        lvRequestDossiers.RowEnd()
        Exit Sub
      End If

      Dim Idx = 0

      For Each Dossier In Dossiers

        Dim HasExternalKey As Boolean

        ' A leading "!" marks a dossier as not ready and is stripped in the list item itself, for
        ' example "!123" becomes "123".
        If Dossier.Dossier.ExternalKey.StartsWith("!") Then
          HasExternalKey = False
          Dossier.Dossier.ExternalKey = Dossier.Dossier.ExternalKey.Substring(1)
        Else
          HasExternalKey = True
        End If

        Dim IsDossierValid As Boolean
        Dim DossierInvalidMessage As String

        Try
          General.Validators.DossierIsValid(env, Dossier.Dossier)
          DossierInvalidMessage = ""
          IsDossierValid = True
        Catch ex As Exception
          DossierInvalidMessage = ex.Message
          IsDossierValid = False
        End Try

        ' A dossier without signers is treated the same as one marked with "!".
        If Dossier.Dossier.Signers Is Nothing Then
          HasExternalKey = False
        End If

        ' Not being ready overrides a passed validation, and the not-ready text is placed before
        ' any validation message with a line break.
        If Not HasExternalKey Then
          IsDossierValid = False

          If String.IsNullOrWhiteSpace(DossierInvalidMessage) Then
            DossierInvalidMessage = ""
          End If

          DossierInvalidMessage = term.String(0, "Nog niet klaar om te versturen.") & "<br />" & DossierInvalidMessage
        End If


        With lvRequestDossiers
          .RowStart(Idx)

          ' Shows the formatted number, linked to the absence request that GetRequestID finds for
          ' that key.
          .RowCellStandardRef(Exact.Core.Tools.FormatHumanID(Dossier.Dossier.ExternalKey), Exact.Web.Standard.StandardRef.Absence, GetRequestID(Dossier.Dossier.ExternalKey), "", "")

          .RowCell(Dossier.Dossier.Title, "", True)

          If Dossier.Dossier.Signers IsNot Nothing Then
            .RowCell(Dossier.Dossier.Signers.Count, "", True)
          Else
            .RowCell(0, "", True)
          End If

          If Dossier.Dossier.Documents IsNot Nothing AndAlso Dossier.Dossier.Documents.Count > 0 Then
            Dim str As String = ""
            For Each d In Dossier.Dossier.Documents
              If str.Length > 0 Then
                str &= "<br />"
              End If
              ' File names are HTML-encoded here because the cell is written with False, and the
              ' "<br />" separators must stay as markup.
              str &= System.Web.HttpUtility.HtmlEncode(d.FileName)
            Next
            .RowCell(str, "", False)
          Else
            .RowCellTerm(20005, "Missing", 8550, ":Documents")
          End If


          ' The check column shows whether any attachment is of type Terms. The number column
          ' counts only attachments of type Attachment.
          If Dossier.Dossier.Attachments IsNot Nothing AndAlso Dossier.Dossier.Attachments.Count > 0 Then
            If Dossier.Dossier.Attachments.Exists(Function(x) x.Type = SelmeRo.Models.Enums.AttachmentTypes.Terms) Then
              .RowCellCheck(True, Base.Checkmark.Checkmark, "")
            Else
              .RowCellCheck(False, Base.Checkmark.Checkmark, "")
            End If

            If Dossier.Dossier.Attachments.Exists(Function(x) x.Type = SelmeRo.Models.Enums.AttachmentTypes.Attachment) Then
              .RowCellNumber(Dossier.Dossier.Attachments.Where(Function(x) x.Type = SelmeRo.Models.Enums.AttachmentTypes.Attachment).Count, 0, "")
            Else
              .RowCellNumber(0, 0, "")
            End If
          Else
            .RowCellCheck(False, Base.Checkmark.Checkmark, "")
            .RowCellNumber(0, 0, "")
          End If


          ' A valid row gets the send image, or a blank cell when read-only. An invalid row shows
          ' its message in place of the image.
          If IsDossierValid Then
            If [ReadOnly] Then
              .RowCellSpace(1, "")
            Else
              .RowCellImageRef("sent.svg", "#", "onClick=""SendDossier('" & Dossier.Dossier.ExternalKey & "');""", "", "")
            End If
          Else
            .RowCell(DossierInvalidMessage, "", False)
          End If

          .RowEnd()
        End With

        Idx = Idx + 1
      Next

    End If
  End Sub

  ''' <summary>
  ''' Returns the ID of the Absences row with the given HID; the query result is converted to String
  ''' on return.
  ''' </summary>
  Private Function GetRequestID(HID As Integer) As String

    Dim c As New Exact.Data.QueryBuilder(conn)
    c.Select = "ID"
    c.From = "Absences"
    c.AppendWhereParameter("HID", Exact.Data.DbType.Int32)

    Return conn.Query(c, HID, Exact.Data.EDLQueryOptions.Optimistic, Nothing, -1)

  End Function

End Class

Public Class SelmeRoCreate
  Inherits Base

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
    MultiBrowserSupport = True
    AppSecurityLevel = Exact.Common.AlreTorAppTypes.SelmeRo
    AppUserLicenseType = Exact.Common.UserLicenseType.SelmeRo
    IgnoreCallStack = True

    ' Redirects during Init, before any load handling. A type below 1, including the -1 default,
    ' goes to the settings page. Otherwise the request form opens for a new request of that type,
    ' for example type 7 gives WflRequest.aspx?BCAction=0&Type=7.
    Dim ReqType = env.Setting(Exact.Core.SettingType.Person, "AlreTorSelmeRoReqTypeDossier", -1)

    If ReqType < 1 Then
      RedirectClient("SelmeRoSettings.aspx", True)
      Exit Sub
    Else
      RedirectClient($"WflRequest.aspx?BCAction=0&Type={ReqType}", True)
    End If

  End Sub

End Class

Public Class SelmeRoLicense
  Inherits Base

  Protected Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init

    MultiBrowserSupport = True
    AppSecurityLevel = Exact.Common.AlreTorAppTypes.SelmeRo
    AppUserLicenseType = Exact.Common.UserLicenseType.SelmeRo
    IgnoreCallStack = True

  End Sub
  ''' <summary>
  ''' The page only forwards to the license page on load.
  ''' </summary>
  Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    RedirectClient("GarlaTorLicense.aspx", True)
  End Sub

End Class
