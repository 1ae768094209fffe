Imports System.Linq
Imports Exact
Imports Exact.Data
Imports Exact.Core
Imports Exact.Common
Imports Exact.Web
Imports Exact.Web.UI
Imports Exact.Web.UI.Controls
Imports System.Collections.Generic

Public Partial Class AlreTorListTotalGroup
    Inherits Exact.Web.UI.Page.Base

    Private Const PAGE_LIST As String = "AlreTorListTotals.aspx"

    ' Hoeveelheid kolomnummers die we bij de rare situatie aanbieden wanneer de
    ' kolommen van de lijst niet bepaald konden worden.
    Private Const FALLBACK_MAX_COLUMNS As Integer = 40

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = UserLicenseType.StandardUser
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Non-administrators can still open existing rows, but only to view them.
        [ReadOnly] = Not env.IsAdmin

        ' Checked before Apply so that a non-administrator never starts a new record.
        If bc.StartAction = BCDataSourceAction.DataInsert AndAlso Not env.IsAdmin Then
            AccessDenied()
            Exit Sub
        End If

        bc.ListPage = CreateListURL()
        bc.Apply()
        ' Set again after Apply, once the loaded record's own EasyListID can be read, so the Close
        ' link and the return page point at that same list.
        bc.ListPage = CreateListURL()
        btnClose.navigateURL = bc.ListPage

        InitUI()
        FillLevels()
        FillColumnPicker()
    End Sub

    Private Sub InitUI()
        hdr.Caption = "Easy List - Totalen"
        hdr.CaptionID = 0
        If bc.StartAction <> BCDataSourceAction.DataInsert Then
            hdr.CaptionSuffix = ": niveau " & CStr(bc.Prop("Level").value)
            hdr.CaptionSuffixID = 0
        Else
            hdr.CaptionSuffix = ": niveau"
            hdr.CaptionSuffixID = 0
        End If
        General.Settings.ShowLicenseErrors(env, errMsg)
    End Sub

    Private Function CurrentEasyListID() As String
        ' The list ID is taken from the loaded record first, then the page field, then the query
        ' string. On insert the record is skipped.
        If bc.StartAction <> BCDataSourceAction.DataInsert AndAlso bc.Prop("EasyListID").Value IsNot Nothing Then
            Return CStr(bc.Prop("EasyListID").Value)
        ElseIf EasyListID.Value IsNot Nothing Then
            Return CStr(EasyListID.Value)
        Else
            Return Request.QueryString("EasyListID")
        End If
    End Function

    Private Function CreateListURL() As String
        Dim url As New UrlCreator(env)
        url.Ref = PAGE_LIST
        ' Terug naar de lijst van diezelfde Easy List.
        Dim listID As String = CurrentEasyListID()
        If Not String.IsNullOrWhiteSpace(listID) Then
            url.Add("EasyListID", listID)
        End If
        Return url.ToString
    End Function

    Private Sub FillLevels()
        ' Het huidige niveau van de regel (bij bewerken) altijd als keuze
        ' aanbieden; bij nieuw is Level nog leeg.
        Dim currentLevel As Integer = -1
        If bc.StartAction <> BCDataSourceAction.DataInsert AndAlso bc.Prop("Level").Value IsNot Nothing Then
            ' If the stored level is not a number, TryParse resets currentLevel to 0, so level 0
            ' stays offered instead of the -1 "no level".
            Integer.TryParse(CStr(bc.Prop("Level").Value), currentLevel)
        End If

        ' Per lijst is elk niveau maar één keer toegestaan (0..3); al-gebruikte
        ' niveaus verbergen we, behalve het huidige van deze regel.
        Dim used As HashSet(Of Integer) = LevelsInUse(currentLevel)

        If Not used.Contains(0) Then
            Level.ListItems.Add(New ListItem("0", "0 · totaal generaal"))
        End If
        For lvl As Integer = 1 To 3
            If Not used.Contains(lvl) Then
                Level.ListItems.Add(New ListItem(lvl.ToString, lvl.ToString & " · subtotaal"))
            End If
        Next

        ' Geen vrij niveau meer: het formulier kan hier niet opgeslagen worden;
        ' sluit eventueel alleen.
        If Level.ListItems.Count = 0 Then
            errInfo.Errors.Add("Alle niveaus zijn al in gebruik; bewerk een bestaand niveau of verwijder er een.")
        End If
    End Sub

    ' Niveaus die op deze lijst al een definitie hebben (behalve `current`, het
    ' niveau van de regel zelf), zodat die niet dubbel gekozen kunnen worden.
    Private Function LevelsInUse(ByVal current As Integer) As HashSet(Of Integer)
        Dim used As New HashSet(Of Integer)
        Dim definition As General.TotalsWorker.TotalsDefinition = General.TotalsWorker.GetDefinition(env, conn, CurrentEasyListID())
        If definition IsNot Nothing Then
            For Each g As General.TotalsWorker.TotalGroup In definition.Groups
                ' Skipping the row's own level keeps it selectable while editing. On insert,
                ' current is -1 and matches no level, so every used level is hidden.
                If g.Level <> current Then
                    used.Add(g.Level)
                End If
            Next
        End If
        Return used
    End Function

    Private Sub FillColumnPicker()
        Dim currentNr As Integer = 0
        If bc.Prop("ColumnNr").Value IsNot Nothing Then
            Integer.TryParse(CStr(bc.Prop("ColumnNr").Value), currentNr)
        End If

        ' Kolommen waarop al een totaal op deze lijst staat, behalve het
        ' actuele kolomnummer van DEZE regel (dat blijft als keuze).
        Dim used As New HashSet(Of Integer)
        Dim definition As General.TotalsWorker.TotalsDefinition = General.TotalsWorker.GetDefinition(env, conn, CurrentEasyListID())
        If definition IsNot Nothing Then
            For Each g As General.TotalsWorker.TotalGroup In definition.Groups
                ' Groups with no column (ColumnNr 0 or empty, as on the grand total) never block a
                ' column.
                If g.ColumnNr > 0 AndAlso g.ColumnNr <> currentNr Then used.Add(g.ColumnNr)
            Next
        End If

        Dim cols As List(Of General.TotalsWorker.ColumnInfo) = General.TotalsWorker.GetVisibleColumnsForList(env, term, CurrentEasyListID())
        Dim offered As New HashSet(Of Integer)

        If cols Is Nothing Then
            ' De kolommen van de lijst konden niet bepaald worden. Dan tonen we een
            ' vaste lijst kolomnummers (1..FALLBACK_MAX_COLUMNS) en laten we de
            ' gebruiker zelf het nummer kiezen.
            errInfo.Errors.Add("De kolommen van de lijst konden niet worden bepaald (query met verplichte parameters, of een fout in de query). Kies het kolomnummer zelf.")
            For nr As Integer = 1 To FALLBACK_MAX_COLUMNS
                If Not used.Contains(nr) Then
                    ColumnNr.ListItems.Add(New ListItem(nr.ToString, nr.ToString))
                    offered.Add(nr)
                End If
            Next
        Else
            ' Normaal pad: de zichtbare kolommen van de lijst; checkboxen en
            ' kolommen die al een totaal hebben vallen weg.
            For Each col As General.TotalsWorker.ColumnInfo In cols
                If Not col.IsCheckbox AndAlso Not used.Contains(col.Nr) Then
                    ColumnNr.ListItems.Add(New ListItem(col.Nr.ToString, col.PickerText))
                    offered.Add(col.Nr)
                End If
            Next
        End If

        ' Het actuele (bestaande) kolomnummer van deze regel, indien niet in de
        ' aangeboden lijst, als keuze aanbieden zodat hij zichtbaar blijft.
        If currentNr > 0 AndAlso Not offered.Contains(currentNr) Then
            ColumnNr.ListItems.Add(New ListItem(currentNr.ToString, currentNr.ToString & " · (bestaat niet meer)"))
        End If
    End Sub

    ' Niveau 0 of lager wordt het totaal generaal, zonder kolom.
    Private Sub bc_BeforeUpdate(Sender As Object, e As System.EventArgs) Handles bc.BeforeUpdate
        Dim lvl As Integer = 0
        If bc.Prop("Level").Value IsNot Nothing Then Integer.TryParse(CStr(bc.Prop("Level").Value), lvl)
        ' An empty or non-numeric level leaves lvl at 0, so it is saved as the grand total with
        ' its column cleared. For example, -2 is stored as 0.
        If lvl <= 0 Then
            bc.Prop("Level").Value = 0
            bc.Prop("ColumnNr").Value = Nothing
        End If
    End Sub
End Class
