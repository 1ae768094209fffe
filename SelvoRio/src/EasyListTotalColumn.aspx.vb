''' <summary>
''' Serves the edit page for one total column of an easy list, where admins can edit and everyone
''' else sees it read-only. On load it gates access, builds the return URL to the totals list from
''' the current list ID, and fills the column and aggregate pickers. The column picker leaves out
''' columns that already have a total, except the one being edited. Before saving it normalizes the
''' aggregate name, and after an error-free save it makes sure the list has at least one total
''' level.
''' </summary>
Public Class AlreTorListTotalColumn
    Inherits Exact.Web.UI.Page.Base

    Private Const PAGE_LIST As String = "AlreTorListTotals.aspx"
    Private Const FALLBACK_MAX_COLUMNS As Integer = 40

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles MyBase.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = Exact.Common.UserLicenseType.Accountant
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Non-admins can open existing columns but never change them.
        [ReadOnly] = Not env.IsAdmin

        ' Creating a new column is admin-only, so a non-admin who starts an insert is stopped
        ' before any UI is built.
        If bc.StartAction = Exact.Web.UI.Controls.BCDataSourceAction.InsertNew AndAlso Not env.IsAdmin Then
            AccessDenied()
            Exit Sub
        End If

        bc.ListPage = CreateListURL()
        bc.Apply()
        ' Computed again after Apply, because CurrentEasyListID reads bc.Prop values that may only
        ' be filled after that call.
        bc.ListPage = CreateListURL()

        btnClose.navigateURL = bc.ListPage

        InitUI()
        FillColumnPicker()
        FillAggregates()

    End Sub

    Private Sub InitUI()

        hdr.Caption = "Easy List - Totaalkolom"
        hdr.CaptionID = 0

        If bc.StartAction <> Exact.Web.UI.Controls.BCDataSourceAction.InsertNew Then
            ' If(..., "") turns a missing column number into an empty suffix instead of failing on
            ' Nothing.
            hdr.CaptionSuffix = ": kolom " & If(bc.Prop("ColumnNr").Value, "").ToString()
            hdr.CaptionSuffixID = 0
        Else
            hdr.CaptionSuffix = ":New"
            hdr.CaptionSuffixID = 1355
        End If

        General.Settings.ShowLicenseErrors(env, errMsg)

    End Sub

    Private Function CurrentEasyListID() As String

        ' Order of preference: the saved record's list (except when inserting), then the
        ' EasyListID control, then the query string, which can return Nothing.
        If bc.StartAction <> Exact.Web.UI.Controls.BCDataSourceAction.InsertNew AndAlso bc.Prop("EasyListID").Value IsNot Nothing Then
            Return bc.Prop("EasyListID").Value.ToString()
        ElseIf EasyListID.Value IsNot Nothing Then
            Return EasyListID.Value.ToString()
        Else
            Return Request.QueryString("EasyListID")
        End If

    End Function

    Private Function CreateListURL() As String

        Dim listURL As Exact.Core.UrlCreator = New Exact.Core.UrlCreator(env)
        listURL.Ref = PAGE_LIST

        Dim listID As String = CurrentEasyListID()
        ' The parameter is left out when no list ID is known, so the link goes to the unfiltered
        ' list page.
        If Not String.IsNullOrWhiteSpace(listID) Then
            listURL.Add("EasyListID", listID)
        End If

        Return listURL.ToString()

    End Function

    Private Sub FillColumnPicker()

        ' Stays 0 when the record has no column number or it does not parse, so no column is
        ' exempted below.
        Dim currentColumnNr As Integer = 0
        If bc.Prop("ColumnNr").Value IsNot Nothing Then
            Integer.TryParse(bc.Prop("ColumnNr").Value.ToString(), currentColumnNr)
        End If

        Dim takenColumns As New HashSet(Of Integer)()
        Dim definition As General.TotalsWorker.TotalsDefinition = General.TotalsWorker.GetDefinition(env, conn, CurrentEasyListID())
        If definition IsNot Nothing Then
            For Each existing As General.TotalsWorker.TotalColumn In definition.Columns
                ' The record's own column is not marked as taken, so it stays selectable. Example:
                ' totals on 2, 5 and 7 while editing 5 gives taken {2, 7}.
                If existing.ColumnNr <> currentColumnNr Then
                    takenColumns.Add(existing.ColumnNr)
                End If
            Next
        End If

        Dim columns As List(Of General.TotalsWorker.ColumnInfo) = General.TotalsWorker.GetVisibleColumnsForList(env, term, CurrentEasyListID())

        Dim added As New HashSet(Of Integer)()
        ' Nothing means the list's columns could not be determined, so numbers 1 to
        ' FALLBACK_MAX_COLUMNS, minus taken ones, are offered instead.
        If columns Is Nothing Then
            errInfo.Errors.Add("De kolommen van de lijst konden niet worden bepaald (query met verplichte parameters, of een fout in de query). Kies het kolomnummer zelf.")
            For i As Integer = 1 To FALLBACK_MAX_COLUMNS
                If Not takenColumns.Contains(i) Then
                    ColumnNr.ListItems.Add(New Exact.Web.UI.Controls.ListItem(i.ToString(), i.ToString()))
                    added.Add(i)
                End If
            Next
        Else
            For Each col As General.TotalsWorker.ColumnInfo In columns
                ' Checkbox columns are never offered for totals.
                If Not col.IsCheckbox AndAlso Not takenColumns.Contains(col.Nr) Then
                    ColumnNr.ListItems.Add(New Exact.Web.UI.Controls.ListItem(col.Nr.ToString(), col.PickerText))
                    added.Add(col.Nr)
                End If
            Next
            If ColumnNr.ListItems.Count = 0 Then
                errInfo.Errors.Add("Alle kolommen van deze lijst hebben al een totaal.")
            End If
        End If

        ' A saved column that no longer appears among the offered items is still added, with a
        ' marker, so the existing value can be shown.
        If currentColumnNr > 0 AndAlso Not added.Contains(currentColumnNr) Then
            ColumnNr.ListItems.Add(New Exact.Web.UI.Controls.ListItem(currentColumnNr.ToString(), currentColumnNr.ToString() & " · (bestaat niet meer)"))
        End If

    End Sub

    Private Sub FillAggregates()

        For Each a As String In General.TotalsWorker.AllAggregates
            Aggregate.ListItems.Add(New Exact.Web.UI.Controls.ListItem(a, General.TotalsWorker.AggregateCaption(a)))
        Next

    End Sub

    Private Sub EnsureTotalLevelExists()

        Dim listID As String = CurrentEasyListID()
        ' Without a list ID there is nothing to attach a level to.
        If String.IsNullOrWhiteSpace(listID) Then
            Exit Sub
        End If

        Dim definition As General.TotalsWorker.TotalsDefinition = General.TotalsWorker.GetDefinition(env, conn, listID)
        ' Any existing group means a level already exists, so nothing is created.
        If definition IsNot Nothing AndAlso definition.Groups.Count > 0 Then
            Exit Sub
        End If

        Try
            Dim totalLevel As Exact.Repository.BusinessComponent = New Exact.Repository.BusinessComponent(env, "AlreTorListTotalGroups")
            totalLevel.AddNew(Nothing, Nothing)
            totalLevel.Prop("ID").Value = Guid.NewGuid()
            ' Guid.Parse throws on a malformed ID, and the Catch below then logs it and reports
            ' it.
            totalLevel.Prop("EasyListID").Value = Guid.Parse(listID)
            totalLevel.Prop("Level").Value = 0
            ' Level 0 has no grouping column, so it is the grand total over all rows.
            totalLevel.Prop("ColumnNr").Value = Nothing
            totalLevel.Prop("Caption").Value = "Total"
            totalLevel.Prop("CaptionID").Value = 8904
            totalLevel.Prop("ShowCount").Value = False
            totalLevel.Update(False)

            errInfo.Errors.Add("Niveau 0 (totaal generaal) is er automatisch bij gemaakt; zonder niveau wordt er niets getotaliseerd.")
        Catch ex As Exception
            Dim message As String = String.Format("EasyList: niveau 0 kon niet automatisch worden aangemaakt voor lijst {0}: {1}", listID, ex.Message)
            env.LogError(System.Web.HttpContext.Current, message)
            errInfo.Errors.Add(message)
        End Try

    End Sub

    Private Sub bc_BeforeUpdate(ByVal Sender As Object, ByVal e As System.EventArgs) Handles bc.BeforeUpdate
        ' Trimmed and lowercased so that the stored value and the check below see the same form of
        ' the name, whatever was entered.
        Dim aggregateName As String = If(bc.Prop("Aggregate").Value, "").ToString().Trim().ToLowerInvariant()
        bc.Prop("Aggregate").Value = aggregateName

        ' IncludeNulls is cleared for aggregates that do not use it, so no stale flag is saved.
        If Not General.TotalsWorker.AggregateUsesIncludeNulls(aggregateName) Then
            bc.Prop("IncludeNulls").Value = False
        End If

    End Sub

    Private Sub bc_AfterUpdate(ByVal Sender As Object, ByVal e As System.EventArgs) Handles bc.AfterUpdate
        ' The level is only created after a save that produced no errors.
        If bc.Errors.Count > 0 Then
            Exit Sub
        End If

        EnsureTotalLevelExists()
    End Sub

End Class
