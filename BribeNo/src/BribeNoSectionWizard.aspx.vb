' Modal wizard page that builds an HTML or JavaScript snippet for one of several modes and hands
' it back to the window that opened it. The modes are an easy list, buttons, buttons appended to
' an existing button bar, a monitor card, monitor replacement and extra monitor items. Each
' request reads the mode from a hidden field, shows the matching panel and rebuilds the editable
' rows from the posted form fields. The list GetData handlers render those rows as inputs named by
' a constant prefix plus the row ID, which is how the next postback reads them back. When the
' Generate hidden field is 1, GenerateScript dispatches to the generator for the mode; on success
' the encoded script goes to window.parent.returnValue and the popup closes.
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.IO
Imports Exact.Web.UI.Controls
Imports Exact.Core
Imports Exact.Data
Imports Exact.Common
Imports BribeNo.General

Public Class BribeNoSectionWizard
    Inherits Exact.Web.UI.Page.Base

#Region " Constants "
    ''' <summary>
    ''' Input name prefixes shared by the row renderers and the readers of the posted form; the row
    ''' ID is appended to each, so txtMonitorID3 is the monitor ID field of row 3. Changing one side
    ''' only breaks the round trip.
    ''' </summary>
    Private Const NAME_TXT_MONITORID As String = "txtMonitorID"
    Private Const NAME_TXT_MONITORURL As String = "txtMonitorURL"
    Private Const NAME_TXT_MONITORTITLE As String = "txtMonitorTitle"
    Private Const NAME_TXT_ITEMTITLE As String = "txtItemTitle"
    Private Const NAME_TXT_ITEMURL As String = "txtItemURL"
    Private Const NAME_CHK_ITEMPOPUP As String = "chkItemPopup"
    Private Const NAME_SEL_ITEMICON As String = "selItemIcon"
#End Region

#Region " Members "
    ''' <summary>
    ''' Set from the MyPageMode hidden field at the start of every load; every later branch
    ''' (captions, visible panels, row readers, generators) switches on it.
    ''' </summary>
    Private mPageMode As PageModes
    ''' <summary>
    ''' Filled by InitUI only in the two button modes, then read in the same request by
    ''' lstButtons_OnGetData and the button generators; stays Nothing in every other mode.
    ''' </summary>
    Private ButtonItems As List(Of ButtonData) = Nothing
    ''' <summary>
    ''' Rows for MonitorReplace mode, filled by InitUI and consumed by lstMonitorReplace_OnGetData
    ''' and GenerateScript_Monitor_Replace.
    ''' </summary>
    Private MonitorItems As List(Of MonitorData) = Nothing
    ''' <summary>
    ''' Rows for MonitorItems mode, filled by InitUI and consumed by lstMonitorItems_OnGetData and
    ''' GenerateScript_Monitor_Items.
    ''' </summary>
    Private MonitorItemsAdd As List(Of MonitorItemData) = Nothing
#End Region

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.MultiBrowserSupport = True
        Me.AppSecurityLevel = 10
        ' Requires the Modify license type for this page.
        Me.AppUserLicenseType = UserLicenseType.Modify
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' NotSet is the first enum member, so a hidden value of 0 maps to NotSet and is refused
        ' just below.
        mPageMode = CType(MyPageMode.Value, PageModes)

        If Not Me.IsModal OrElse mPageMode = PageModes.NotSet OrElse PageID.Value Is Nothing Then
            Me.AccessDenied()
        End If

        ' InitUI must run before the hidden fields are reset at the end of this method, because
        ' the row readers it calls still need this request's DeleteLineID and AddLine values.
        Me.InitUI()

        Dim sScript As String = ""

        If Me.IsPostBack Then
            If Generate.Value = 1 Then
                If Me.GenerateScript(sScript) Then
                    ' The script is encoded before being placed inside the single-quoted
                    ' assignment, so quotes and line breaks in the generated snippet cannot end
                    ' the JavaScript literal early.
                    Dim sJS As String = Tools.JavaScriptEncode(sScript)

                    Me.AppendStartUpScript("window.parent.returnValue = '" & sJS & "'; window.parent.SysCloseModalPopup();")
                End If
            End If
        End If

        ' Resetting the action fields after every load makes a generate, delete or add-line
        ' request act only once; the next postback starts from zero unless the client sets them
        ' again.
        Generate.Value = 0
        DeleteLineID.Value = 0
        AddLine.Value = 0
    End Sub

    Private Sub InitUI()
        ' The header caption is the localized "Add" text followed by a label for the current mode;
        ' an unknown mode shows "NOT SET".
        hdr.Caption = "Easy Script - " & term.String(8343, "Add") & ": " 'add
        If mPageMode = PageModes.EasyList Then
            hdr.Caption &= "Easy List"
        ElseIf mPageMode = PageModes.Buttons Then
            hdr.Caption &= term.String(22116, "Buttons")
        ElseIf mPageMode = PageModes.ButtonsToButtonBar Then
            hdr.Caption &= term.String(22116, "Buttons")
        ElseIf mPageMode = PageModes.MonitorAdd Then
            hdr.Caption &= term.ConstructTerm(225, "Monitor", 8343, ":" & "Add")
        ElseIf mPageMode = PageModes.MonitorReplace Then
            hdr.Caption &= term.ConstructTerm(225, "Monitor", 23780, ":Replace")
        ElseIf mPageMode = PageModes.MonitorItems Then
            hdr.Caption &= term.String(35024, "Monitor items")
        Else
            hdr.Caption &= "NOT SET"
        End If
        hdr.CaptionID = 0

        ' Every panel and the Add button are hidden first, and the branches below switch on only
        ' what the current mode needs.
        crPropertyBrowser.Visible = False
        crEasyList.Visible = False
        crButtons.Visible = False
        crButtons.Visible = False
        crMonitor.Visible = False
        crMonitorItems.Visible = False
        crMonitorReplace.Visible = False
        btnAdd.Visible = False

        If mPageMode = PageModes.EasyList Then
            crEasyList.Visible = True

            ' For this request type the easy list is forced to have no header and the type list is
            ' reduced to the single div option ("2"), so the iframe output of the generator cannot
            ' be chosen.
            If Me.IsRequestType.Value = 1 Then
                Me.EasyListOptionNoHeader.Value = True
                Me.EasyListType.ListItems.Clear()
                Me.EasyListType.ListItems.Add(New Exact.Web.UI.Controls.ListItem("2", "div", 0))
            End If
        ElseIf mPageMode = PageModes.Buttons Then
            crButtons.Visible = True
            btnAdd.Visible = True
            btnAdd.CaptionSuffix = ":Button"
            btnAdd.CaptionSuffixID = 176

            ButtonItems = GetButtonData()
        ElseIf mPageMode = PageModes.ButtonsToButtonBar Then
            crButtons.Visible = True
            ' Appending to an existing button bar has no container, so its settings panel is
            ' hidden and alignment is fixed at 1, which selects the plain wrapper branch in
            ' GenerateScript_Buttons.
            csButtonsSettings.Visible = False
            ButtonsAlignment.Value = 1
            btnAdd.Visible = True
            btnAdd.CaptionSuffix = ":Button"
            btnAdd.CaptionSuffixID = 176

            ButtonItems = GetButtonData()
        ElseIf mPageMode = PageModes.MonitorAdd Then
            crMonitor.Visible = True

        ElseIf mPageMode = PageModes.MonitorItems Then
            crMonitorItems.Visible = True
            btnAdd.Visible = True
            btnAdd.CaptionSuffix = ":" & term.String(35024, "Monitor Items")
            btnAdd.CaptionSuffixID = 0

            MonitorItemsAdd = GetMonitorItemsAddData()

        ElseIf mPageMode = PageModes.MonitorReplace Then
            crMonitorReplace.Visible = True
            btnAdd.Visible = True
            btnAdd.CaptionSuffix = ":" & term.ConstructTerm(225, "Monitor", 23780, "Replace")
            btnAdd.CaptionSuffixID = 0

            MonitorItems = GetMonitorItemsData()

        End If


    End Sub

    ''' <summary>
    ''' Dispatches on mPageMode; each generator fills script by reference and returns False after
    ''' adding its own message to errMsg, which keeps the popup open.
    ''' </summary>
    Private Function GenerateScript(ByRef script As String) As Boolean
        If mPageMode = PageModes.EasyList Then
            Return GenerateScript_EasyList(script)

        ElseIf mPageMode = PageModes.Buttons Then
            Return GenerateScript_Buttons(script)

        ElseIf mPageMode = PageModes.ButtonsToButtonBar Then
            Return GenerateScript_ButtonsToButtonBar(script)

        ElseIf mPageMode = PageModes.MonitorAdd Then
            Return GenerateScript_Monitor_Add(script)

        ElseIf mPageMode = PageModes.MonitorItems Then
            Return GenerateScript_Monitor_Items(script)

        ElseIf mPageMode = PageModes.MonitorReplace Then
            Return GenerateScript_Monitor_Replace(script)

        End If

        ' Modes not listed fall through to True with an empty script.
        Return True
    End Function

    Private Function GenerateScript_EasyList(ByRef script As String) As Boolean
        If Me.bfEasyList.Value Is Nothing Then
            Me.bfEasyList.Valid = False
            Me.bfEasyList.ValidationError = term.ConstructTerm(1795, "Mandatory", 0, ":East List")
            Me.errMsg.Errors.Add(Me.bfEasyList.ValidationError)
            Return False
        End If

        Dim qb As New QueryBuilder(Me.conn)
        qb.Top = 1
        qb.Select = "ID, IsNull(RequestComments, '')"
        qb.From = "Absences"
        ' The selected easy list value is the record ID; column 0 is that ID and column 1 the
        ' comments, with IsNull turning a missing comment into an empty string.
        qb.AppendWhere("ID", Me.bfEasyList.Value)

        Dim oData = Me.conn.Query(qb, Nothing, EDLQueryOptions.Row, Nothing, -1)
        If oData Is Nothing Then
            Me.errMsg.Errors.Add("Easy List data could not be read.")
            Return False
        End If

        ' Exit Function here returns the Boolean default False without adding a message, so no
        ' script is produced when the page has no key input field.
        If String.IsNullOrWhiteSpace(Me.GetKeyInputField()) Then
            Exit Function
        End If

        ' Upper-casing lets "@p1" match the "@P1" search below.
        Dim v = oData(1).ToString().ToUpper()

        Dim key As String = Nothing

        'Get all possible parameters
        Dim lstParams As New List(Of String)
        ' Parameters are collected in order and the scan stops at the first gap: comments
        ' containing @P1 and @P2 give P1 and P2, while @P1 and @P3 give only P1. IndexOf finds
        ' "@P1" inside "@P10" as well.
        For i = 1 To 99
            key = "@P" + i.ToString()

            Dim b As Boolean = v.IndexOf(key) > -1
            If Not b Then
                Exit For
            End If

            lstParams.Add("P" + i.ToString())
        Next

        Dim sb As New StringBuilder()

        Dim sDataFunction As String = ""
        Dim sHTML As String = ""

        'Grab the first key field
        Dim sTail As String = "&js=1"
        Dim sNoHeader As String = ""
        ' Each ticked option adds its query flag to the URL; an unticked option leaves its string
        ' empty.
        If Me.EasyListOptionNoHeader.Value Then : sNoHeader = "&noheader=1" : End If
        Dim sNoTitle As String = ""
        If Me.EasyListOptionNoTitle.Value Then : sNoTitle = "&notitle=1" : End If
        Dim sNoParam As String = ""
        If Me.EasyListOptionNoParam.Value Then : sNoParam = "&noparam=1" : End If
        Dim sJson As String = ""
        If Me.EasyListOptionJson.Value Then : sJson = "&json=1" : End If
        Dim sEnd As String = "'"
        Dim bLazyLoad As Boolean = Me.EasyListOptionLazy.Value

        ' In request mode the caller places the code inside an existing script itself, so the
        ' script tags are left out.
        If Me.IsRequest.Value <> 1 Then
            sb.AppendLine("<script>")
        End If
        ' Lazy load uses a self-invoking function that runs at once; otherwise the jQuery ready
        ' wrapper defers the code until the DOM is loaded.
        If bLazyLoad Then
            sb.AppendLine("(function() {")
        Else
            sb.AppendLine("$(function() {")
        End If

        Dim sParams As String = ""
        For Each s In lstParams
            ' The first parameter gets the {{KeyValue}} placeholder, which is swapped for a
            ' RequestID lookup below in request mode; later parameters start empty for the user to
            ' fill in.
            If sParams.Length = 0 Then
                sb.AppendLine("  var " & s & " = '{{KeyValue}}';")
            Else
                sb.AppendLine("  var " & s & " = ''; /* TODO check parameter */")
            End If

            sEnd = ""

            ' sParams grows as "&P1=' + P1", then "&P1=' + P1 + '&P2=' + P2", so each parameter's
            ' variable is concatenated onto the URL string.
            If sParams.Length = 0 Then
                sParams = String.Format("&{0}='" & " + {1}", s, s)
            Else
                sParams = String.Format("{0} + '&{1}=' + {2}", sParams, s, s)
            End If
        Next


        ' Without parameters, sEnd closes the literal: 'AlreTorList.aspx?ID=x&js=1';. With P1 and
        ' P2 the line becomes 'AlreTorList.aspx?ID=x&js=1&P1=' + P1 + '&P2=' + P2;. The string
        ' already ends on a variable there, so sEnd is emptied in the loop.
        sb.AppendLine("  var Url = 'AlreTorList.aspx?ID=" & oData(0).ToString() & sTail &
            sNoHeader & sNoTitle & sNoParam & sJson & sParams & sEnd & ";")

        ' Placeholder for the load call; it is written now but filled at the end, because the call
        ' needs the element ID, which is only worked out further down.
        sb.AppendLine("  [[getdata]]")

        If bLazyLoad Then
            sb.AppendLine("})();")
        Else
            sb.AppendLine("});")
        End If

        If Me.IsRequest.Value <> 1 Then
            sb.AppendLine("</script>")
        End If

        ' Braces and hyphens are removed so the record ID can be used inside an HTML element id.
        Dim sIDBase As String = oData(0).ToString().Replace("{", "").Replace("}", "").Replace("-", "")
        If CType(Me.IsRequestType.Value, Boolean) = True Then
            'Generate a random ID
            Dim random = New Random()
            ' Random.Next's upper bound is exclusive, so the suffix is a five-digit number from
            ' 11111 to 99999.
            sIDBase = random.Next(11111, 100000).ToString()
        End If
        ' Type 1 loads the URL into an iframe; type 2 loads only the #List_Header fragment of the
        ' page into a div. Any other value leaves both the load call and the element empty.
        If EasyListType.Value = 1 Then
            sIDBase = String.Format("iframeEL{0}", sIDBase)

            If bLazyLoad Then
                sDataFunction = "AlreTorListLoadFrame('" & sIDBase & "', Url);"
            Else
                sDataFunction = "$('#" & sIDBase & "').attr('src', Url);"
            End If
        ElseIf EasyListType.Value = 2 Then
            sIDBase = String.Format("divEL{0}", sIDBase)

            If bLazyLoad Then
                sDataFunction = "AlreTorListLoad('" & sIDBase & "', Url);"
            Else
                sDataFunction = "$('#" & sIDBase & "').load(Url + ' #List_Header', '', function() { $(this).html(); });"
            End If
        End If
        sb.AppendLine("[[htmlelement]]")

        If EasyListType.Value = 1 Then
            sHTML = "<iframe STYLE=""width: 99%; height: 300px;"" id=""" & sIDBase & """ frameborder=""0""></iframe>"
        ElseIf EasyListType.Value = 2 Then
            Dim sSizing As String = If(bLazyLoad, "width: 99%; min-height: 2em;", "width: 99%;")
            sHTML = "<div STYLE=""" & sSizing & """ id=""" & sIDBase & """></div>"
        End If
        ' Without script tags the element line would sit inside JavaScript, so in request mode it
        ' is prefixed with // as an instruction comment for the user.
        If Me.IsRequest.Value = 1 Then
            sHTML = "// Place this element in the section in the request where you want the EasyList to appear" & vbCrLf &
                "// " & sHTML
        End If

        ' The placeholders are replaced only now that the element ID and load call are known.
        script = sb.ToString()
        script = script.Replace("[[htmlelement]]", sHTML)
        script = script.Replace("[[getdata]]", sDataFunction)

        If Me.IsRequestType.Value = 1 Then
            ' The quoted placeholder is replaced including its quotes, so P1 reads the page's
            ' RequestID field at run time instead of holding a fixed value.
            script = script.Replace("'{{KeyValue}}'", "$('#RequestID').val()")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the button rows from the posted form. Rows whose title is blank and the row marked
    ''' for deletion are dropped, and the rest are renumbered from 1; for posted rows 1, 2 and 3
    ''' with row 2 deleted, the result holds IDs 1 and 2. Without a postback a single empty row is
    ''' returned.
    ''' </summary>
    Private Function GetButtonData() As List(Of ButtonData)
        Dim item As ButtonData
        Dim ID As Integer

        Dim lst As New List(Of ButtonData)

        If Me.IsPostBack Then
            Dim idz As Integer = 1
            For id = 1 To 99
                ' DeleteLineID is cleared once it matches, so only one row is skipped per request.
                If Me.DeleteLineID.Value = id Then
                    Me.DeleteLineID.Value = 0
                    Continue For
                End If

                Dim sTitle As String = Request.Form("txtButtonTitle" & id.ToString())
                If String.IsNullOrWhiteSpace(sTitle) Then
                    Continue For
                End If

                Dim sURL As String = Request.Form("txtButtonURL" & id.ToString())
                Dim sJavaScript As String = Request.Form("txtButtonJavaScript" & id.ToString())
                ' InButtonBar is set from the mode so that ButtonData.OnClick knows whether to
                ' escape for a single-quoted JavaScript string.
                item = New ButtonData(mPageMode = PageModes.ButtonsToButtonBar) With {.ID = idz, .Title = sTitle, .URL = sURL, .JavaScript = sJavaScript}
                lst.Add(item)
                idz = idz + 1
            Next

            ' After the loop idz is one past the last kept row, so the empty line added on request
            ' gets the next free ID, and only while that ID stays below 99.
            ID = idz

            'EMPTY_LINE
            If AddLine.Value <> 0 And ID < 99 Then
                item = New ButtonData(mPageMode = PageModes.ButtonsToButtonBar) With {.ID = ID, .Title = "", .URL = "", .JavaScript = ""}
                lst.Add(item)
            End If
        Else
            item = New ButtonData(mPageMode = PageModes.ButtonsToButtonBar) With {.ID = 1, .Title = "", .URL = "", .JavaScript = ""}

            lst.Add(item)
        End If

        Return lst
    End Function

    ''' <summary>
    ''' Renders one list row per button: title, URL and JavaScript inputs named with the row ID,
    ''' plus a delete image. The delete image posts the row ID back through DeleteLineID, and
    ''' GetButtonData drops that row on the next request.
    ''' </summary>
    Protected Sub lstButtons_OnGetData() Handles lstButtons.GetData
        If ButtonItems Is Nothing OrElse ButtonItems.Count = 0 Then
            Exit Sub
        End If

        Dim bShowAddButtons As Boolean = True
        ' In search mode the add-key buttons beside URL and JavaScript are left out.
        If Me.IsSearch.Value = 1 Then
            bShowAddButtons = False
        End If

        With Me.lstButtons
            Dim iRow As Integer = 0
            For Each btnData In ButtonItems
                Dim htmlPopup As String = ""
                Dim htmlJS As String = ""

                .RowStart(iRow)

                'Title
                .RowCell(Me.GetInputTypeText(btnData.ID, "txtButtonTitle", btnData.Title, 25))

                If bShowAddButtons Then
                    'Buttons required for EasyPopups. But no point in adding them to a filter.
                    htmlPopup = " " & Me.GetAddPropertyPrimaryKeyButton(btnData.ID, "btnURLAdd", $"txtButtonURL{btnData.ID}")
                    htmlJS = " " & Me.GetAddPropertyPrimaryKeyButton(btnData.ID, "btnJSAdd", $"txtButtonJavaScript{btnData.ID}")
                End If

                'URL
                .RowCell(Me.GetInputTypeText(btnData.ID, "txtButtonURL", btnData.URL, 75) & htmlPopup)

                'JavaScript
                .RowCell(Me.GetInputTypeMemo(btnData.ID, "txtButtonJavaScript", btnData.JavaScript) & htmlJS)

                'Action_Delete
                Dim sDeleteHTML As String = $"<img src=""images/cross.svg"" alt=""X"" title=""{term.String(16636, "Delete")}"" onClick=""SysSetValue('DeleteLineID', {btnData.ID}); SysSubmit(1);"" style=""cursor: pointer;"" />"
                .RowCell(sDeleteHTML)

                .RowEnd()

                'Volgende regel
                iRow += 1
            Next
        End With
    End Sub

    ''' <summary>
    ''' Builds standalone button bar markup from the button rows. Rows with no title are ignored,
    ''' but a titled row with neither URL nor JavaScript fails the whole generation.
    ''' </summary>
    Private Function GenerateScript_Buttons(ByRef script As String) As Boolean
        If ButtonItems Is Nothing OrElse ButtonItems.Count = 0 Then
            Me.errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 22116, ":Buttons"))
            Return False
        End If

        'Do some basic checks
        Dim lst As New List(Of ButtonData)
        For Each btnData In ButtonItems
            If String.IsNullOrWhiteSpace(btnData.Title) Then
                Continue For
            End If

            If String.IsNullOrWhiteSpace(btnData.URL) AndAlso
                String.IsNullOrWhiteSpace(btnData.JavaScript) Then
                Me.errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 0, ":URL/JavaScript"))
                Return False
            End If

            lst.Add(btnData)
        Next

        If lst.Count = 0 Then
            Me.errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 22116, ":Buttons"))
            Return False
        End If

        Dim sb As New StringBuilder()

        Dim btnGuid As Guid = Guid.NewGuid()
        ' Format "N" gives 32 hex digits without hyphens; the same value is used for the bar id
        ' and every button id, so a second generated bar does not collide with the first.
        Dim sGuid As String = btnGuid.ToString("N")
        Dim sDivButtonBar As String = "btnBar" & sGuid
        ' Alignment 2 stretches the outer bar and floats the inner div to the right; any other
        ' value gives the plain wrapper.
        If Me.ButtonsAlignment.Value = 2 Then
            sb.AppendLine("<div class=""exButtonBar"" style=""width: 100% !important;"">")
            sb.AppendLine($"<div id=""{sDivButtonBar}"" style=""margin-left: auto !important; margin-right: 20px !important; width: fit-content; float: right !important;"">")
        Else
            sb.AppendLine("<div class=""exButtonBar"">")
            sb.AppendLine($"<div id=""{sDivButtonBar}"">")
        End If

        For Each btnData In lst
            sb.AppendLine(Me.CreateButtonHTML(btnData, sGuid))
        Next

        sb.AppendLine("</div>")
        sb.AppendLine("</div>")

        script = sb.ToString()

        Return True
    End Function

    ''' <summary>
    ''' Same validation as GenerateScript_Buttons, but the output is JavaScript that appends the
    ''' buttons to the first existing exButtonBar on the page instead of creating a new bar.
    ''' </summary>
    Private Function GenerateScript_ButtonsToButtonBar(ByRef script As String) As Boolean
        If ButtonItems Is Nothing OrElse ButtonItems.Count = 0 Then
            Me.errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 22116, ":Buttons"))
            Return False
        End If

        'Do some basic checks
        Dim lst As New List(Of ButtonData)
        For Each btnData In ButtonItems
            If String.IsNullOrWhiteSpace(btnData.Title) Then
                Continue For
            End If

            If String.IsNullOrWhiteSpace(btnData.URL) AndAlso
                String.IsNullOrWhiteSpace(btnData.JavaScript) Then
                Me.errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 0, ":URL/JavaScript"))
                Return False
            End If

            lst.Add(btnData)
        Next

        If lst.Count = 0 Then
            Me.errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 22116, ":Buttons"))
            Return False
        End If

        Dim sb As New StringBuilder()

        Dim btnGuid As Guid = Guid.NewGuid()
        Dim sGuid As String = btnGuid.ToString("N")

        sb.AppendLine("$(function() {")

        sb.AppendLine("var $bar = $("".exButtonBar"").first(); // Search the first exButtonBar")
        sb.AppendLine("var $inner = $bar.children(""div"").first(); // Take the first child-div")

        For Each btnData In lst
            Dim s As String = Me.CreateButtonHTML(btnData, sGuid)
            ' Each button's markup is placed inside a single-quoted JavaScript string; this is why
            ' ButtonData escapes single quotes and line breaks when InButtonBar is set.
            sb.AppendLine("$inner.append('" & s & "');")
        Next

        sb.AppendLine("});")

        script = sb.ToString()

        Return True
    End Function

    ''' <summary>
    ''' Renders one button whose id combines the shared GUID with the row ID. Double quotes in the
    ''' click handler become &amp;quot; so they cannot close the onclick attribute; the title's
    ''' single quotes are escaped only for the button bar string.
    ''' </summary>
    Private Function CreateButtonHTML(ByRef b As ButtonData, ByVal sGuid As String) As String
        Dim s As String = ""
        ' When the software release number is 505 or higher, each button is wrapped in a
        ' left-floating div.
        If CType(Me.env.ReleaseNumberSoftware, Double) >= 505 Then : s = s & "<div style=""float:left;"">" : End If
        s = s & String.Format("<button id=""btn{0}_{1}"" class=""exButton"" type=""button"" onclick=""{2}"" style=""vertical-align:middle;""><span class=""buttonLabel"">{3}</span></button>", sGuid, b.ID, b.OnClick.Replace("""", "&quot;"), If(b.InButtonBar, b.Title.Replace("'", "\'"), b.Title))
        If CType(Me.env.ReleaseNumberSoftware, Double) >= 505 Then : s = s & "</div>" : End If
        Return s
    End Function

    ''' <summary>
    ''' Builds a CardMonitor control with two fixed items linking to BribeNoSections.aspx and
    ''' returns its rendered HTML as the script.
    ''' </summary>
    Private Function GenerateScript_Monitor_Add(ByRef script As String) As Boolean
        Dim cardMonitor As Exact.Web.UI.Controls.CardMonitor = New Exact.Web.UI.Controls.CardMonitor()

        cardMonitor.ID = "csMonitor2"
        cardMonitor.Caption = "Monitor"
        cardMonitor.CaptionID = 225
        cardMonitor.ShowHeader = False

        cardMonitor.ControlStyle = Exact.Web.UI.Controls.CardMonitor.ControlStyles.Free

        Dim cmi As Exact.Web.UI.Controls.CardMonitorItem = New Exact.Web.UI.Controls.CardMonitorItem()
        cmi.ID = "cmiTest1"
        cmi.Caption = "Test 1"
        cmi.CaptionID = 0
        cmi.StandardImage = Exact.Web.Standard.MonitorImage.Chart_line
        cmi.HRef = "BribeNoSections.aspx"
        cardMonitor.Controls.Add(cmi)

        Dim cmi2 As Exact.Web.UI.Controls.CardMonitorItem = New Exact.Web.UI.Controls.CardMonitorItem()
        cmi2.ID = "cmiTest2"
        cmi2.Caption = "Test 2"
        cmi2.CaptionID = 0
        cmi2.StandardImage = Exact.Web.Standard.MonitorImage.Ambulance
        cmi2.HRef = "BribeNoSections.aspx"
        cardMonitor.Controls.Add(cmi2)

        Dim col As Control = New Exact.Web.UI.Controls.CardColumn()
        col.Controls.Add(cardMonitor)
        col.Page = Me.Page

        script = CreateControl(cardMonitor)

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds monitor replacement rows from the posted form. A row is kept only if it has a
    ''' monitor ID and at least a URL or title, and kept rows are renumbered from 1. The row marked
    ''' for deletion is skipped, and without a postback one empty row is returned.
    ''' </summary>
    Private Function GetMonitorItemsData() As List(Of MonitorData)
        Dim item As MonitorData
        Dim ID As Integer

        Dim lst As New List(Of MonitorData)

        If Me.IsPostBack Then
            Dim idz As Integer = 1
            For id = 1 To 99
                If Me.DeleteLineID.Value = id Then
                    Me.DeleteLineID.Value = 0
                    Continue For
                End If

                Dim sMonitorID As String = Request.Form(NAME_TXT_MONITORID & id.ToString())
                If String.IsNullOrWhiteSpace(sMonitorID) Then
                    Continue For
                End If

                Dim sURL As String = Request.Form(NAME_TXT_MONITORURL & id.ToString())
                Dim sTitle As String = Request.Form(NAME_TXT_MONITORTITLE & id.ToString())

                If Not String.IsNullOrWhiteSpace(sURL) OrElse Not String.IsNullOrWhiteSpace(sTitle) Then
                    item = New MonitorData() With {.ID = idz, .MonitorID = sMonitorID, .URL = sURL, .Title = sTitle}
                    lst.Add(item)
                    idz = idz + 1
                End If
            Next

            ' idz is one past the last kept row, so an added empty line takes the next ID while it
            ' stays below 99.
            ID = idz

            'EMPTY_LINE
            If AddLine.Value <> 0 And ID < 99 Then
                item = New MonitorData() With {.ID = ID, .MonitorID = "", .URL = "", .Title = ""}
                lst.Add(item)
            End If
        Else
            item = New MonitorData() With {.ID = 1, .MonitorID = "", .URL = "", .Title = ""}

            lst.Add(item)
        End If

        Return lst
    End Function

    ''' <summary>
    ''' Renders the replacement rows as ID, URL and title inputs plus a delete image; the URL and
    ''' title fields each get an add-key button. Any mode other than MonitorReplace throws.
    ''' </summary>
    Protected Sub lstMonitorReplace_OnGetData() Handles lstMonitorReplace.GetData
        If MonitorItems Is Nothing OrElse MonitorItems.Count = 0 Then
            Exit Sub
        End If

        Dim lstMonitor As ListView

        If Me.mPageMode = PageModes.MonitorReplace Then
            lstMonitor = Me.lstMonitorReplace
        Else
            Throw New NotImplementedException()
        End If

        With lstMonitor
            Dim iRow As Integer = 0
            For Each monData In MonitorItems
                .RowStart(iRow)

                'ID
                .RowCell(Me.GetInputTypeText(monData.ID, NAME_TXT_MONITORID, monData.MonitorID, 50))

                'URL
                .RowCell(Me.GetInputTypeText(monData.ID, NAME_TXT_MONITORURL, monData.URL, 100) & " " &
                         Me.GetAddPropertyPrimaryKeyButton(monData.ID, "btntxtMonitorURL", $"{NAME_TXT_MONITORURL}{monData.ID}"))

                'Title
                .RowCell(Me.GetInputTypeText(monData.ID, NAME_TXT_MONITORTITLE, monData.Title, 100) & " " &
                         Me.GetAddPropertyPrimaryKeyButton(monData.ID, "btntxtMonitorTitle", $"{NAME_TXT_MONITORTITLE}{monData.ID}"))

                'Action_Delete
                Dim sDeleteHTML As String = $"<img src=""images/cross.svg"" alt=""X"" title=""{term.String(16636, "Delete")}"" onClick=""SysSetValue('DeleteLineID', {monData.ID}); SysSubmit(1);"" style=""cursor: pointer;"" />"
                .RowCell(sDeleteHTML)

                .RowEnd()

                'Volgende regel
                iRow += 1
            Next
        End With

    End Sub

    ''' <summary>
    ''' Emits a ready handler that overwrites existing monitor entries: for each row with a monitor
    ''' ID, the links inside the element with that id get the new href and the spans get the new
    ''' title. Rows without a monitor ID, or with neither URL nor title, are left out.
    ''' </summary>
    Private Function GenerateScript_Monitor_Replace(ByRef script As String) As Boolean
        If Me.MonitorItems Is Nothing OrElse Me.MonitorItems.Count = 0 Then
            Me.errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 35024, ":Monitor Items"))
            Return False
        End If

        Dim lst As List(Of MonitorData) = New List(Of MonitorData)

        'Do some basic checks
        For Each data As MonitorData In Me.MonitorItems
            If String.IsNullOrWhiteSpace(data.MonitorID) Then
                Continue For
            End If

            If String.IsNullOrWhiteSpace(data.URL) AndAlso
                String.IsNullOrWhiteSpace(data.Title) Then
                Continue For
            End If

            lst.Add(data)
        Next

        If lst.Count = 0 Then
            Me.errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 35024, ":Monitor Items"))
            Return False
        End If

        Dim sb As New StringBuilder()
        sb.AppendLine("<script>")
        sb.AppendLine("$(document).ready(function() { ")

        For Each data As MonitorData In lst
            If Not String.IsNullOrWhiteSpace(data.URL) Then
                ' The URL and title go through JsText because they sit inside single-quoted
                ' JavaScript strings; the monitor ID is placed into the selector as typed.
                sb.AppendLine("  $('#" & data.MonitorID & "').find('a').attr('href', '" & JsText(data.URL) & "');")
            End If

            If Not String.IsNullOrWhiteSpace(data.Title) Then
                sb.AppendLine("  $('#" & data.MonitorID & "').find('span').html('" & JsText(data.Title) & "');")
            End If
        Next

        sb.AppendLine("});")
        sb.AppendLine("</script>")

        script = sb.ToString()

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the rows for new monitor items from the posted form. A row is kept only with a
    ''' non-blank title and is renumbered from 1. Popup is true when the checkbox field was posted
    ''' at all, since browsers leave unchecked boxes out of the form.
    ''' </summary>
    Private Function GetMonitorItemsAddData() As List(Of MonitorItemData)
        Dim lst As New List(Of MonitorItemData)

        If Me.IsPostBack Then
            Dim ID As Integer = 1

            For i = 1 To 99
                If Me.DeleteLineID.Value = i Then
                    Me.DeleteLineID.Value = 0
                    Continue For
                End If

                Dim Title As String = Request.Form(NAME_TXT_ITEMTITLE & i.ToString())
                If String.IsNullOrWhiteSpace(Title) Then
                    Continue For
                End If

                Dim item As MonitorItemData = New MonitorItemData() With {
                    .ID = ID,
                    .Title = Title,
                    .URL = Request.Form(NAME_TXT_ITEMURL & i.ToString()),
                    .Popup = Not String.IsNullOrWhiteSpace(Request.Form(NAME_CHK_ITEMPOPUP & i.ToString())),
                    .Icon = Request.Form(NAME_SEL_ITEMICON & i.ToString())
                }
                lst.Add(item)
                ID = ID + 1
            Next

            'EMPTY_LINE
            If AddLine.Value <> 0 And ID < 99 Then
                Dim item As MonitorItemData = New MonitorItemData() With {.ID = ID, .Title = "", .URL = "", .Popup = False, .Icon = ""}
                lst.Add(item)
            End If
        Else
            lst.Add(New MonitorItemData() With {.ID = 1, .Title = "", .URL = "", .Popup = False, .Icon = ""})
        End If

        Return lst
    End Function

    ''' <summary>
    ''' Renders each new monitor item as title and URL inputs, a popup checkbox, an icon selector
    ''' and a delete image; the add-key button beside the URL is omitted in search mode.
    ''' </summary>
    Protected Sub lstMonitorItems_OnGetData() Handles lstMonitorItems.GetData
        If Me.MonitorItemsAdd Is Nothing OrElse Me.MonitorItemsAdd.Count = 0 Then
            Exit Sub
        End If

        Dim bShowAddButtons As Boolean = True
        If Me.IsSearch.Value = 1 Then
            bShowAddButtons = False
        End If

        With Me.lstMonitorItems
            Dim iRow As Integer = 0
            For Each monitorItem In Me.MonitorItemsAdd
                Dim htmlURL As String = ""

                If bShowAddButtons Then
                    htmlURL = " " & Me.GetAddPropertyPrimaryKeyButton(monitorItem.ID, "btntxtItemURL", $"{NAME_TXT_ITEMURL}{monitorItem.ID}")
                End If

                .RowStart(iRow)

                'Title
                .RowCell(Me.GetInputTypeText(monitorItem.ID, NAME_TXT_ITEMTITLE, monitorItem.Title, 25))

                'URL
                .RowCell(Me.GetInputTypeText(monitorItem.ID, NAME_TXT_ITEMURL, monitorItem.URL, 60) & htmlURL)

                'Popup
                .RowCell(Me.GetInputTypeCheckBox(monitorItem.ID, NAME_CHK_ITEMPOPUP, monitorItem.Popup))

                'Icon
                .RowCell(Me.GetInputTypeIcon(monitorItem.ID, NAME_SEL_ITEMICON, monitorItem.Icon))

                'Action_Delete
                Dim sDeleteHTML As String =
                    $"<img src=""images/cross.svg"" alt=""X"" title=""{term.String(16636, "Delete")}"" onClick=""SysSetValue('DeleteLineID', {monitorItem.ID}); SysSubmit(1);"" style=""cursor: pointer;"" />"
                .RowCell(sDeleteHTML)

                .RowEnd()

                'Volgende regel
                iRow += 1
            Next
        End With
    End Sub

    ''' <summary>
    ''' Builds a ready handler that adds new entries to the first CardGridMonitor on the page. Only
    ''' rows with both a title and a URL are used. Each entry gets a unique element id, and the
    ''' script skips entries whose id already exists, so running it twice does not add duplicates.
    ''' </summary>
    Private Function GenerateScript_Monitor_Items(ByRef script As String) As Boolean
        Dim lst As New List(Of MonitorItemData)
        ' Collects the ids handed out so far, so GetMonitorItemID can tell when two titles reduce
        ' to the same id.
        Dim used As New List(Of String)

        If Me.MonitorItemsAdd IsNot Nothing Then
            For Each s In Me.MonitorItemsAdd
                'Add filter
                If Not String.IsNullOrWhiteSpace(s.Title) AndAlso
                    Not String.IsNullOrWhiteSpace(s.URL) Then
                    lst.Add(s)
                End If
            Next
        End If

        If lst.Count = 0 Then
            Me.errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 35024, ":Monitor Items"))
            Return False
        End If

        'Generate the script
        Dim sb As New StringBuilder()

        If Me.IsRequest.Value <> 1 Then
            sb.AppendLine("<script>")
        End If

        sb.AppendLine("$(document).ready(function () {")
        sb.AppendLine("    var extraItems = [")
        Dim lz As New List(Of String)
        For Each s In lst
            'ID,URL,Icon,Label
            Dim id As String = GetMonitorItemID(s, used)
            Dim icon = If(String.IsNullOrWhiteSpace(s.Icon), "", "images/" & s.Icon)
            ' Popup is written as the bare literal true or false, giving a JavaScript boolean; the
            ' icon path is left empty when no icon was chosen.
            lz.Add($"        {{ id: '{id}', label: '{JsText(s.Title)}', url: '{JsText(s.URL)}', icoon: '{JsText(icon)}', popup: {s.Popup.ToString().ToLower()} }}")
        Next
        ' Joining with a comma between items avoids a trailing comma after the last array element.
        sb.AppendLine(String.Join("," & vbCrLf, lz))
        sb.AppendLine("    ];")
        sb.AppendLine("")
        sb.AppendLine("    var $sectie = $('.CardGridMonitor').first();")
        sb.AppendLine("    if (!$sectie.length) { return; }")
        sb.AppendLine("")
        ' The container is the parent of the first element whose id starts with "cmi", meaning the
        ' items already in the card; new entries are appended beside them.
        sb.AppendLine("    var $container = $sectie.find('[id^=""cmi""]').first().parent();")
        sb.AppendLine("    if (!$container.length) { return; }")
        sb.AppendLine("")
        sb.AppendLine("    extraItems.forEach(function (item) {")
        sb.AppendLine("        if ($('#' + item.id).length) { return; }")
        sb.AppendLine("")
        sb.AppendLine("        var $icoon = $('<img>').attr({ src: item.icoon, style: 'border:0;' });")
        sb.AppendLine("")
        sb.AppendLine("        var $link = $('<a>')")
        sb.AppendLine("            .attr({ href: item.url, title: item.label })")
        sb.AppendLine("            .append($icoon)")
        sb.AppendLine("            .append($('<span>').text(item.label));")
        sb.AppendLine("")
        sb.AppendLine("        if (item.popup) { $link.attr('onclick', 'return ShowEasyPopUp(this, 0);'); }")
        sb.AppendLine("")
        sb.AppendLine("        $('<div>')")
        sb.AppendLine("            .attr({ id: item.id, title: item.label })")
        sb.AppendLine("            .addClass('GridMonitorItemInfo')")
        sb.AppendLine("            .append($link)")
        sb.AppendLine("            .appendTo($container);")
        sb.AppendLine("")
        sb.AppendLine("        // SysInlineSVG.js heeft de img's al omgezet voordat deze sectie draait, dus")
        sb.AppendLine("        // moet dat voor onze eigen img opnieuw. Zonder inline svg komt de")
        sb.AppendLine("        // themastylesheet er niet bij en blijft het icoon grijs.")
        sb.AppendLine("        if (item.icoon && typeof convertToInlineSVG === 'function') { convertToInlineSVG($icoon.get(0)); }")
        sb.AppendLine("    });")
        sb.AppendLine("")
        sb.AppendLine("    // Eigen routine van Synergy: verdeelt de items over rijen en zet breedtes en randen goed.")
        sb.AppendLine("    if (typeof AdjustGridMonitor === 'function') { AdjustGridMonitor(); }")
        sb.AppendLine("});")

        If Me.IsRequest.Value <> 1 Then
            sb.AppendLine("</script>")
        End If

        script = sb.ToString()

        Return True
    End Function

    ''' <summary>
    ''' Derives an element id from the title's letters and digits (Char.IsLetterOrDigit also keeps
    ''' non-ASCII letters) with the prefix cmiEasy. If the title gives nothing, or the id is already
    ''' taken, the row ID is appended: "Sales Q1" in row 1 and "Sales-Q1" in row 2 give
    ''' cmiEasySalesQ1 and cmiEasySalesQ12.
    ''' </summary>
    Private Function GetMonitorItemID(ByRef item As MonitorItemData, ByRef UsedIDs As List(Of String)) As String
        'Make the string width a-z and digits only
        Dim sb As New StringBuilder()

        For Each c As Char In item.Title
            If Char.IsLetterOrDigit(c) Then
                sb.Append(c)
            End If
        Next

        'Next add prefix
        Dim sID As String = "cmiEasy" & sb.ToString()
        If sID = "cmiEasy" OrElse UsedIDs.Contains(sID) Then
            sID &= item.ID.ToString()
        End If

        ' Every id returned is recorded, including suffixed ones, so later rows are checked
        ' against all earlier results.
        UsedIDs.Add(sID)

        Return sID
    End Function

    ''' <summary>
    ''' Escapes text for a single-quoted JavaScript string. Backslashes are doubled first so the
    ''' backslashes added afterwards are not doubled again; it's becomes it\'s, and a CR LF pair
    ''' becomes \r\n.
    ''' </summary>
    Private Function JsText(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Return value.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    ''' <summary>
    ''' Lists the .svg file names in the site's images folder, sorted without regard to case. If
    ''' reading fails, the error is logged and whatever was collected is returned, which may be an
    ''' empty list.
    ''' </summary>
    Private Function GetImageFiles() As List(Of String)
        Dim lst As New List(Of String)

        Try
            Dim folder As String = Server.MapPath("images")
            For Each file In Directory.GetFiles(folder, "*.svg")
                lst.Add(Path.GetFileName(file))
            Next

            lst.Sort(StringComparer.OrdinalIgnoreCase)
        Catch ex As Exception
            env.LogError(HttpContext.Current, "Reading images folder failed: " & ex.Message)
        End Try

        Return lst
    End Function

    ''' <summary>
    ''' Posts value "1" only when checked, which GetMonitorItemsAddData reads as Popup true.
    ''' </summary>
    Private Function GetInputTypeCheckBox(ID As Integer, Name As String, Value As Boolean) As String
        Dim sChecked As String = If(Value, " checked=""checked""", "")

        Return $"<input type=""checkbox"" class=""saveHistory"" name=""{Name}{ID}"" id=""{Name}{ID}"" value=""1""{sChecked} />"
    End Function

    ''' <summary>
    ''' Builds an icon dropdown with a blank first option and one option per image file, plus a
    ''' 16x16 preview; the onchange handler receives the preview's id so it can update the image.
    ''' The images folder is read again for every row rendered.
    ''' </summary>
    Private Function GetInputTypeIcon(ID As Integer, Name As String, Value As String) As String
        Dim imgID As String = "imgIcon" & ID.ToString()

        Dim sb As New StringBuilder()
        sb.Append($"<select class=""saveHistory"" name=""{Name}{ID}"" id=""{Name}{ID}"" onchange=""IconChanged(this, '{imgID}');"">")
        sb.Append("<option value=""""></option>")

        For Each file In GetImageFiles()
            Dim selected As String = If(String.Equals(file, Value, StringComparison.OrdinalIgnoreCase),
                                        " selected=""selected""", "")

            sb.Append($"<option value=""{Server.HtmlEncode(file)}""{selected}>{Server.HtmlEncode(file)}</option>")
        Next

        sb.Append("</select>")

        ' With no icon chosen, the preview shows images/Blank.png.
        Dim src As String = If(String.IsNullOrWhiteSpace(Value),
                               "images/Blank.png",
                               "images/" & Value)

        sb.Append($" <img id=""{imgID}"" height=""16"" width=""16"" src=""{Server.HtmlEncode(src)}"" style=""vertical-align:middle;"" />")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Renders a server control to an HTML string; the control's Page is set to this page before
    ''' RenderControl.
    ''' </summary>
    Private Function CreateControl(inputField As Control) As String
        Dim sb As StringBuilder = New StringBuilder()
        Dim sw As StringWriter = New StringWriter(sb)
        Dim writer As HtmlTextWriter = New HtmlTextWriter(sw)

        inputField.Page = Me.Page

        inputField.RenderControl(writer)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds a text input named and identified by Name plus ID; the value is HTML-encoded so
    ''' quotes in saved text cannot break the value attribute.
    ''' </summary>
    Private Function GetInputTypeText(ByVal ID As Integer, ByVal Name As String, ByVal Value As String, ByVal Size As String) As String
        Dim sInputName As String = "" & Name & ID.ToString()

        Dim sText As String = "<input type=""text"" class=""saveHistory Text"" name=""" & sInputName & """ id=""" & sInputName & """ value=""" & Server.HtmlEncode(Value) & """ size=""" & Size & """ onblur=""SysInputOnBlur(this)"" onfocus=""SysInputOnFocus(this);"">"

        Return sText
    End Function

    ''' <summary>
    ''' Same naming scheme as GetInputTypeText, but as a three-row textarea whose content is
    ''' HTML-encoded.
    ''' </summary>
    Private Function GetInputTypeMemo(ByVal ID As Integer, ByVal Name As String, ByVal Value As String) As String
        Dim sInputName As String = "" & Name & ID.ToString()

        Dim sText As String = "<textarea name=""" & sInputName & """ id=""" & sInputName & """ class=""saveHistory"" rows=""3"" style=""width:100%;vertical-align:middle;"">" & Server.HtmlEncode(Value) & "</textarea>"

        Return sText
    End Function

    ''' <summary>
    ''' Builds a button that calls AddPrimaryKeyProperty with the target input's name and the
    ''' literal {{KeyValue}}; its tooltip and its label are the same text.
    ''' </summary>
    Private Function GetAddPropertyPrimaryKeyButton(ByVal ID As Integer, ByVal Name As String, ByVal InputElementName As String) As String
        Dim ToolTip As String = term.ConstructTerm(8343, "Add", 0, ":ID")
        Dim ScriptPart As String = CType("{{KeyValue}}", String)

        Dim s As String = String.Format("<button id=""{0}{1}"" class=""exButtonSave"" type=""button"" onclick=""AddPrimaryKeyProperty('{2}', '{3}');"" onmouseout=""this.className='exButtonSave'"" onmouseover=""this.className='exButtonSaveOver'"" onmousedown=""this.className='exButtonDown'"" title=""{4}"" style=""vertical-align:middle;""><span class=""buttonLabel"">{5}</span></button>", Name, ID, InputElementName, ScriptPart, ToolTip, ToolTip)
        Return s
    End Function

    ''' <summary>
    ''' Reads KeyInputField from BribeNoSupportedPages, passing PageID.Value with the query. If no
    ''' result comes back, an error is added and an empty string is returned, which stops
    ''' GenerateScript_EasyList.
    ''' </summary>
    Private Function GetKeyInputField() As String
        Dim qb As New QueryBuilder(Me.conn)
        qb.Select = "KeyInputField"
        qb.From = "BribeNoSupportedPages"
        qb.AppendWhereParameter("ID", 1)

        Dim sInput As Object = Me.conn.Query(qb, Me.PageID.Value)
        If sInput Is Nothing Then
            Me.errMsg.Errors.Add("Page data could not be read.")
            sInput = ""
        End If

        Return CType(sInput, String)
    End Function

    ''' <summary>
    ''' Reads IsMaintScreen for the current page from BribeNoSupportedPages, passing PageID.Value
    ''' with the query, and adds an error when no result comes back.
    ''' </summary>
    Private Function GetIsMaintScreen() As String
        Dim qb As New QueryBuilder(Me.conn)
        qb.Select = "IsMaintScreen"
        qb.From = "BribeNoSupportedPages"
        qb.AppendWhereParameter("ID", 1)

        Dim o = Me.conn.Query(qb, Me.PageID.Value)

        If o Is Nothing Then
            Me.errMsg.Errors.Add("Page data could not be read.")
            o = ""
        End If

        Return CType(o <> 0, String)
    End Function

    ''' <summary>
    ''' Reads the BusinessComponent column for the current page the same way, returning an empty
    ''' string and adding an error when no result comes back.
    ''' </summary>
    Private Function GetKeyBusinessComponentName() As String
        Dim qb As New QueryBuilder(Me.conn)
        qb.Select = "BusinessComponent"
        qb.From = "BribeNoSupportedPages"
        qb.AppendWhereParameter("ID", 1)

        Dim o = Me.conn.Query(qb, Me.PageID.Value)

        If o Is Nothing Then
            Me.errMsg.Errors.Add("Page data could not be read.")
            o = ""
        End If

        Return CType(o, String)
    End Function

#Region " Inner Classes "
    ''' <summary>
    ''' The numeric values come from declaration order (NotSet is 0), and the MyPageMode hidden
    ''' field is cast straight to this enum, so reordering members changes which mode a stored value
    ''' selects.
    ''' </summary>
    Private Enum PageModes
        NotSet
        EasyList
        Buttons
        MonitorAdd
        MonitorReplace
        ButtonsToButtonBar
        MonitorItems
    End Enum

    ''' <summary>
    ''' One editable button row; ID is the row number used in the input names, not a database key.
    ''' </summary>
    Private Class ButtonData
        Public Property ID As Integer
        Public Property Title As String
        Public Property URL As String
        Public Property JavaScript As String
        Public Property InButtonBar As Boolean
        Public Sub New(ByVal InButtonBar As Boolean)
            Me.InButtonBar = InButtonBar
        End Sub
        ''' <summary>
        ''' A URL takes precedence over JavaScript. Single quotes and line breaks are escaped only for the button
        ''' bar, where the markup ends up inside a single-quoted string, so alert('x') becomes
        ''' alert(\'x\').
        ''' </summary>
        Public ReadOnly Property OnClick As String
            Get
                If Not String.IsNullOrWhiteSpace(Me.URL) Then
                    If InButtonBar Then
                        ' In the button bar the whole markup sits inside a single-quoted
                        ' JavaScript string, so the quotes around the URL are written already
                        ' escaped.
                        Return $"SysButton(event, \'{Me.URL}\');"
                    End If

                    Return $"SysButton(event, '{Me.URL}');"

                ElseIf Not String.IsNullOrWhiteSpace(Me.JavaScript) Then
                    If InButtonBar Then
                        Return Me.JavaScript.Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
                    End If

                    Return Me.JavaScript
                End If

                ' Fallback when both URL and JavaScript are blank; the generators reject titled
                ' rows like this before any markup is built.
                Return "alert('Missing');"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One monitor replacement row: MonitorID is the id of the existing element on the page, and
    ''' URL and Title are the new values to write into it.
    ''' </summary>
    Private Class MonitorData
        Public Property ID As Integer
        Public Property MonitorID As String
        Public Property URL As String
        Public Property Title As String
    End Class

    ''' <summary>
    ''' One new monitor entry; Icon holds a file name from the images folder, or is empty when no
    ''' icon is chosen.
    ''' </summary>
    Private Class MonitorItemData
        Public Property ID As Integer
        Public Property Title As String
        Public Property URL As String
        Public Property Popup As Boolean
        Public Property Icon As String
    End Class
#End Region

End Class
