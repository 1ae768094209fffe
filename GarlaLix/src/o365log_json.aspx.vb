' Shows formatted JSON for one log record picked by RecordID. When IsEmail is 0 it loads a request
' log row's sent and received JSON, after checking that the viewer may see that request. When
' IsEmail is 1 it shows only an email debug log row's sent JSON, and only to administrators. Any
' other flag value, a missing row or a failed check ends in AccessDenied.
Imports Exact.Web.UI.Controls
Imports Exact.Data
Imports GarlaLix.General

Public Class GarlaLixLogJson : Inherits Exact.Web.UI.Page.Base

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.MultiBrowserSupport = True
        Me.AppSecurityLevel = 10
        Me.AppUserLicenseType = Exact.Common.UserLicenseType.Business
        Me.IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Missing, zero or negative IDs are turned away before any query runs.
        If Me.RecordID.Value Is Nothing OrElse Me.RecordID.Value < 1 Then
            AccessDenied() : Exit Sub
        End If
        If Me.IsEmail.Value = 0 Then
            Dim details = Me.conn.QueryUnsecure("select Json, JsonResponse, RequestID from GarlaLixLog where ID = @P1", Me.RecordID.Value, EDLQueryOptions.SingleRow, Nothing, -1)
            If details Is Nothing Then
                AccessDenied() : Exit Sub
            End If
            ' Permission is judged on the row's RequestID, the third selected column, not on the
            ' log ID.
            If Not AuthorizationHelper.MayViewRequestLog(Me.env, Me.conn, CStr(details(2))) Then
                AccessDenied() : Exit Sub
            End If
            Me.JsonSent.Value = JSonHelper.FormatJSon(CStr(details(0)))
            Me.JsonReceived.Value = JSonHelper.FormatJSon(CStr(details(1)))
            Exit Sub
        ElseIf Me.IsEmail.Value = 1 Then
            If Not Me.env.IsAdmin Then
                AccessDenied() : Exit Sub
            End If
            Dim details = Me.conn.QueryUnsecure("select Json from GarlaLixDebugLogEmail where ID = @P1", Me.RecordID.Value, EDLQueryOptions.SingleValue, Nothing, -1)
            If details Is Nothing Then
                AccessDenied() : Exit Sub
            End If
            Me.JsonSent.Value = JSonHelper.FormatJSon(CStr(details))
            ' Email rows hold only sent JSON, so the received section is hidden.
            Me.csJsonReceived.Visible = False
        Else
            AccessDenied() : Exit Sub
        End If
    End Sub

End Class
