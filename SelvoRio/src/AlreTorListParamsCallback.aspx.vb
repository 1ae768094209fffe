Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports System.Web.UI.WebControls
Imports SelvoRio.General

Public Class AlreTorListParamsCallback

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

  Private NeedParameters As Boolean = False
  Private ShowColumnHeaders As Boolean = True

  '---------------------------------------------------------------------------------------------------------------------
  Protected Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    '---------------------------------------------------------------------------------------------------------------------
    'sender handles all control events (CallBack, Button click etc.)

    Dim ID As String = Me.Request.QueryString("ID")
    If String.IsNullOrWhiteSpace(ID) = False Then
      Dim list As New EasyListWorker(Me.env, Me.term, Nothing, Nothing, Nothing, False, False, False, 0, ID, True, False, False, "", False)
      Dim hasData = list.InitList()
      Me.NeedParameters = list.HasParametersDefined AndAlso (hasData = False OrElse list.NeedSQLParameters)
      Me.ShowColumnHeaders = list.ShowColumnHeaders
    End If

  End Sub

  '---------------------------------------------------------------------------------------------------------------------
  Protected Sub OnGetData(sender As Object, e As EventArgs)
    '---------------------------------------------------------------------------------------------------------------------

    cbx.WriteValue("NeedParameters", IIf(NeedParameters, 1, 0))
    cbx.WriteValue("ShowColumnHeaders", IIf(ShowColumnHeaders, "Y", "N"))

  End Sub

End Class
