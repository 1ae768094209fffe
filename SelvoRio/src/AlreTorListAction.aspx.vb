Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Web.UI
Imports Exact.Web.UI.Controls
Imports Exact.Data
Imports Exact.Repository

Public Class AlreTorListAction
    Inherits Exact.Web.UI.Page.Base

    Private Const PAGE_LIST As String = "AlreTorListActions.aspx"
    ''' <summary>
    ''' Only tables that match the name pattern and have a _BCComponent column are offered, sorted
    ''' by name.
    ''' </summary>
    Private Const SQL_EASYVERIFY_TABLES As String = "select t.TABLE_NAME as Code, t.TABLE_NAME as Value " _
                                                  & "from INFORMATION_SCHEMA.TABLES t " _
                                                  & "where t.TABLE_NAME Like '_AlreTor_%' " _
                                                  & "and exists(select * from INFORMATION_SCHEMA.COLUMNS c where c.TABLE_NAME = t.TABLE_NAME and c.COLUMN_NAME in ('_BCComponent')) " _
                                                  & "order by 1"
    ' Parameter-velden (CardField ID + control ID) en de samengestelde waarde.
    Private Const PARAM_FIELD_PREFIX As String = "Param"
    Private Const PARAM_NAMES_SEPARATOR As String = "|"

    ' De procedures die gekozen kunnen worden, opgehaald via StoredProcedureHelper.
    Private procedures As Generic.List(Of General.StoredProcedureHelper.StoredProcedureInfo) = Nothing
    Private selectedProcedure As General.StoredProcedureHelper.StoredProcedureInfo = Nothing

#Region "Page events"

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Set page properties here...
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = Exact.Common.UserLicenseType.AlreTor

        ' Set combobox data sources for 'ExecuteTableX'
        ExecuteTable1.ListValues = SQL_EASYVERIFY_TABLES
        ExecuteTable2.ListValues = SQL_EASYVERIFY_TABLES
        ExecuteTable3.ListValues = SQL_EASYVERIFY_TABLES
        ExecuteTable4.ListValues = SQL_EASYVERIFY_TABLES
        ExecuteTable5.ListValues = SQL_EASYVERIFY_TABLES
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Als user geen admin is dan alle velden op ReadOnly zetten
        [ReadOnly] = Not env.IsAdmin

        ' Only admins may add a new action
        If bc.StartAction = BCDataSourceAction.Add AndAlso Not env.IsAdmin Then
            AccessDenied()
            Exit Sub
        End If

        ' Specify the list to return to when the window is closed
        bc.ListPage = CreateListURL()
        ' Apply must run before InitUI, which reads Caption.Value for the header.
        bc.Apply()

        InitUI()

        ' This sets selectedProcedure, which ShowParameters needs, so the two calls must stay in
        ' this order.
        LoadStoredProcedures()

        ' The parameter fields are rebuilt on every request, postbacks included. Their posted
        ' values are read straight from Request.Form.
        ShowParameters()

    End Sub

    Private Sub InitUI()
        ' Kop
        hdr.Caption = "Easy List - Bulkactie"
        hdr.CaptionID = 0

        ' Kopgegevens + focus op veld 1
        If bc.StartAction <> BCDataSourceAction.Add Then
            hdr.CaptionSuffix = ":" & Caption.Value
            hdr.CaptionSuffixID = 0
        Else
            hdr.CaptionSuffix = ":New"
            hdr.CaptionSuffixID = 1355
            Caption.StartFocus = True
        End If

        ' Toon eventuele fouten bij de licentie
        General.Settings.ShowLicenseErrors(env, errMsg)
    End Sub

    Private Function CurrentEasyListID() As String
        ' Precedence is the saved record, then the EasyListID field, then the query string. For a
        ' new action the saved value is skipped.
        If bc.StartAction <> BCDataSourceAction.Add AndAlso Not bc.Prop("EasyListID").Value Is Nothing Then
            ' The ParentID is fixed.
            Return bc.Prop("EasyListID").Value.ToString()
        ElseIf Not EasyListID.Value Is Nothing Then
            ' Try to get the EasyListID from the control.
            Return EasyListID.Value.ToString()
        Else
            ' Finally try to get it from the query string in the address bar.
            Return Request.QueryString("EasyListID")
        End If
    End Function

    Private Function CreateListURL() As String
        Dim url As New Exact.Core.UrlCreator(env)
        url.Ref = PAGE_LIST

        Dim EasyListID As String = CurrentEasyListID()
        ' A blank ID is left out of the URL.
        If Not String.IsNullOrWhiteSpace(EasyListID) Then
            url.Add("EasyListID", EasyListID)
        End If

        Return url.ToString()
    End Function

