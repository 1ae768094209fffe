Imports Exact.Core
Imports GarlaLix.General

''' <summary>
''' Initial synchronisation: queues, once, the coming requests of the synchronised types and users
''' that have no appointment in Outlook yet (the ones that the request-type page counts), so that
''' the next calendar synchronisation creates them.
''' </summary>
Public Class GarlaLixInitialSynch
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents Action As Exact.Web.UI.Controls.InputField
    Protected WithEvents ErrorMsg As Exact.Web.UI.Controls.BCErrorMessages

    ''' <summary>
    ''' Runs before Load, so the multi-browser, security level 10 and employee licence settings are
    ''' in place before the admin check and the queries below.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = Exact.Common.UserLicenseType.Employee
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only administrators may count or queue; anyone else gets the access-denied response and
        ' no query runs.
        If Not env.IsAdmin Then
            AccessDenied()
            Exit Sub
        End If
        ' This names the humres column that marks a user as synchronised, used below as h.{column}
        ' = 1; without a configured name the page shows an error and stops.
        Dim columnName As String = Settings.GetColumnName_Calendar(env)
        If String.IsNullOrWhiteSpace(columnName) Then
            ErrorMsg.Errors.Add(term.ConstructTerm(20005, "Missing", 3807, ":Users"))
            Exit Sub
        End If
        ' One FROM/WHERE clause serves both the count and the insert: absences from today (@P1)
        ' onward, status not 2, of marked users and calendar types, with no Exchange appointment
        ' and not already waiting in the queue, so a second press does not queue them twice.
        Dim requests As String = String.Format("from Absences a
    inner join humres h on h.res_id = a.EmpID and h.{0} = 1
    inner join AbsenceTypes t on t.ID = a.Type and t.UseInCalendar = 1
    inner join GarlaLixRequestTypes c on c.LinkID = t.ID and IsNull(c.UseType, 0) = 1
    left join GarlaLixRequest r on r.LinkID = a.ID
    left join GarlaLixQueue q on q.RequestID = a.ID and q.InProcess = 0
where a.StartDate is not null and a.StartDate >= @P1 and a.Status <> 2
    and (r.LinkID is null or r.ExchangeID is null or r.ExchangeID = '')
    and q.ID is null", columnName)
        If IsPostBack AndAlso Action.Value = "1" Then
            ' The count is taken before the insert, because the new queue rows would make the same
            ' clause count 0.
            Dim queued = conn.QueryUnsecure("select count(*) " & requests, Date.Now.Date, Exact.Data.EDLQueryOptions.SingleValue)
            ' @P1 is today's date and @P2 the New queue action; rows are added with InProcess 0.
            conn.ExecUnsecure("insert into GarlaLixQueue (RequestID, RequestHID, Action, InProcess, SysCreated) select a.ID, a.HID, @P2, 0, getdate() " & requests, New Object() {Date.Now.Date, CInt(Settings.QueActions.[New])})
            ErrorMsg.Errors.Add(String.Format("{0}: {1}", term.String(0, "Requests queued"), queued))
        Else
            ErrorMsg.Errors.Add(String.Format("{0}: {1}", term.String(0, "Coming requests without an appointment in Outlook"), conn.QueryUnsecure("select count(*) " & requests, Date.Now.Date, Exact.Data.EDLQueryOptions.SingleValue)))
        End If
    End Sub
End Class
