' Code-behind for an email configuration settings page. On load it makes the page read-only for
' non-admins, refuses the Add action to them, points the business component at its list page and
' applies it. It then checks the selected document type and request type, and builds the combo
' boxes and buttons. The two checks read control values and bc.Action after bc.Apply(), and only
' append grouped messages to ErrorMsg without stopping the load.
Imports System.Collections.Generic
Imports GarlaLix.General

Imports GarlaTor.General

Imports Exact.Web.UI.Controls

Public Class GarlaLixSettingsEmailConfig
  Inherits Exact.Web.UI.Page.Base

  Dim AllowEditSettings As Boolean = False
  Dim MailSettings As List(Of GarlaLix.General.Models.Settings.MailSetting) = Nothing

  ''' <summary>
  ''' Runs on Init, before Page_Load, so the security level and license type are set before any load
  ''' logic.
  ''' </summary>
  Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
    Me.MultiBrowserSupport = True
    Me.AppSecurityLevel = 10
    Me.AppUserLicenseType = Exact.Common.UserLicenseType.UserOrProcess
  End Sub

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    ' Check auth
    Me.ReadOnly = Not env.IsAdmin

    ' Only an Add start action is refused for non-admins; other actions carry on read-only.
    If bc.StartAction = BCDataSourceAction.Add Then
      If Not env.IsAdmin Then
        Me.AccessDenied()
      End If
    End If

    ' ListPage is assigned before bc.Apply() so the apply step already has it.
    bc.ListPage = "GarlaLixSettingsEmail.aspx"
    bc.Apply()

    ' Both checks need the action that bc.Apply() sets up, so they come after it; failures only
    ' add messages.
    ValidateDocumentType()
    ValidateRequestType()

    InitUI()

  End Sub

  ''' <summary>
  ''' Initialize UI
  ''' </summary>
  Private Sub InitUI()
    ' In readonly, hide buttons
    If Me.ReadOnly Then
      ' Hidden only in read-only mode; the close button stays available.
      btnSave.Visible = False
      btnSaveNew.Visible = False
      btnDelete.Visible = False
    End If

    ' Set close button
    btnClose.navigateURL = "GarlaLixSettingsEmail.aspx"

    ' License check
    General.LicenseHelper.HasValidLicense(env, ErrorMsg)

    ' Populate comboboxes
    UIHelpers.PopulateDocumentTypeComboBox(env, New List(Of ComboBox) From {DocumentType})
    ' The third argument is passed as an empty string, as it stands.
    UIHelpers.PopulateRequestTypeComboBox(env, New List(Of ComboBox) From {RequestType}, "")
  End Sub

  ''' <summary>
  ''' Skipped when no document type is chosen or the action is Delete or View. It loads the chosen
  ''' BDDocType record and adds one message per failed property check, then writes them under a
  ''' single heading. For example, Ac_Use = 2 with everything else passing gives the heading plus
  ''' one "- " line.
  ''' </summary>
  Private Sub ValidateDocumentType()
    If DocumentType.Value IsNot Nothing AndAlso bc.Action <> BCDataSourceAction.Delete AndAlso bc.Action <> BCDataSourceAction.View Then
      Dim errors As New List(Of String)

      Dim bcDocType As New Exact.Repository.BusinessComponent(env, "BDDocType")
      bcDocType.Edit(DocumentType.Value)

      If bcDocType.Prop("Ac_Use").Value <> 1 Then
        errors.Add("Relatie - Gebruiken moet zijn: Ja (Optioneel)")
      End If

      ' A _Use value of 2 fails only when its _Default is blank or whitespace, so filling the
      ' default makes it pass.
      If bcDocType.Prop("As_Use").Value = 2 AndAlso String.IsNullOrWhiteSpace(bcDocType.Prop("As_Default").Value) Then
        errors.Add("Assortiment - Gebruiken moet zijn: Ja (Optioneel), of vul een standaard waarde.")
      End If

      If bcDocType.Prop("Fi_Use").Value = 2 Then
        errors.Add("Financieel - Gebruiken moet zijn: Ja (Optioneel).")
      End If

      If bcDocType.Prop("It_Use").Value = 2 AndAlso String.IsNullOrWhiteSpace(bcDocType.Prop("It_Default").Value) Then
        errors.Add("Artikel - Gebruiken moet zijn: Ja (Optioneel), of vul een standaard waarde.")
      End If

      If bcDocType.Prop("Opportunity_Use").Value = 2 AndAlso String.IsNullOrWhiteSpace(bcDocType.Prop("Opportunity_Default").Value) Then
        errors.Add("Verkoopkans - Gebruiken moet zijn: Ja (Optioneel), of vul een standaard waarde.")
      End If

      If bcDocType.Prop("Sms_Contract_Use").Value = 2 AndAlso String.IsNullOrWhiteSpace(bcDocType.Prop("Sms_Contract_Default").Value) Then
        errors.Add("Servicecontract - Gebruiken moet zijn: Ja (Optioneel), of vul een standaard waarde.")
      End If

      If bcDocType.Prop("Sms_Config_Use").Value = 2 AndAlso String.IsNullOrWhiteSpace(bcDocType.Prop("Sms_Config_Default").Value) Then
        errors.Add("Service configuratie - Gebruiken moet zijn: Ja (Optioneel), of vul een standaard waarde.")
      End If

      If bcDocType.Prop("Pr_Use").Value = 2 AndAlso String.IsNullOrWhiteSpace(bcDocType.Prop("Pr_Default").Value) Then
        errors.Add("Project - Gebruiken moet zijn: Ja (Optioneel), of vul een standaard waarde.")
      End If

      ' The ElseIf means this field adds at most one message: Re_Use = 0 fails outright, otherwise
      ' any non-blank filter adds a warning.
      If bcDocType.Prop("Re_Use").Value = 0 Then
        errors.Add("Medewerker - Gebruiken moet zijn: Ja (Verplicht).")
      ElseIf Not String.IsNullOrWhiteSpace(bcDocType.Prop("Re_Type").Value) OrElse Not String.IsNullOrWhiteSpace(bcDocType.Prop("Re_Status").Value) OrElse Not String.IsNullOrWhiteSpace(bcDocType.Prop("Re_Selection").Value) Then
        errors.Add("Medewerker - Gebruiken kent filters voor de medewerker, controleer dat gebruikers voor wie de e-mail synch aan staan, hieraan voldoen.")
      End If

      ' AllowReplies is treated as a boolean, so a false value adds the message.
      If Not bcDocType.Prop("AllowReplies").Value Then
        errors.Add("Reacties - Gebruiken dient aan te staan.")
      End If

      If bcDocType.Prop("VersionType").Value <> "N" Then
        errors.Add("Versiebeheer wordt niet ondersteunt.")
      End If
      bcDocType = Nothing

      ' The heading is added once, and only when at least one check failed.
      If errors.Count > 0 Then
        ErrorMsg.Errors.Add(term.String(15829, "Document type"))

        For Each errorMessage In errors
          ErrorMsg.Errors.Add("- " & errorMessage)
        Next
      End If
    End If
  End Sub

  Private Sub ValidateRequestType()
    If RequestType.Value IsNot Nothing AndAlso bc.Action <> BCDataSourceAction.Delete AndAlso bc.Action <> BCDataSourceAction.View Then
      Dim errors As List(Of String)

      Dim sql As String = "select rfo.FieldID, rf.Property, l.TermID, l.XMLValue, rfo.Mandatory_Open, rfo.Mandatory_Approved
from RequestFieldOptions rfo
	inner join RequestFields rf on rf.id = rfo.FieldID
	left join RequestFieldLabels l on l.FieldID = rfo.FieldID and l.RequestType = rfo.RequestType
	inner join AbsenceTypes t on t.ID = rfo.RequestType
where rfo.RequestType = @P1 and rfo.FieldID <> 92 and (rfo.Mandatory_Open = 1 or rfo.Mandatory_Approved = 1)  -- and rfo.DefaultString is null and rfo.DefaultInt is null and rfo.DefaultDate is null and rfo.DefaultDouble is null and rfo.DefaultGuid is null
order by rfo.Position, rfo.Front"

      ' Only tests whether the result is Nothing; the returned columns are never read.
      Dim any As Boolean = (conn.QueryUnsecure(sql, RequestType.Value) IsNot Nothing)
      If any Then
        errors = New List(Of String)
        errors.Add("Er zijn 1 of meerdere velden verplicht, controleer of er standaard waardes zijn gevuld.")
        errors.Add("Verplicht kan zijn: Medewerker (let op de criteria)")
        errors.Add("Optioneel moet zijn: Relatie")

        If errors.Count > 0 Then
          ErrorMsg.Errors.Add(term.String(268, "Request type"))

          For Each errorMessage In errors
            ErrorMsg.Errors.Add("- " & errorMessage)
          Next
        End If
      End If
    End If
  End Sub

End Class