#End Region

#Region "Database"

    Private Sub bc_BeforeUpdate(ByVal Sender As Object, ByVal e As System.EventArgs) Handles bc.BeforeUpdate
        ' RoleIDs
        bc.Prop("RoleIDs").Value = RoleIDs.StorageValue
    End Sub

    Private Sub bc_AfterEdit(ByVal Sender As Object, ByVal e As System.EventArgs) Handles bc.AfterEdit
        ' RoleIDs
        Dim roleIdList As List(Of Integer) = General.MultiSelectHelper.MultiSelectToInteger(CStr(bc.Prop("RoleIDs").Value))

        If roleIdList.Count > 0 Then
            ' An empty selection is set on the control as Nothing, not as an empty array.
            RoleIDs.Value = roleIdList.ToArray()
        Else
            RoleIDs.Value = Nothing
        End If
    End Sub

#End Region

#Region "Storedprocedures"

    Private Sub EnsureProcedures()
        ' Haalt eenmalig de procedures op, overgeslagen wanneer ze al geladen zijn.
        ' Een fout bij het ophalen wordt als foutmelding getoond (lege lijst).
        If procedures Is Nothing Then
            Try
                procedures = General.StoredProcedureHelper.GetAll(env)
            Catch ex As Exception
                ' On failure an empty list is kept, so the fetch is not retried within this
                ' request.
                procedures = New Generic.List(Of General.StoredProcedureHelper.StoredProcedureInfo)()
                errMsg.Errors.Add("De stored procedures konden niet worden opgehaald: " & ex.Message)
            End Try
        End If
    End Sub

    Private Function CurrentProcedureName() As String
        ' De gekozen procedurenaam: de bewaarde waarde, of (bij een postback) de
        ' waarde uit het formulier.
        Dim selectedSp As Object = StoredProcedure.Value
        ' When the combobox holds no value on a postback, the raw form value is used. The
        ' parameter fields then follow the posted choice.
        If selectedSp Is Nothing OrElse selectedSp.ToString().Trim().Length = 0 Then
            If Page.IsPostBack Then
                selectedSp = Request.Form(StoredProcedure.ID)
            End If
        End If
        If selectedSp Is Nothing Then
            Return ""
        End If
        Return selectedSp.ToString().Trim()
    End Function

    Private Sub LoadStoredProcedures()
        ' Vult de combobox met de procedures en bepaalt welke gekozen is, zodat
        ' daarvan de parameters kunnen worden getoond.
        EnsureProcedures()

        Dim selectedSp As String = CurrentProcedureName()
        selectedProcedure = General.StoredProcedureHelper.Find(procedures, selectedSp)

        For Each sp As General.StoredProcedureHelper.StoredProcedureInfo In procedures
            StoredProcedure.ListItems.Add(New ListItem(sp.Name, sp.Name))
        Next

        If selectedProcedure IsNot Nothing Then
            ' De gekozen procedure selecteren; de lijst bevat hem.
            StoredProcedure.Value = selectedProcedure.Name
        ElseIf selectedSp.Length > 0 Then
            ' De gekozen procedure is niet (meer) in de database; niet stilzwijgend
            ' verwijderen want dat kan onbedoeld zijn. Wordt wel getoond met waarschuwing.
            StoredProcedure.ListItems.Add(New ListItem(selectedSp, selectedSp & " (niet gevonden)"))
            StoredProcedure.Value = selectedSp
            errMsg.Errors.Add(String.Format("Stored procedure {0} bestaat niet (meer) in de database.", selectedSp))
        End If
    End Sub

    Private Sub ShowParameters()
        ' Toont de parameters van de gekozen procedure elk als eigen tekstveld (met
        ' het parametertype als hint), en slaat de parameternamen op in ParamNames
        ' om bij het bewaren de waarden te kunnen koppelen. De initiële waarden komen
        ' uit het formulier (postback) of de bewaarde AlreTorListActionParams-rijen,
        ' met een suggestie wanneer voor een parameter niets bewaard of ingevuld is.
        csParameters.Visible = False
        ' This is cleared first so a page without parameter fields posts an empty name list.
        ' PostedParameterValues then returns an empty dictionary.
        ParamNames.Value = ""

        If selectedProcedure Is Nothing Then
            Exit Sub
        End If

        csParameters.Visible = True
        If selectedProcedure.Parameters.Count = 0 Then
            ' Geen parameters: toon alleen een melding.
            Dim cfNoParams As New CardField()
            cfNoParams.ID = "cfNoParams"
            cfNoParams.Caption = "Parameters"
            cfNoParams.CaptionID = 26031
            Dim crNoParams As CardField = cfNoParams
            crNoParams.Controls.Add(New System.Web.UI.LiteralControl("<span class=""elHelp"">Deze procedure heeft geen parameters.</span>"))
            csParameters.Controls.Add(crNoParams)
            Exit Sub
        End If

        ' Initiële waarden: postback-formulier gaat voor de bewaarde set; ontbrekende
        ' waarden worden aangevuld met suggesties (zie ResolveParameterValues).
        Dim backendValues As Generic.Dictionary(Of String, String) = ResolveParameterValues(selectedProcedure, PostedParameterValues(), StoredParameterValues())

        Dim paramNamesList As New Generic.List(Of String)
        Dim lastField As CardField = Nothing
        For Each prm As General.StoredProcedureHelper.StoredProcedureParamInfo In selectedProcedure.Parameters
            paramNamesList.Add(prm.Name)
            ' The list count right after Add is the 1-based index, so the first parameter gets
            ' Param1. PostedParameterValues relies on this numbering.
            lastField = AddParameterField(paramNamesList.Count, prm, backendValues(prm.Name))
        Next

        ' De parameternamen, samen met de waarden in de tekstvelden gebruikt bij
        ' het bewaren, zie PostedParameterValues
        ParamNames.Value = String.Join(PARAM_NAMES_SEPARATOR, paramNamesList)

        ' Helptekst onder het laatste veld.
        lastField.Controls.Add(New System.Web.UI.LiteralControl("<div class=""elHelp"">Per parameter een vaste waarde of een special: <code>@_Key</code> = de aangevinkte sleutel (CHKKEY-kolom) &middot; <code>@_SessionID</code> = de sessie waarmee de procedure de <code>_AlreTor…</code>-tabellen vult &middot; <code>@_CurrentUser</code> = resource-ID van de gebruiker die de actie uitvoert. Een special mag ook in een langere tekst staan. De voorstellen zijn afgeleid van de parameternamen; pas ze aan waar nodig.</div>"))
    End Sub

    Private Function AddParameterField(ByVal index As Integer, ByVal prm As General.StoredProcedureHelper.StoredProcedureParamInfo, ByVal value As String) As CardField
        ' Voegt voor parameter prm een kaartveld met een tekstveld toe aan
        ' csParameters; prm.Name als veldlabel, prm.DataType als label-suffix
        ' (hint, geen constraint), met value als initiële waarde. Het control-ID
        ' (Param1, Param2, …) hangt af van de index.
        ' Retourneert het kaartveld, zodat de caller er de helptekst onder kan toevoegen.
        Dim cfParam As New CardField()
        cfParam.ID = "cfParam" & index.ToString()
        cfParam.Caption = prm.Name
        cfParam.CaptionID = 0
        ' Het datatype als suffix tonen.
        cfParam.CaptionSuffix = prm.DataType
        cfParam.CaptionSuffixID = 0
        With cfParam
            Dim text As New InputField()
            ' This must stay PARAM_FIELD_PREFIX plus index, because PostedParameterValues reads
            ' the posted value under this ID.
            text.ID = PARAM_FIELD_PREFIX & index.ToString()
            ' breedte voor een typische parameterwaarde
            text.InputSize = 50
            ' maxlength zo hoog mogelijk zetten
            text.MaxLength = 4000
            text.Value = value
            ' This copies the page's read-only state, which Page_Load set before these fields
            ' existed, so non-admins cannot edit them.
            text.ReadOnly = Me.ReadOnly
            .Controls.Add(text)
        End With
        csParameters.Controls.Add(cfParam)
        Return cfParam
    End Function

    Private Function PostedParameterValues() As Generic.Dictionary(Of String, String)
        ' De parameterwaarden uit het formulier bij een postback: ParamNames (namen,
        ' "|"-gescheiden) en Param1, Param2, … (de waarde per parameter, in dezelfde
        ' volgorde). Zonder postback of zonder formulierwaarden: lege dictionary.
        Dim posted As New Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If Not Page.IsPostBack Then
            Return posted
        End If
        Dim formNames As String = Request.Form(ParamNames.ID)
        If String.IsNullOrEmpty(formNames) Then
            Return posted
        End If

        Dim names() As String = formNames.Split(PARAM_NAMES_SEPARATOR.ToCharArray())
        For idx As Integer = 0 To names.Length - 1
            Dim pName As String = General.StoredProcedureHelper.NormalizeParamName(names(idx))
            If pName.Length = 0 Then
                Continue For
            End If
            ' The control ID is rebuilt from the position in ParamNames, 1-based as in
            ' ShowParameters. idx still advances past skipped empty names, so each value stays
            ' paired with the name at the same position.
            Dim pValue As String = Request.Form(PARAM_FIELD_PREFIX & (idx + 1).ToString())
            If pValue IsNot Nothing Then
                posted(pName) = pValue.Trim()
            End If
        Next
        Return posted
    End Function

    Private Function StoredParameterValues() As Generic.Dictionary(Of String, String)
        ' De bewaarde parameterwaarden uit AlreTorListActionParams van deze actie
        ' (veld ID), met genormaliseerde namen. Zonder geldige ID: lege dictionary.
        Dim stored As New Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' A new action has no ID yet, so it cannot have stored rows.
        If bc.StartAction = BCDataSourceAction.Add OrElse bc.Prop("ID").Value Is Nothing Then
            Return stored
        End If

        Dim data As Object = conn.QueryUnsecure("select ParamName, Value from AlreTorListActionParams where ActionID = @P1 order by SortOrder, ParamName", bc.Prop("ID").Value, EDLQueryOptions.None, Nothing, -1)
        If data Is Nothing Then
            Return stored
        End If

        For i As Integer = 0 To UBound(data)
            Dim pName As String = General.StoredProcedureHelper.NormalizeParamName(AsText(data(i, 0)))
            If pName.Length = 0 Then
                Continue For
            End If
            ' A NULL value becomes "", so a parameter that has a stored row is never given a
            ' suggestion. Suggestions apply only when no row exists.
            stored(pName) = If(AsText(data(i, 1)), "")
        Next
        Return stored
    End Function

    Private Function ResolveParameterValues(ByVal sp As General.StoredProcedureHelper.StoredProcedureInfo, ByVal posted As Generic.Dictionary(Of String, String), ByVal stored As Generic.Dictionary(Of String, String)) As Generic.Dictionary(Of String, String)
        ' De initiële waarde per parameter van de procedure sp: de geposte waarde
        ' als het formulier de parameter bevat (ook als leeg); anders de bewaarde
        ' waarde; anders een suggestie op basis van de parameternaam. Of @_Key al
        ' gebruikt wordt, wordt aan de suggestie meegegeven.
        Dim result As New Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim keySuggested As Boolean = False
        For Each prm As General.StoredProcedureHelper.StoredProcedureParamInfo In sp.Parameters
            Dim val As String = Nothing
            ' A posted name wins even when its value is empty. A field the admin cleared therefore
            ' stays empty and does not fall back to the stored value or a suggestion.
            If posted.ContainsKey(prm.Name) Then
                val = posted(prm.Name)
            ElseIf stored.ContainsKey(prm.Name) Then
                val = stored(prm.Name)
            End If
            ' Only a value that is exactly @_Key counts here. @_Key inside a longer text does not.
            If val IsNot Nothing AndAlso val.Equals("@_Key", StringComparison.OrdinalIgnoreCase) Then
                keySuggested = True
            End If
            result(prm.Name) = val
        Next

        ' Suggestions run in a second pass because keySuggested must reflect every parameter
        ' first. In one loop, an earlier parameter could get a suggestion before a later explicit
        ' @_Key is seen.
        For Each prm As General.StoredProcedureHelper.StoredProcedureParamInfo In sp.Parameters
            If result(prm.Name) Is Nothing Then
                result(prm.Name) = General.StoredProcedureHelper.SuggestValue(prm.Name, keySuggested)
            End If
        Next
        Return result
    End Function

    Private Shared Function AsText(ByVal o As Object) As String
        If o Is Nothing OrElse Convert.IsDBNull(o) Then
            Return Nothing
        End If
        Return o.ToString()
    End Function

    Private Sub bc_AfterUpdate(ByVal Sender As Object, ByVal e As System.EventArgs) Handles bc.AfterUpdate
        ' De actie is bewaard (nieuw toegevoegd of gewijzigd): sla de
        ' parameterwaarden op in de AlreTorListActionParams-rijen.
        If bc.Errors.Count > 0 OrElse Not env.IsAdmin Then
            Exit Sub
        End If
        Try
            SaveParameters()
        Catch ex As Exception
            ' De hoofdrij is al bewaard maar de parameters niet.
            errMsg.Errors.Add("De actie is bewaard, maar de parameters niet: " & ex.Message)
        End Try
    End Sub

    Private Sub SaveParameters()
        ' Bewaart de parameterwaarden: bestaande rijen met dezelfde parameternaam
        ' worden bijgewerkt, nieuwe toegevoegd, en rijen van parameters die niet
        ' meer bestaan verwijderd. Zonder procedure worden alle rijen verwijderd.
        Dim actionID As Object = bc.Prop("ID").Value
        If actionID Is Nothing Then
            Exit Sub
        End If

        Dim spName As String = If(AsText(bc.Prop("StoredProcedure").Value), "").Trim()
        ' With no procedure chosen, every parameter row of this action is removed.
        If spName.Length = 0 Then
            conn.ExecUnsecure("delete from AlreTorListActionParams where ActionID = @P1", actionID, EDLQueryOptions.None, Nothing, -1)
            Exit Sub
        End If

        EnsureProcedures()
        Dim sp As General.StoredProcedureHelper.StoredProcedureInfo = General.StoredProcedureHelper.Find(procedures, spName)
        ' If the saved procedure is not in the list, its rows are left untouched. This matches the
        ' warning shown in LoadStoredProcedures instead of removing them silently.
        If sp Is Nothing Then
            Exit Sub
        End If

        ' On a save postback the form values take precedence, so what is saved is what the admin
        ' saw and edited.
        Dim values As Generic.Dictionary(Of String, String) = ResolveParameterValues(sp, PostedParameterValues(), StoredParameterValues())

        ' Bestaande parameterrijen (ID, naam)
        Dim existingOrder As New List(Of KeyValuePair(Of String, String))
        Dim existingByName As New Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim data As Object = conn.QueryUnsecure("select ID, ParamName from AlreTorListActionParams where ActionID = @P1 order by SortOrder, ParamName", actionID, EDLQueryOptions.None, Nothing, -1)
        If data IsNot Nothing Then
            For i As Integer = 0 To UBound(data)
                Dim paramID As String = AsText(data(i, 0))
                Dim pName As String = General.StoredProcedureHelper.NormalizeParamName(AsText(data(i, 1)))
                existingOrder.Add(New KeyValuePair(Of String, String)(paramID, pName))
                ' For duplicate names only the first row (by SortOrder, ParamName) is updated.
                ' Later duplicates and rows with an empty name never enter keepIDs and are deleted
                ' below.
                If pName.Length > 0 AndAlso Not existingByName.ContainsKey(pName) Then
                    existingByName(pName) = paramID
                End If
            Next
        End If

        ' This set is case-insensitive, matching existingByName.
        Dim keepIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim idx As Integer = 0
        For Each prm As General.StoredProcedureHelper.StoredProcedureParamInfo In sp.Parameters
            idx += 1
            Dim Param As New BusinessComponent(env, "AlreTorListActionParams")
            If existingByName.ContainsKey(prm.Name) Then
                Param.Edit(existingByName(prm.Name), ERLockMode.NoLock, EREditOptions.None)
                keepIDs.Add(existingByName(prm.Name))
            Else
                Param.AddNew(Nothing, Nothing)
                Param.Prop("ActionID").Value = actionID
                Param.Prop("ParamName").Value = prm.Name
            End If
            Dim pValue As String = values(prm.Name)
            ' An empty value is saved as NULL. StoredParameterValues turns it back into "", so it
            ' reloads as empty.
            Param.Prop("Value").Value = If(String.IsNullOrEmpty(pValue), CObj(Nothing), CObj(pValue))
            ' SortOrder follows the procedure's parameter order, 1-based. StoredParameterValues
            ' and the query above read the rows back in this order.
            Param.Prop("SortOrder").Value = idx
            Param.Update(False)
        Next

        ' Verwijder de rijen van parameters die niet meer bestaan
        For Each pair As KeyValuePair(Of String, String) In existingOrder
            ' Rows collected above that were not kept are deleted one by one through the business
            ' component.
            If Not keepIDs.Contains(pair.Key) Then
                Dim Param As New BusinessComponent(env, "AlreTorListActionParams")
                Param.Delete(pair.Key)
            End If
        Next
    End Sub

#End Region

End Class
