' Shows admins a debug list of logged emails from the GarlaLixDebugLogEmail table, joined to the
' absence requests and discussion documents matched to each email. Page_Load fills the filter
' controls, finds the current user and decides whether the list is visible. lstLog_OnQuery then
' builds filtered SQL from those controls and stores the result in lstLog.Data, and
' lstLog_OnGetData renders one row per record. The currentUser field links load and query by
' limiting rows to that user's email when no user filter applies.
Imports GarlaLix.General
Imports GarlaLix.General.Models
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls
Imports Exact.Web.Standard
Imports Exact.Core.Tools

Public Class GarlaLixLogEmailDebug
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Each ordinal is the column index in the query's Select list, so ID is 0 and DocumentHID is
    ''' 9; changing that list requires the same change here.
    ''' </summary>
    Private Enum Fields
        ID
        Email
        Subject
        SysCreated
        IsInbox
        Logmessage
        FoundRequestID
        FoundDocumentID
        RequestHID
        DocumentHID
    End Enum

    ''' <summary>
    ''' Stays Nothing when no user is found for the current resource; the query then adds no email
    ''' condition unless a user filter is chosen.
    ''' </summary>
    Private currentUser As User = Nothing

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = UserLicenseType.CrmBusiness

        ' Override on Page.Base
        IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not env.IsAdmin Then AccessDenied()

        '#Huidige gebruiker bepalen
        Dim queryUser As New Queries.UserQuery(env, conn)
        ' Only the first user returned for the resource is kept.
        Dim tmpUser As List(Of User) = queryUser.GetUsersForEmail(env.ResourceID)
        If tmpUser Is Nothing OrElse tmpUser.Count = 0 Then
            If Not env.IsAdmin Then
                AccessDenied()
            End If
        Else
            currentUser = tmpUser(0)
        End If

        '#Defaultfilter
        csFilter2.Visible = env.IsAdmin
        If env.IsAdmin Then
            ' Passes 0 instead of the resource ID to fill the user filter, with each item keyed by
            ' email address.
            Dim users As List(Of User) = queryUser.GetUsersForEmail(0)
            If Not users Is Nothing Then
                For Each u As User In users
                    FilterUser.ListItems.Add(New ListItem(u.EMail, u.FullName))
                Next
            End If
        End If
        ' The value B adds no direction condition in the query, so it behaves like an empty
        ' filter.
        FilterDirection.ListItems.Add(New Exact.Web.UI.Controls.ListItem("B", "Both", 5586))
        FilterDirection.ListItems.Add(New Exact.Web.UI.Controls.ListItem("I", "Incoming", 24764))
        FilterDirection.ListItems.Add(New Exact.Web.UI.Controls.ListItem("O", "Outgoing", 24765))

        '#Lijst tonen
        If FilterSysCreated.Value Is Nothing AndAlso FilterSubject.Value Is Nothing AndAlso FilterUser.Value Is Nothing Then
            lstLog.Visible = False
            If IsPostBack Then ErrorMsg.Errors.Add("U dient een selectie te maken om te tonen.")
        Else
            lstLog.Visible = True
        End If
    End Sub

    Protected Sub lstLog_OnQuery(sender As Object, e As EventArgs)
        If lstLog.Visible Then
            Dim query As New QueryBuilder(conn)
            With query
                .Select = "d.ID, d.Email, d.Subject, d.SysCreated, d.IsInbox, d.Logmessage, d.FoundRequestID, d.FoundDocumentID, a.HID, bd.HID"
                .From = "[GarlaLixDebugLogEmail] d (nolock)"
                ' Left joins keep log rows that matched no request or document; their HID columns
                ' then come back as Nothing.
                .AppendFrom(JoinType.Left, "Absences a (nolock)", "a.ID = d.FoundRequestID")
                .AppendFrom(JoinType.Left, "BacoDiscussions bd (nolock)", "bd.ID = d.FoundDocumentID")

                ' Both date bounds are inclusive and applied independently, so a single bound
                ' gives an open-ended range.
                If Not FilterSysCreated.ValueFrom Is Nothing Then .AppendWhere("d.SysCreated", Operators.GreaterThanOrEqual, FilterSysCreated.ValueFrom)
                If Not FilterSysCreated.ValueTo Is Nothing Then .AppendWhere("d.SysCreated", Operators.SmallerThanOrEqual, FilterSysCreated.ValueTo)
                If Not FilterSubject.Value Is Nothing Then .AppendWhere("d.Subject", Operators.Like, "%" & FilterSubject.Value & "%")

                ' An admin's user choice takes precedence; otherwise rows are limited to the
                ' current user's email, and with neither no email condition is added.
                If env.IsAdmin AndAlso Not FilterUser.Value Is Nothing Then
                    .AppendWhere("d.Email", FilterUser.Value)
                ElseIf Not currentUser Is Nothing Then
                    .AppendWhere("d.Email", currentUser.EMail)
                End If
                If Not FilterDirection.Value Is Nothing Then
                    If FilterDirection.Value = "I" Then
                        .AppendWhere("d.IsInbox", 1)
                    ElseIf FilterDirection.Value = "O" Then
                        .AppendWhere("d.IsInbox", 0)
                    End If
                End If

                .OrderBy = "SysCreated"
            End With
            lstLog.Data = conn.Query(query)
            If lstLog.Data Is Nothing OrElse lstLog.Rows = 0 Then
                errNoDataFound.Errors.Add(term.String(6450, "No data found."))
            End If
        End If
    End Sub

    Protected Sub lstLog_OnGetData(sender As Object, e As EventArgs)
        If Not lstLog.Data Is Nothing AndAlso lstLog.Rows <> 0 AndAlso lstLog.Visible Then
            Dim x As Integer = 0
            With lstLog
                ' UBound gives the last row index of the two-dimensional Data array, so 3 rows
                ' loop x from 0 to 2.
                While (x <= UBound(.Data))
                    .RowStart(x)

                    .RowCell(.Data(x, Fields.Email), , True)

                    ' Any non-zero IsInbox is shown as incoming.
                    If .Data(x, Fields.IsInbox) = 0 Then
                        .RowCellTerm(24765, "Outgoing")
                    Else
                        .RowCellTerm(24764, "Incoming")
                    End If

                    .RowCell(.Data(x, Fields.Subject), , True)
                    .RowCell(.Data(x, Fields.Logmessage), , True)

                    ' A Nothing HID from the left join renders an empty cell so later columns stay
                    ' aligned.
                    If .Data(x, Fields.DocumentHID) Is Nothing Then
                        .RowCell("", , True)
                    Else
                        .RowCellStandardRef(FormatHumanID(.Data(x, Fields.DocumentHID)), StandardRef.MoneyOrder, .Data(x, Fields.FoundDocumentID))
                    End If

                    If .Data(x, Fields.RequestHID) Is Nothing Then
                        .RowCell("", , True)
                    Else
                        .RowCellStandardRef(FormatHumanID(.Data(x, Fields.RequestHID)), StandardRef.Absence, .Data(x, Fields.FoundRequestID))
                    End If

                    .RowCellDate(.Data(x, Fields.SysCreated))

                    ' The record ID is URL-encoded into the popup address opened on click.
                    .RowCellImageRef("preview.svg", "#", , , "onClick=""OpenEasyPopUp('o365log_json.aspx?IsEmail=1&RecordID=" & Server.UrlEncode(.Data(x, Fields.ID)) & "', false);""")

                    .RowEnd()
                    x += 1
                End While
            End With
        End If
    End Sub

End Class
