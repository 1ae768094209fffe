Imports SelvoRio.General
Imports Exact.Web.Standard
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.WebParts.General
Imports System.Linq
Imports System.Web.Script.Serialization

Public Class AlreTorListBulk

  Inherits Exact.Web.UI.Page.Base


  '---------------------------------------------------------------------------------------------------------------------

  '---------------------------------------------------------------------------------------------------------------------
  Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
    '---------------------------------------------------------------------------------------------------------------------

    MultiBrowserSupport = True

    AppSecurityLevel = 10
    AppUserLicenseType = UserLicenseType.Author

    IgnoreCallStack = True

    ' ========== END DO NOT EDIT ========== 
  End Sub

  '---------------------------------------------------------------------------------------------------------------------

  '---------------------------------------------------------------------------------------------------------------------
  Protected Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    '---------------------------------------------------------------------------------------------------------------------
    'sender handles all control events (CallBack, Button click etc.)

    If General.Settings.HasEasyVerifyLicense(env) Then
      Me.Response.ContentType = "application/json"
      Dim result As New BulkActionWorker.BulkResult
      Try
        result = Me.Run
      Catch ex As Exception
        result = New BulkActionWorker.BulkResult() With {.Success = False, .Refresh = False, .Message = ex.Message}
        Me.env.LogError(System.Web.HttpContext.Current, "EasyList bulkactie: " & ex.ToString)
      End Try

      Dim showErrors = result.ShowErrors AndAlso result.Errors IsNot Nothing AndAlso result.Errors.Count > 0

      Dim js As New JavaScriptSerializer()
      Me.Response.Write(js.Serialize(New With {.Success = result.Success, .Refresh = result.Refresh, .Message = result.Message, .Succeeded = result.Succeeded, .Failed = result.Failed, .Errors = If(showErrors, result.Errors, Nothing)}))
      Me.Response.End()
    End If

  End Sub

  ''' <summary>
  ''' Voert een bulkactie uit op basis van de POST data.
  ''' </summary>
  Private Function Run() As BulkActionWorker.BulkResult
    Dim result As New BulkActionWorker.BulkResult With {.Success = False, .Refresh = False}

    If Not Me.Request.HttpMethod.ToUpper = "POST" Then
      result.Message = "Alleen POST wordt ondersteund."
      Return result
    End If

    Dim easyListID As String = CType(Tools.ValidateGuid(Me.Request.Form("EasyListID")), String)
    If String.IsNullOrWhiteSpace(easyListID) AndAlso Not String.IsNullOrWhiteSpace(Me.Request.Form("EasyListHID")) Then easyListID = Me.ResolveHID(Me.Request.Form("EasyListHID"))
    If String.IsNullOrWhiteSpace(easyListID) Then result.Message = "De EasyList is niet opgegeven." : Return result

    Dim requestInfo As RequestInformation = RequestInformationHelper.RequestInformationForID(Me.env, Me.conn, easyListID)
    If requestInfo Is Nothing Then result.Message = "De EasyList is niet gevonden of niet goedgekeurd." : Return result
    If Not RequestInformationHelper.UserMayRead(Me.env, Me.conn, requestInfo) Then result.Message = "U heeft geen toegang tot deze EasyList." : Return result
    If Not requestInfo.AllowBulkActions Then result.Message = "Bulkacties staan uit voor deze EasyList." : Return result

    Dim payload As BulkPayload = Nothing
    If Not String.IsNullOrWhiteSpace(Me.Request.Form("Data")) Then payload = New JavaScriptSerializer().Deserialize(Of BulkPayload)(Me.Request.Form("Data"))
    If payload Is Nothing OrElse payload.Keys Is Nothing OrElse payload.Keys.Count = 0 Then result.Message = "Er zijn geen regels aangevinkt." : Return result

    Dim action As BulkActionWorker.BulkAction = BulkActionWorker.GetAction(Me.env, Me.conn, CType(Tools.ValidateGuid(payload.ActionID), String))
    If action Is Nothing OrElse Not String.Equals(action.EasyListID, requestInfo.ID, StringComparison.OrdinalIgnoreCase) Then result.Message = "De actie is niet gevonden bij deze EasyList." : Return result
    If Not BulkActionWorker.UserMayExecute(Me.env, action) Then result.Message = "U mag deze actie niet uitvoeren." : Return result

    Return New BulkActionWorker(Me.env).Execute(action, payload.Keys)
  End Function

  ''' <summary>
  ''' Omzet tekstuele HID in ID adhv. het nr.
  ''' </summary>
  Private Function ResolveHID(hidText As String) As String
    Dim hid As Integer
    If hidText.IndexOf(".") > 0 Then
      hid = Tools.ParseHumanID(hidText)
    Else
      hid = CType(Me.env.ParseNumber(hidText), Integer)
    End If
    If hid <= 0 Then Return Nothing
    Dim qb As New QueryBuilder(Me.conn)
    qb.Select = "ID"
    qb.From = "Absences"
    qb.AppendWhereParameter("HID", DataType.Number)
    qb.AppendWhere("Type", Me.env.Setting(SettingType.Option, "AlreTorListRequestType", -1))
    Dim idObj = Me.conn.Query(qb, hid, EDLQueryOptions.Scalar, Nothing, -1)
    If idObj Is Nothing Then Return Nothing Else Return idObj.ToString
  End Function

  ''' <summary>
  ''' Payload voor bulkactie.
  ''' </summary>
  Public Class BulkPayload

    Public Property EasyListID As String
    Public Property ActionID As String
    Public Property Keys As List(Of String)

  End Class

End Class
