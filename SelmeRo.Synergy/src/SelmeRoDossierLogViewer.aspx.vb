' Lists signing-request log entries for administrators in a paged grid with filters, joining each
' entry to its absence request. Page_Load checks access, sets how the paging key is validated,
' then GetData builds one query from AppendSorting and AppendWhere. The page uses keyset paging:
' the grid's Paging.Value holds the sort-column value of the last shown row. AppendWhere turns
' that value into a seek condition, and SetListViewPagingValue sets it again while Log_OnGetData
' renders. The four Select Case blocks on lvLog.SortColumn must map each grid column to the same
' log field, or pages skip or repeat rows.
Imports SelmeRo.Synergy.General.Extensions
Imports Exact.Common
Imports Exact.Data
Imports Exact.Core
Imports SelmeRo.Synergy.General

Partial Public Class SelmeRoDossierLogViewer
   Inherits Exact.Web.UI.Page.Base

   ''' <summary>
   ''' Column positions in the Object(,) result; the order must match the Select list in GetData
   ''' exactly, since every cell is read by these indexes.
   ''' </summary>
   Private Enum Fields
        RequestID = 0
        RequestHID
        RequestDescription
        SysCreated
        SysModified
        IsCompleted
        IsRejected
        ''' <summary>
        ''' Holds a.ID from the Absences join; Log_OnGetData reads an empty value as a request that
        ''' no longer exists there.
        ''' </summary>
        AbsencesID
        StiplyID
        DocumentSignCount
        DocumentAttachmentCount
        SMSCount
        iDinCount
        iDinCompleteCount
    End Enum

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
      MyBase.MultiBrowserSupport = True
      MyBase.AppSecurityLevel = 10
      MyBase.AppUserLicenseType = CType(10, Exact.Common.UserLicenseType)
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Both conditions are required: a user with the role who is not an admin is still refused.
        If Not (env.IsUserInRole(LicensedRole.WebAppSelmeRo)) OrElse Not (env.IsAdmin) Then
            AccessDenied()
        End If

        ' An unlicensed installation can still view the log, but the page is put into read-only
        ' mode.
        If Not General.Validators.SelmeRoIsLicensed(env, ErrorMsg) Then
            MyBase.ReadOnly = True
        End If
        ' The paging value's validation type must be set from the sort column before GetData reads
        ' Paging.Value, so a date key is validated as a date and a flag as a flag.
        SetListViewPagingValidation()
        GetData()
    End Sub

    Private Sub GetData()
        Dim qb As New QueryBuilder(conn)
        With qb
            ' Only one page is fetched per request. WithTies can return more rows than PageSize
            ' when the last sort values are equal, which SetListViewPagingValue handles by
            ' checking Rows >= PageSize.
            .Top = lvLog.PageSize
            .WithTies = True
            .Select = "l.RequestID, l.RequestHID, l.RequestDescription, l.SysCreated, l.SysModified, l.IsCompleted, l.IsRejected, a.ID, l.StiplyID, l.DocumentSignCount, l.DocumentAttachmentCount, l.SMSCount, l.iDinCount, l.iDinCompleteCount"
            .From = "SelmeRoLog l"

            .AppendFrom(CType(1, JoinType), "Absences a", "a.ID = l.RequestID")

            AppendSorting(qb)
            AppendWhere(qb)

            lvLog.Data = CType(conn.Query(qb, Nothing, CType(0, EDLQueryOptions), Nothing, -1), Object(,))

        End With

    End Sub

    ''' <summary>
    ''' An unknown or empty SortColumn falls back to SysModified descending, matching the fallback
    ''' in AppendWhere and SetListViewPagingValue.
    ''' </summary>
    Private Sub AppendSorting(ByRef qb As QueryBuilder)
        Select Case lvLog.SortColumn
            Case "colID"
                qb.AppendOrderBy("l.RequestHID", lvLog.SortDescending)
            Case "colDescription"
                qb.AppendOrderBy("l.RequestDescription", lvLog.SortDescending)
            Case "colSent"
                qb.AppendOrderBy("l.SysCreated", lvLog.SortDescending)
            Case "colFinished"
                qb.AppendOrderBy("l.SysModified", lvLog.SortDescending)
            Case "colCompleted"
                qb.AppendOrderBy("l.IsCompleted", lvLog.SortDescending)
            Case "colRejected"
                qb.AppendOrderBy("l.IsRejected", lvLog.SortDescending)
            Case "colDossierID"
                qb.AppendOrderBy("l.StiplyID", lvLog.SortDescending)
            Case Else
                qb.AppendOrderBy("l.SysModified", True)
        End Select
    End Sub

    Private Sub AppendWhere(ByRef qb As QueryBuilder)
        ' Paging.Value is Nothing on the first page and after an empty result. Otherwise it limits
        ' rows to those past the last shown key in the current sort direction. Example: with
        ' colSent, PageSize 20 and descending order, the next page starts after the SysCreated of
        ' row 19.
        If Not IsNothing(lvLog.Paging.Value) Then
            With qb
                Select Case lvLog.SortColumn
                    Case "colID"
                        .AppendWhere(New String() {"l.RequestHID"}, lvLog.Paging.Value, lvLog.SortDescending)
                    Case "colDescription"
                        .AppendWhere(New String() {"l.RequestDescription"}, lvLog.Paging.Value, lvLog.SortDescending)
                    Case "colSent"
                        .AppendWhere(New String() {"l.SysCreated"}, lvLog.Paging.Value, lvLog.SortDescending)
                    Case "colFinished"
                        .AppendWhere(New String() {"l.SysModified"}, lvLog.Paging.Value, lvLog.SortDescending)
                    Case "colCompleted"
                        .AppendWhere(New String() {"l.IsCompleted"}, lvLog.Paging.Value, lvLog.SortDescending)
                    Case "colRejected"
                        .AppendWhere(New String() {"l.IsRejected"}, lvLog.Paging.Value, lvLog.SortDescending)
                    Case "colDossierID"
                        .AppendWhere(New String() {"l.StiplyID"}, lvLog.Paging.Value, lvLog.SortDescending)
                    Case Else
                        .AppendWhere(New String() {"l.SysModified"}, lvLog.Paging.Value, True)
                End Select
            End With
        End If

        ' A parse is tried only when either the date or the time part is filled; the two are
        ' joined with a space, so a date alone or a time alone is parsed as it stands.
        Dim dtStartSent As Object
        If Not IsNothing(StartDateSent.Value) OrElse Not IsNothing(StartTimeSent.Value) Then
            Dim strStarDateSent As String = StartDateSent.Value & " " & StartTimeSent.Value
            Date.TryParse(strStarDateSent, dtStartSent)
        End If

        Dim dtEndSent As Object
        If Not IsNothing(EndDateSent.Value) OrElse Not IsNothing(EndTimeSent.Value) Then
            Dim strEnDateSent As String = EndDateSent.Value & " " & EndTimeSent.Value
            Date.TryParse(strEnDateSent, dtEndSent)
        End If

        ' When an end time is given, the end bound becomes text with ".999" after it, so the whole
        ' final second counts. For example, an end of 17:30:00 becomes its ToString text followed
        ' by ".999".
        If Not IsNothing(dtEndSent) AndAlso Not IsNothing(EndTimeSent.Value) Then
            dtEndSent = FormatCustomDateTime(dtEndSent, 999)
        End If

        qb.AppendWhere("l.SysCreated", dtStartSent, dtEndSent)

        Dim dtStartFinished As Object
        If Not IsNothing(StartDateFinished.Value) OrElse Not IsNothing(StartTimeFinished.Value) Then
            Dim strStarDateFinished As String = StartDateFinished.Value & " " & StartTimeFinished.Value
            Date.TryParse(strStarDateFinished, dtStartFinished)
        End If

        Dim dtEndFinished As Object
        If Not IsNothing(EndDateFinished.Value) OrElse Not IsNothing(EndTimeFinished.Value) Then
            Dim strEnDateFinished As String = EndDateFinished.Value & " " & EndTimeFinished.Value
            Date.TryParse(strEnDateFinished, dtEndFinished)
        End If

        If Not IsNothing(dtEndFinished) AndAlso Not IsNothing(EndTimeFinished.Value) Then
            dtEndFinished = FormatCustomDateTime(dtEndFinished, 999)
        End If

        ' A finish time only counts for completed or rejected entries, matching Log_OnGetData,
        ' which shows SysModified only for those. Any finished-date filter therefore also excludes
        ' open entries.
        If (dtStartFinished IsNot Nothing) OrElse (dtEndFinished IsNot Nothing) Then
            qb.AppendWhere("l.SysModified", dtStartFinished, dtEndFinished)
            qb.AppendWhereUnsecure("(l.IsCompleted = 1 or l.IsRejected = 1)")
        End If

        ' Result 1 keeps completed entries, 2 keeps rejected ones, and 3 keeps entries that are
        ' neither; other values add no filter.
        If Result.Value IsNot Nothing Then
            If Result.Value = 1 Then
                qb.AppendWhere("l.IsCompleted", 1)
            ElseIf Result.Value = 2 Then
                qb.AppendWhere("l.IsRejected", 1)
            ElseIf Result.Value = 3 Then
                qb.AppendWhereUnsecure("(l.IsCompleted = 0 and l.IsRejected = 0)")
            End If
        End If

        If RequestHID.Value IsNot Nothing Then
            ' The typed human ID is parsed first; a result of zero or less adds no filter instead
            ' of matching nothing.
            Dim RequestID As Integer = Tools.ParseHumanID(CStr(RequestHID.Value))
            If RequestID > 0 Then
                qb.AppendWhere("l.RequestHID", RequestID)
            End If
        End If

        If Description.Value IsNot Nothing Then
            ' The comparison operator comes from DescriptionOptions, so the same text can be
            ' matched in different ways depending on that choice.
            qb.AppendWhere("l.RequestDescription", CType(DescriptionOptions.Value, Exact.Data.Operators), Description.Value)
        End If

        If DossierID.Value IsNot Nothing AndAlso DossierID.Value > 0 Then
            qb.AppendWhere("l.StiplyID", DossierID.Value)
        End If
    End Sub

    ''' <summary>
    ''' Returns a string: the date's culture-dependent ToString text, a dot, then the fraction
    ''' digits. The query bound is therefore passed as text, not as a Date.
    ''' </summary>
    Private Function FormatCustomDateTime(ByVal dtDate As Object, ByVal nFraction As Integer) As String
        Dim res As String = ""
        res = CStr(dtDate.ToString & "." & nFraction)

        Return res
    End Function

    Private Sub SetListViewPagingValidation()
        Select Case lvLog.SortColumn
            Case "colID"
                lvLog.Paging.ValidationAs = CType(0, Exact.Web.UI.Controls.ValidationAs)
            Case "colDescription"
                lvLog.Paging.ValidationAs = CType(0, Exact.Web.UI.Controls.ValidationAs)
            Case "colSent"
                lvLog.Paging.ValidationAs = CType(7, Exact.Web.UI.Controls.ValidationAs)
            Case "colFinished"
                lvLog.Paging.ValidationAs = CType(7, Exact.Web.UI.Controls.ValidationAs)
            Case "colCompleted"
                lvLog.Paging.ValidationAs = CType(10, Exact.Web.UI.Controls.ValidationAs)
            Case "colRejected"
                lvLog.Paging.ValidationAs = CType(10, Exact.Web.UI.Controls.ValidationAs)
            Case "colDossierID"
                lvLog.Paging.ValidationAs = CType(2, Exact.Web.UI.Controls.ValidationAs)
            Case Else
                lvLog.Paging.ValidationAs = CType(7, Exact.Web.UI.Controls.ValidationAs)
        End Select
    End Sub

    ''' <summary>
    ''' Runs after each rendered row but always reads the last row, and only when a full page was
    ''' returned. A short page means there is nothing further, so the previous key is left
    ''' unchanged.
    ''' </summary>
    Private Sub SetListViewPagingValue()
        With lvLog
            If .Rows >= .PageSize Then
                Select Case lvLog.SortColumn
                    Case "colID"
                        .Paging.Value = CType(.Data, Object(,))(.Rows - 1, Fields.RequestHID) 'value row == ID
                    Case "colDescription"
                        .Paging.Value = CType(.Data, Object(,))(.Rows - 1, Fields.RequestDescription)
                    Case "colSent"
                        .Paging.Value = CType(.Data, Object(,))(.Rows - 1, Fields.SysCreated)
                    Case "colFinished"
                        ' An entry without a completed flag gets a fixed far-future date as its
                        ' key instead of its SysModified value.
                        If CType(.Data, Object(,))(.Rows - 1, Fields.IsCompleted) Is Nothing Then
                            .Paging.Value = New DateTime(2099, 12, 31)
                        Else
                            .Paging.Value = CType(.Data, Object(,))(.Rows - 1, Fields.SysModified)
                        End If
                    Case "colCompleted"
                        .Paging.Value = CType(.Data, Object(,))(.Rows - 1, Fields.IsCompleted)
                    Case "colRejected"
                        .Paging.Value = CType(.Data, Object(,))(.Rows - 1, Fields.IsRejected)
                    Case "colDossierID"
                        .Paging.Value = CType(.Data, Object(,))(.Rows - 1, Fields.StiplyID)
                    Case Else
                        .Paging.Value = CType(.Data, Object(,))(.Rows - 1, Fields.SysModified)
                End Select
            End If
        End With
    End Sub

    Public Sub Log_OnGetData()
        ' An empty result shows one cell spanning every column and clears the paging key, so the
        ' next request starts again from the first page.
        If lvLog.Rows = 0 Then
            lvLog.RowStart(0)
            lvLog.RowCell(env.Term.String(6450, "No data found."), "colspan=""" & lvLog.ColSpan & """", True)
            lvLog.RowEnd()
            lvLog.Paging.Value = Nothing
        Else
            For r As Integer = 0 To lvLog.Rows - 1
                With lvLog
                    .RowStart(r)
                    ' Without a matching absence there is nothing to link to, so the formatted ID
                    ' is shown as plain text with a warning icon and tooltip.
                    If String.IsNullOrWhiteSpace(CStr(CType(.Data, Object(,))(r, Fields.AbsencesID))) Then
                        'De aanvraag is niet meer aanwezig in de absence tabel.
                        .RowCell(String.Format("{0} <img src=""images/exclamation.svg"" alt="""" Title=""{1}"" />", Tools.FormatHumanID(CStr(CType(.Data, Object(,))(r, Fields.RequestHID))),
                            term.String(43416, "The request cannot be found.")), String.Format("Title=""{0}""", term.String(43416, "The request cannot be found.")), False)

                    Else
                        ' Otherwise the formatted human ID becomes a standard reference link built
                        ' from the internal RequestID.
                        .RowCellStandardRef(Tools.FormatHumanID(CStr(CType(.Data, Object(,))(r, Fields.RequestHID))), CType(3, Exact.Web.Standard.StandardRef), CStr(CType(.Data, Object(,))(r, Fields.RequestID)), "", "")
                    End If

                    .RowCell(CStr(CType(.Data, Object(,))(r, Fields.RequestDescription)), "", True)
                    .RowCellDate(CDate(CType(.Data, Object(,))(r, Fields.SysCreated)), CType(0, DateTimeFormat), "")
                    ' The finish column is left empty for open entries, because SysModified is
                    ' only a finish time once the entry is completed or rejected.
                    If CBool(CType(.Data, Object(,))(r, Fields.IsCompleted)) OrElse CBool(CType(.Data, Object(,))(r, Fields.IsRejected)) Then
                        .RowCellDate(CDate(CType(.Data, Object(,))(r, Fields.SysModified)), CType(0, DateTimeFormat), "")
                    Else
                        .RowCell("", "", True)
                    End If
                    .RowCellCheck(CBool(CType(.Data, Object(,))(r, Fields.IsCompleted)), CType(1, Exact.Web.UI.Page.Base.Checkmark), "")
                    .RowCellCheck(CBool(CType(.Data, Object(,))(r, Fields.IsRejected)), CType(1, Exact.Web.UI.Page.Base.Checkmark), "")
                    ' The cells are written in a fixed order that must match the grid's column
                    ' layout, ending with the five count columns.
                    .RowCell(CStr(CType(.Data, Object(,))(r, Fields.StiplyID)), "", True)
                    .RowCellNumber(CType(.Data, Object(,))(r, Fields.DocumentSignCount), 0, "")
                    .RowCellNumber(CType(.Data, Object(,))(r, Fields.DocumentAttachmentCount), 0, "")
                    .RowCellNumber(CType(.Data, Object(,))(r, Fields.SMSCount), 0, "")
                    .RowCellNumber(CType(.Data, Object(,))(r, Fields.iDinCount), 0, "")
                    .RowCellNumber(CType(.Data, Object(,))(r, Fields.iDinCompleteCount), 0, "")

                    .RowEnd()
                End With

                ' Called inside the loop, so after the final row Paging.Value holds the last row's
                ' key for the next page.
                SetListViewPagingValue()
            Next r
        End If
    End Sub

End Class
