' Adds an "Easy Office365" block of rows to the table on a request type page's General tab, bound
' to the page's "bc" data source. AfterInit checks that a RequestTypeID field exists, then
' AddCustomSection builds the rows in stages. Each stage is gated by a flag: UseInCalendar, then
' GarlaLixUse, then GarlaLixUseColor. Each flag is read from the posted form on a postback and
' from the bc record on first load. Along the way TeVersturenVerzoeken counts upcoming requests of
' this type that still lack an Outlook appointment, and a warning row is shown when that count is
' positive. BeforePreRender then uses DirectUitnodigenAan to force and lock the invite-later
' checkbox while direct invitation is on.
Imports GarlaLix.General
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports System.Web.UI
Imports Exact.Core
Imports Exact.Web.UI
Imports Exact.Data
Imports System.Web.UI.HtmlControls

''' <summary>
''' Keeps one piece of state, the request type value captured in AfterInit; all the rows are rebuilt
''' from the page, the form and bc on every request.
''' </summary>
Public Class WflRequestTypeExtension

    Inherits ApplicationExtensionBase
    ''' <summary>
    ''' Set only by FindCurrentEntity, and read by TeVersturenVerzoeken as a fallback when bc yields
    ''' no ID; it stays Nothing if the RequestTypeID field is absent.
    ''' </summary>
    Private _CurrentEntity As Object 'is een ID van een Request Type

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub BeforeInit()
    End Sub
    ''' <summary>
    ''' The section is built in the init stage, so its controls are in place before the page loads
    ''' posted values into them; if the page has no RequestTypeID field, nothing is added.
    ''' </summary>
    Public Overrides Sub AfterInit()
        MyBase.AfterInit()

        If Me.FindCurrentEntity() Then
            AddCustomSection()
        End If
    End Sub
    Public Overrides Sub BeforePreRender()
        MyBase.BeforePreRender()

        ' The checkbox only exists when AddCustomSection built it, which needs both UseInCalendar
        ' and GarlaLixUse to be on. Otherwise nothing is locked. It is set here, after the page
        ' has loaded the posted values, so the forced value replaces whatever the form held.
        Dim chkInviteLater As Exact.Web.UI.Controls.CheckBox = TryCast(page.FindControl("GarlaLixInviteLater"), Exact.Web.UI.Controls.CheckBox)
        If (Not chkInviteLater Is Nothing) Then
            ' TryCast gives Nothing if bc is missing or of another type; DirectUitnodigenAan only
            ' touches bc on first load, and then returns False for Nothing.
            Dim bc As BCDataSource = TryCast(page.FindControl("bc"), BCDataSource)
            If DirectUitnodigenAan(bc) Then
                ' Later uitnodigen aanzetten en niet wijzigbaar maken
                chkInviteLater.Value = True
                ' The lock is worked out again on every request, so once direct invite is off,
                ' Enabled is not set to False again.
                chkInviteLater.Enabled = False
            End If
        End If

    End Sub


