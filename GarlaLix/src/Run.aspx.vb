Option Explicit On
Option Strict On

Imports System.Web.SessionState
Imports System.Web.UI.WebControls
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports Exact.Core
Imports Exact.Core.Interfaces.Services
Imports Exact.Core.Services
Imports Exact.Repository
Imports Exact.Common
Imports GarlaLix.Jobs
Imports System.Web.Hosting

Public Class GarlaLixRun
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' The Init event is used to setup the page
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Allow Multi Browser Support
        Me.MultiBrowserSupport = True

        ' Set the application Security and User License types
        AppSecurityLevel = 10
        AppUserLicenseType = UserLicenseType.Employee 'Employee license       

        ' Skip the workflow and callstack processing
        Me.IgnoreCallStack = True        
    End Sub

    ''' <summary>
    ''' The Load event is used to get data from the database and show them on a form, any reading or calculation should be done in this action
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This code allows to check if the current user is admin user. If not, the access to the webpage is denied
        If Not env.IsAdmin Then
            ' Exit explicitly so no job can start for a non-administrator even if AccessDenied
            ' returns.
            Me.AccessDenied()
            Exit Sub
        End If

        ' Jobs run only on a postback; the first request just shows the conflict warning and
        ' stops.
        If Not IsPostBack Then
            ErrorMsg.Errors.Add("Note that running the job from here can conflict with the background-job.")
            Exit Sub
        End If

        ' Shared by both jobs; each branch assigns it before testing, so errors never carry over
        ' between jobs.
        Dim RunErrors As List(Of String)
        If CBool(RunCalendarCategories.Value) Then
            RunErrors = (New CalenderCategorySynch(env)).OnStartProcessASPX(0)
            ' Only Nothing means no errors; an empty list still adds the bold caption heading.
            If RunErrors IsNot Nothing Then
                ErrorMsg.Errors.Add(String.Format("<b>{0}</b>", term.ConstructTerm(cfRunCalendarCategories.CaptionID, cfRunCalendarCategories.Caption, cfRunCalendarCategories.CaptionSuffixID, cfRunCalendarCategories.CaptionSuffix)), True)
                For Each RunError In RunErrors
                    ErrorMsg.Errors.Add(RunError)
                Next
            End If
        End If

        ' With both boxes ticked, categories run first, then events, in the same request.
        If CBool(RunSendEvents.Value) Then
            RunErrors = (New CalenderSynch(env)).OnStartProcessASPX(0)
            If RunErrors IsNot Nothing Then
                ErrorMsg.Errors.Add(String.Format("<b>{0}</b>", term.String(cfRunSendEvents.CaptionID, cfRunSendEvents.Caption)), True)
                For Each RunError In RunErrors
                    ErrorMsg.Errors.Add(RunError)
                Next
            End If
        End If

        ' The e-mail job's manual entry, as for the calendar.
        If CBool(RunEmail.Value) Then
            RunErrors = (New EmailSynch(env)).OnStartProces(env)
            If RunErrors IsNot Nothing Then
                ErrorMsg.Errors.Add(String.Format("<b>{0}</b>", term.String(cfRunEmail.CaptionID, cfRunEmail.Caption)), True)
                For Each RunError In RunErrors
                    ErrorMsg.Errors.Add(RunError)
                Next
            End If
        End If
    End Sub

End Class
