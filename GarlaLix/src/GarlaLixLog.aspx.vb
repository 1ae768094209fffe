' Shows the log entries recorded for one request in the lstLog list, once the request ID is
' present and the user may view that request's log. Page_Load performs those checks and points the
' close button back to the request page. lstLog_OnQuery fills lstLog.Data with the log rows,
' newest first. lstLog_OnGetData then renders each row from that data, so it depends on the query
' handler having run first.
Imports System.Web.UI
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page


Partial Public Class GarlaLixLog
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Each value is a column index into lstLog.Data and matches the column order of the SELECT in
    ''' lstLog_OnQuery, so the two must be changed together.
    ''' </summary>
    Private Enum Fields
        ID = 0
        Email = 1
        Direction = 2
        Action = 3
        Success = 4
        [Error] = 5
        SysCreated = 6
    End Enum


#Region "Page events"
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.MultiBrowserSupport = True

        Me.AppSecurityLevel = 10
        Me.AppUserLicenseType = Exact.Common.UserLicenseType.Full
        Me.IgnoreCallStack = True
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Without a request ID there is nothing to authorize against, so access is refused before
        ' the authorization lookup runs.
        If RequestID.Value Is Nothing Then
            Me.AccessDenied()
            Exit Sub
        End If
        If Not General.AuthorizationHelper.MayViewRequestLog(env, conn, CStr(RequestID.Value)) Then
            AccessDenied()
            Exit Sub
        End If
        ' The ID is URL-encoded so that any character in it cannot break the query string of the
        ' return link.
        btnClose.navigateURL = "WflRequest.aspx?BCAction=1&ID=" & Server.UrlEncode(CStr(RequestID.Value))
    End Sub

#End Region

    Protected Sub lstLog_OnQuery(sender As Object, e As System.EventArgs)
        Dim SQL As String = "select ID, Email, Direction, Action, Success, Error, SysCreated" & vbCrLf & _
        "from GarlaLixLog" & vbCrLf & _
        "where RequestID = @P1" & vbCrLf & _
        "order by SysCreated desc"
        With lstLog
            ' The request ID is passed as parameter @P1 rather than concatenated into the SQL
            ' text.
            .Data = conn.QueryUnsecure(SQL, RequestID.Value)
            If .Data Is Nothing OrElse .Rows = 0 Then
                errNoDataFound.Errors.Add(term.String(6450, "No data found."))
            End If
        End With
    End Sub

    Protected Sub lstLog_OnGetData(sender As Object, e As System.EventArgs)
        If lstLog.Data Is Nothing OrElse lstLog.Rows = 0 Then
            Exit Sub
        End If
        Dim R As Integer = 0
        With lstLog
            ' UBound on the two-dimensional Data array gives the upper bound of the first
            ' dimension, so R runs over every row; for example, 3 rows give R = 0 to 2.
            For R = 0 To UBound(.Data)
                .RowStart(R)
                .RowCellDate(CDate(.Data(R, Fields.SysCreated)), Exact.Common.DateTimeFormat.ShortDateLongTime, "")
                .RowCell(CStr(.Data(R, Fields.Email)), "", True)

                Select Case .Data(R, Fields.Direction)
                    Case "I"
                        .RowCellTerm(24764, "Incoming")
                    Case "O"
                        .RowCellTerm(24765, "Outgoing")
                    Case "Q"
                        .RowCellTerm(0, "Queue")
                    ' Codes other than I, O and Q are shown as raw text instead of being dropped,
                    ' so each row keeps the same number of cells.
                    Case Else
                        .RowCell(CStr(.Data(R, Fields.Direction)), "", True)
                End Select

                Select Case .Data(R, Fields.Action)
                    Case GarlaLix.General.Settings.QueActions.[New]
                        .RowCellTerm(1355, "New")
                    Case GarlaLix.General.Settings.QueActions.Update
                        .RowCellTerm(29427, "Update")
                    Case GarlaLix.General.Settings.QueActions.Delete
                        .RowCellTerm(16636, "Delete")
                    Case GarlaLix.General.Settings.QueActions.Decline
                        .RowCellTerm(0, "Afwijzen")
                    Case Else
                        .RowCell(CStr(.Data(R, Fields.Action)), "", True)
                End Select

                .RowCellCheck(CBool(.Data(R, Fields.Success)))
                ' Queue entries get an empty cell where other rows get the preview icon, which
                ' keeps the error column aligned.
                If .Data(R, Fields.Direction) = "Q" Then
                    .RowCell("")
                Else
                    .RowCellImageRef("preview.svg", "#", , , "onClick=""OpenEasyPopUp('o365log_json.aspx?RecordID=" & Server.UrlEncode(CStr(.Data(R, Fields.ID))) & "', false);""")
                End If
                .RowCell(CStr(.Data(R, Fields.Error)), "", True)
                .RowEnd()
            Next
        End With
    End Sub
End Class