#Region "Custom functions for finding the current entity"
    ''' <summary>
    ''' Returns True whenever the field exists, even when its value is empty or Nothing, so the
    ''' section is still built and TeVersturenVerzoeken has to deal with an empty ID.
    ''' </summary>
    Private Function FindCurrentEntity() As Boolean
        Dim inputfield As Exact.Web.UI.Controls.InputField = TryCast(page.FindControl("RequestTypeID"), InputField)
        If inputfield Is Nothing Then Return False
        _CurrentEntity = inputfield.Value
        Return True
    End Function


    ''' <summary>
    ''' Read-only view of _CurrentEntity; it is Nothing until FindCurrentEntity has found the field.
    ''' </summary>
    Private ReadOnly Property CurrentEntity() As Object
        Get
            Return _CurrentEntity
        End Get
    End Property
#End Region

#Region "Custom functions for toon na sectie"
    ''' <summary>
    ''' Add the Easy Office365 section to the General tab
    ''' </summary>
    Private Sub AddCustomSection()
        Dim bc As BCDataSource
        bc = CType(page.FindControl("bc"), BCDataSource)

        Dim booUseFreeText As Boolean = False
        ' On a postback the record may not yet hold what the user just ticked, so the raw form
        ' value is used. An HTML checkbox posts "on" only when ticked and posts nothing otherwise,
        ' so an unticked box reads as False.
        If Me.Page.IsPostBack Then
            booUseFreeText = (page.Request.Form("UseInCalendar") = "on")
        Else
            booUseFreeText = CBool(bc.Prop("UseInCalendar").Value)
        End If

        ' If the base UseInCalendar flag is off, no GarlaLix rows appear at all.
        If Not booUseFreeText Then Exit Sub


        ' Find the general tab if it is there.
        Dim tbGen As TabPage
        Dim tblGeneral As HtmlControls.HtmlTable
        Dim row As HtmlControls.HtmlTableRow
        Dim cell As HtmlControls.HtmlTableCell
        ' All controls are created up front, but only those reached before an early Exit Sub are
        ' put into the table.
        Dim litcaption As New Exact.Web.UI.Controls.Literal
        Dim litCaltext As New Exact.Web.UI.Controls.Literal
        Dim chk As New Exact.Web.UI.Controls.CheckBox
        Dim litShowAs As New Exact.Web.UI.Controls.Literal
        Dim cmbShowAs As New Exact.Web.UI.Controls.ComboBox
        Dim litLocDes As New Exact.Web.UI.Controls.Literal
        Dim cmbLocDes As New Exact.Web.UI.Controls.ComboBox
        Dim litUseDirectInvite As New Exact.Web.UI.Controls.Literal
        Dim chkUseDirectInvite As New Exact.Web.UI.Controls.CheckBox
        Dim litUseLate As New Exact.Web.UI.Controls.Literal
        Dim chkUseLate As New Exact.Web.UI.Controls.CheckBox
        Dim litUsePrio As New Exact.Web.UI.Controls.Literal
        Dim chkUsePrio As New Exact.Web.UI.Controls.CheckBox
        Dim litUseReminder As New Exact.Web.UI.Controls.Literal
        Dim chkUseReminder As New Exact.Web.UI.Controls.CheckBox
        Dim litUseTopLeading As New Exact.Web.UI.Controls.Literal
        Dim chkUseTopLeading As New Exact.Web.UI.Controls.CheckBox
        Dim litUseColor As New Exact.Web.UI.Controls.Literal
        Dim chkUseColor As New Exact.Web.UI.Controls.CheckBox
        Dim litColor As New Exact.Web.UI.Controls.Literal
        Dim cmbColor As New Exact.Web.UI.Controls.ComboBox

        ' Both tabGeneral and tblGeneral must be on the page; if either is missing, nothing is
        ' added and no flags after this point are read.
        tbGen = CType(page.FindControl("tabGeneral"), TabPage)
        If tbGen Is Nothing Then Exit Sub

        tblGeneral = CType(page.FindControl("tblGeneral"), HtmlControls.HtmlTable)
        If tblGeneral Is Nothing Then Exit Sub

        ' The header row is a single th spanning six columns, styled as SectionHeader.
        row = New HtmlControls.HtmlTableRow()
        row.Attributes.Add("class", "SectionHeader")
        cell = New HtmlControls.HtmlTableCell("th")
        cell.ColSpan = 6
        litcaption.ID = "litGarlaLix"
        litcaption.Caption = "Easy Office365"
        litcaption.CaptionID = 0
        cell.Controls.Add(litcaption)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        '--- Weergeven in de kalender
        row = New HtmlControls.HtmlTableRow()
        ' Every setting row follows the same pattern: a Label cell at 20% with a Literal, and a
        ' Field cell at 30% with the control. The control IDs match the bc property names read
        ' elsewhere in this class, such as GarlaLixUse, GarlaLixUseColor and GarlaLixColor.
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litCaltext.Caption = "Synchronise calendar"
        litCaltext.CaptionID = 18273
        cell.Controls.Add(litCaltext)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        chk.ID = "GarlaLixUse"
        chk.DataSource = "bc"
        ' With AutoPostBack, ticking or unticking resubmits the page, so the GarlaLixUse gate
        ' below is read again and the remaining rows appear or disappear.
        chk.AutoPostBack = True
        cell.Controls.Add(chk)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        ' Only the header and the Synchronise row are shown until GarlaLixUse is on.
        Dim booUseInCalendar As Boolean = False
        If Me.Page.IsPostBack Then
            ' Same rule as for UseInCalendar: the form value on a postback, the record value on
            ' first load.
            booUseInCalendar = (page.Request.Form("GarlaLixUse") = "on")
        Else
            booUseInCalendar = CBool(bc.Prop("GarlaLixUse").Value)
        End If

        If Not booUseInCalendar Then Exit Sub

        '--- Weergeven als
        row = New HtmlControls.HtmlTableRow()
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litShowAs.Caption = "Weergeven als"
        litShowAs.CaptionID = 0
        cell.Controls.Add(litShowAs)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        cmbShowAs.ID = "GarlaLixShowAs"
        cmbShowAs.DataSource = "bc"
        ' The options are the DDTests rows for this table and field, in SeqNr order; AllowEmpty
        ' lets the field stay unset.
        cmbShowAs.ListValues = "select DatabaseChar, Description, TermId from DDTests where Tablename = 'GarlaLixRequestTypes' and FieldName = 'ShowAs' order by SeqNr"
        cmbShowAs.AllowEmpty = True
        cmbShowAs.AutoPostBack = False
        cell.Controls.Add(cmbShowAs)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        '--- Direct uitnodigen aan
        row = New HtmlControls.HtmlTableRow()
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litUseDirectInvite.Caption = "Direct uitnodigen"
        litUseDirectInvite.CaptionID = 0
        litUseDirectInvite.CaptionSuffix = ":Contact person"
        litUseDirectInvite.CaptionSuffixID = 8484
        cell.Controls.Add(litUseDirectInvite)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        chkUseDirectInvite.ID = "GarlaLixInviteContactperson"
        chkUseDirectInvite.DataSource = "bc"
        ' Posts back so that BeforePreRender can lock or unlock GarlaLixInviteLater in the very
        ' next render.
        chkUseDirectInvite.AutoPostBack = True
        cell.Controls.Add(chkUseDirectInvite)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        '--- Later kunnen uitnodigen & Direct uitnodigen zijn onderling exclusief
        row = New HtmlControls.HtmlTableRow()
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litUseLate.Caption = "Later kunnen uitnodigen"
        litUseLate.CaptionID = 0
        litUseLate.CaptionSuffix = ":Deelnemers"
        litUseLate.CaptionSuffixID = 0
        cell.Controls.Add(litUseLate)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        ' BeforePreRender finds the checkbox by this ID, so renaming it removes the forced value
        ' and the lock.
        chkUseLate.ID = "GarlaLixInviteLater"
        chkUseLate.DataSource = "bc"
        chkUseLate.AutoPostBack = False
        cell.Controls.Add(chkUseLate)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        '--- Gebruik prioriteit
        row = New HtmlControls.HtmlTableRow()
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litUsePrio.Caption = "Use"
        litUsePrio.CaptionID = 11227
        litUsePrio.CaptionSuffix = ":Priority"
        litUsePrio.CaptionSuffixID = 3217
        cell.Controls.Add(litUsePrio)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        chkUsePrio.ID = "GarlaLixUsePriority"
        chkUsePrio.DataSource = "bc"
        chkUsePrio.AutoPostBack = False
        cell.Controls.Add(chkUsePrio)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        '--- Gebruik herinnering
        row = New HtmlControls.HtmlTableRow()
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litUseReminder.Caption = "Use"
        litUseReminder.CaptionID = 11227
        litUseReminder.CaptionSuffix = ":Reminder"
        litUseReminder.CaptionSuffixID = 41291
        cell.Controls.Add(litUseReminder)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        chkUseReminder.ID = "GarlaLixUseReminder"
        chkUseReminder.DataSource = "bc"
        chkUseReminder.AutoPostBack = False
        cell.Controls.Add(chkUseReminder)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        '--- Verzoek tonen als top leading event
        row = New HtmlControls.HtmlTableRow()
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litUseTopLeading.Caption = "Enkel Synergy naar Outlook"
        litUseTopLeading.CaptionID = 0
        cell.Controls.Add(litUseTopLeading)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        chkUseTopLeading.ID = "GarlaLixSynergyLeading"
        chkUseTopLeading.DataSource = "bc"
        chkUseTopLeading.AutoPostBack = False
        cell.Controls.Add(chkUseTopLeading)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        '---Melding indien er nog komende verzoeken zijn zonder Exchange ID
        Dim aantal As Integer = TeVersturenVerzoeken(bc)
        If aantal > 0 Then
            row = New HtmlControls.HtmlTableRow()
            cell = New HtmlControls.HtmlTableCell()
            cell.Attributes.Add("class", "Field")
            cell.ColSpan = 6
            ' With aantal = 1 the singular sentence is shown; with aantal = 3 the text reads "3
            ' komende verzoeken".
            cell.Controls.Add(MeldingKlaarzetten(aantal))
            row.Cells.Add(cell)
            tblGeneral.Rows.Add(row)
        End If

        '--- Locatie omschrijving
        row = New HtmlControls.HtmlTableRow()
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litLocDes.Caption = "Location description"
        litLocDes.CaptionID = 17504
        cell.Controls.Add(litLocDes)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        cmbLocDes.ID = "GarlaLixLocationField"
        cmbLocDes.DataSource = "bc"
        ' In SQL Server LIKE the underscore matches any single character, so this lists every
        ' Property that starts with "FreeTextField" and has at least one more character.
        cmbLocDes.ListValues = "select ID, Property from RequestFields where Property like 'FreeTextField_%' order by Property"
        cmbLocDes.AllowEmpty = True
        cmbLocDes.AutoPostBack = False
        cell.Controls.Add(cmbLocDes)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        '--- Kleur gebruiken
        row = New HtmlControls.HtmlTableRow()
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litUseColor.Caption = "Use"
        litUseColor.CaptionID = 11227
        litUseColor.CaptionSuffix = ":Colour"
        litUseColor.CaptionSuffixID = 5865
        cell.Controls.Add(litUseColor)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        chkUseColor.ID = "GarlaLixUseColor"
        chkUseColor.DataSource = "bc"
        ' Posts back so the colour row below is shown or hidden to match the checkbox.
        chkUseColor.AutoPostBack = True
        cell.Controls.Add(chkUseColor)
        row.Cells.Add(cell)
        tblGeneral.Rows.Add(row)

        Dim booUseColor As Boolean = False
        If Me.Page.IsPostBack Then
            booUseColor = (page.Request.Form("GarlaLixUseColor") = "on")
        Else
            booUseColor = CBool(bc.Prop("GarlaLixUseColor").Value)
        End If

        ' The colour row comes last and is only built while UseColor is on.
        If Not booUseColor Then Exit Sub

        '--- Kleur
        row = New HtmlControls.HtmlTableRow()
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Label")
        cell.Attributes.Add("width", "20%")
        litColor.Caption = "Colour"
        litColor.CaptionID = 5865
        cell.Controls.Add(litColor)
        row.Cells.Add(cell)
        cell = New HtmlControls.HtmlTableCell()
        cell.Attributes.Add("class", "Field")
        cell.Attributes.Add("width", "30%")
        cmbColor.ID = "GarlaLixColor"
        cmbColor.DataSource = "bc"
        ' Twenty-five fixed entries numbered 0 to 24; the selected value reaches GetColour through
        ' CInt below.
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("0", "Red"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("1", "Orange"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("2", "Brown"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("3", "Yellow"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("4", "Green"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("5", "Teal"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("6", "Olive"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("7", "Blue"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("8", "Purple"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("9", "Cranberry"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("10", "Steel"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("11", "DarkSteel"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("12", "Gray"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("13", "DarkGray"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("14", "Black"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("15", "DarkRed"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("16", "DarkOrange"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("17", "DarkBrown"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("18", "DarkYellow"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("19", "DarkGreen"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("20", "DarkTeal"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("21", "DarkOlive"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("22", "DarkBlue"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("23", "DarkPurple"))
        cmbColor.ListItems.Add(New Exact.Web.UI.Controls.ListItem("24", "DarkCranberry"))
        cmbColor.AllowEmpty = True
        ' Posting back on change redraws the preview swatch for the new choice.
        cmbColor.AutoPostBack = True
        cell.Controls.Add(cmbColor)

        ' On a postback the posted choice is used, so the swatch matches the combo the user just
        ' changed rather than the saved value.
        Dim strColor As String = ""
        If Me.Page.IsPostBack Then
            strColor = Page.Request.Form("GarlaLixColor")
        Else
            strColor = CStr(bc.Prop("GarlaLixColor").Value)
        End If

        ' A blank value means no colour is chosen, and then no swatch is drawn.
        If Not String.IsNullOrWhiteSpace(strColor) Then
            Dim strColour As String = GarlaLix.General.Settings.GetColour(CInt(strColor))
            ' The swatch is an inline-block span padded with four non-breaking spaces. Its
            ' background and its tooltip are both the string returned by GetColour, and it sits in
            ' the same cell, after the combo.
            Dim span As New System.Web.UI.HtmlControls.HtmlGenericControl("span")
            span.ID = "easyColorPreview"
            span.Attributes.Add("Title", strColour)
            span.Style.Add("width", "30px")
            span.Style.Add("height", "100%")
            span.Style.Add("background-color", strColour)
            span.Style.Add("border", "black 1px solid")
            span.Style.Add("font-size", "15px")
            span.Style.Add("display", "inline-block")
            span.InnerHtml = "&nbsp;&nbsp;&nbsp;&nbsp;"
            cell.Controls.Add(span)
        End If

        row.Cells.Add(cell)

        tblGeneral.Rows.Add(row)

        '--- Toevoegen aan de General Tab
        tbGen.Controls.Add(tblGeneral)
    End Sub

    ''' <summary>
    ''' Tel aantal te versturen verzoeken van dit type
    ''' </summary>
    Private Function TeVersturenVerzoeken(ByRef bc As BCDataSource) As Integer
        ' Any exception, including one from the query, gives 0, so the page still renders without
        ' the warning row.
        Try
            ' Type ID ophalen
            Dim iTypeID As Object = Nothing
            ' The type ID is taken from the bc record's ID first and then from the RequestTypeID
            ' value captured in AfterInit; if both are empty, 0 is returned without querying.
            If Not bc Is Nothing AndAlso Not bc.Prop("ID") Is Nothing Then
                iTypeID = bc.Prop("ID").Value
            End If
            If iTypeID Is Nothing OrElse String.IsNullOrWhiteSpace(iTypeID.ToString) Then
                iTypeID = _CurrentEntity
            End If
            If iTypeID Is Nothing OrElse String.IsNullOrWhiteSpace(iTypeID.ToString) Then
                Return 0
            End If

            ' The humres column name comes from the settings for this environment and is put into
            ' the SQL text as {0`}`, while the type ID and the date go in as @P1 and @P2. An empty
            ' name gives 0.
            Dim columnName As String = GarlaLix.General.Settings.GetColumnName_Calendar(env)
            If String.IsNullOrWhiteSpace(columnName) Then Return 0

            ' Date.Now.Date is midnight today, so every absence starting today still counts; for
            ' example, at 15:00 an absence starting at 09:00 today qualifies.
            Dim dtNow As DateTime = Date.Now.Date
            ' Counts this type's absences starting today or later with Status other than 2. The
            ' employee must have the settings column set to 1, and both the absence type and its
            ' GarlaLix type must be enabled. The request must have no Exchange ID yet. Only queue
            ' rows with InProcess = 0 exclude a request, so one whose queue row has InProcess = 1
            ' is still counted.
            Dim SQL As String = String.Format("select count(*)
from Absences a
    inner join humres h on h.res_id = a.EmpID and h.{0} = 1
    inner join AbsenceTypes t on t.ID = a.Type and t.UseInCalendar = 1
    inner join GarlaLixRequestTypes c on c.LinkID = t.ID and IsNull(c.UseType, 0) = 1
    left join GarlaLixRequest r on r.LinkID = a.ID
    left join GarlaLixQueue q on q.RequestID = a.ID and q.InProcess = 0
where a.Type = @P1 and a.StartDate is not null and a.StartDate >= @P2 and a.Status <> 2
    and (r.LinkID is null or r.ExchangeID is null or r.ExchangeID = '')
    and q.ID is null", columnName)

            ' The parameter array fills @P1 and @P2 in that order; the scalar result is turned
            ' into a string and passed through Tools.ValidateInt32 before CInt.
            Return CInt(Tools.ValidateInt32(CStr(conn.QueryUnsecure(SQL, New Object() {iTypeID, dtNow.Date}))))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Tonen van de melding
    ''' </summary>
    Private Function MeldingKlaarzetten(aantal As Integer) As HtmlGenericControl
        ' The message text links to GarlaLixInitialSynch.aspx, and only the Integer count is
        ' formatted into it.
        Dim res As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
        res.Style.Add("padding", "4px 0")
        ' The singular wording is used for exactly 1; every other value uses the plural sentence,
        ' and the caller only passes counts above 0.
        If aantal = 1 Then
            res.InnerHtml = "Let op: er is nog <b>1 komend verzoek</b> van dit type zonder afspraak in Outlook. Zet dat eenmalig klaar via <a href=""GarlaLixInitialSynch.aspx"">Initieel synchroniseren</a>, actie <i>Bijwerken verzoeken</i>."
        Else
            res.InnerHtml = String.Format("Let op: er zijn nog <b>{0} komende verzoeken</b> van dit type zonder afspraak in Outlook. Zet die eenmalig klaar via <a href=""GarlaLixInitialSynch.aspx"">Initieel synchroniseren</a>, actie <i>Bijwerken verzoeken</i>.", aantal)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Works out whether GarlaLixInviteContactperson is on, using the same form-or-record rule as
    ''' the gates in AddCustomSection; any exception counts as off, which leaves the invite-later
    ''' box unlocked.
    ''' </summary>
    Private Function DirectUitnodigenAan(ByRef bc As BCDataSource) As Boolean
        Try
            If Me.Page.IsPostBack Then
                ' When a field with the "_chk" suffix is posted it decides alone, and only "1"
                ' means on; otherwise the plain checkbox field is checked for "on".
                Dim value As String = page.Request.Form("GarlaLixInviteContactperson_chk")
                If Not value Is Nothing Then
                    Return value = "1"
                End If

                Return (page.Request.Form("GarlaLixInviteContactperson") = "on")
            End If

            ' On first load, a missing bc or a missing property counts as off.
            If bc Is Nothing OrElse bc.Prop("GarlaLixInviteContactperson") Is Nothing Then
                Return False
            End If

            Return CBool(bc.Prop("GarlaLixInviteContactperson").Value)
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

End Class
