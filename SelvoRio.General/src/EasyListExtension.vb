' Adds a button to the field list of a request-type form that opens a section wizard in a popup,
' and stores the wizard result as a new request field. AfterLoad runs this only when the form is
' opened with BCAction=1 and its request type differs from the configured one. It stores that type
' in EntityKey for the other methods. HandleEasyListButton first processes a wizard postback and
' redirects to the new field. AddEasyListButton then registers the script and adds the button plus
' two hidden fields that carry the wizard result back.
Imports Exact
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web
Imports Exact.Web.UI
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page

Public Class EasyListExtension
    Inherits ApplicationExtensionBase

    Dim InDemoMode As Boolean = False
    ''' <summary>
    ''' Holds the request type read in AfterLoad. HandleEasyListButton and SaveCaption write it into
    ''' the rows they insert, so they must run after it is set.
    ''' </summary>
    Dim EntityKey As Object = Nothing

    Public Overrides Sub AfterLoad()
        MyBase.AfterLoad()

        'Want nu is de applicatie ingeladen en de wizard afgesloten. 
        'Een mogelijke action line is dan uitgevoerd of niet.
        If page.Request.QueryString.Item("BCAction") = "1" Then
            ' Defaults to -1 when the setting is absent, and the check below then adds nothing.
            Dim RequestTypeID = env.Setting(SettingType.Application, SelvoRio.General.Settings.SETTING_REQUEST_TYPE, -1)
            If RequestTypeID >= 0 Then
                Dim ctl = TryCast(page.FindControl("RequestTypeID"), InputField)
                If ctl IsNot Nothing Then
                    If ctl.Value IsNot Nothing Then
                        ' The request type named in the setting is itself skipped.
                        If ctl.Value <> RequestTypeID Then
                            EntityKey = ctl.Value
                            ' Handling comes before adding, so a wizard postback is processed and
                            ' redirected before the button is built again.
                            HandleEasyListButton()
                            AddEasyListButton()
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub AddEasyListButton()
        Dim flst As ListView = TryCast(page.FindControl("FieldList"), ListView)
        If flst IsNot Nothing Then
            ' The button calls a script function, so the button and the hidden fields are added
            ' only when the script was registered.
            Dim HasScript As Boolean = AddJavaScript()
            If HasScript Then
                Dim btn As New Button
                btn.ID = "btnAddEasyList"
                btn.Caption = "Add"
                btn.CaptionID = 8343
                btn.CaptionSuffix = "EasyList"
                btn.CaptionSuffixID = 0
                btn.OnClick = "ShowEasyListWizard();"
                flst.Buttons.Add(btn)

                ' The callback sets this to 1 and puts the result into txtEasyListJS before
                ' submitting, and HandleEasyListButton reads both from the posted form.
                Dim txt As New InputField
                txt.ID = "txtEasyListAction"
                txt.Hidden = True
                txt.ValidationAs = ValidationAs.Number
                txt.Value = 0
                flst.Parent.Controls.Add(txt)

                Dim txtJS As New InputField
                txtJS.ID = "txtEasyListJS"
                txtJS.Hidden = True
                flst.Parent.Controls.Add(txtJS)
            End If
        End If
    End Sub

    Private Sub HandleEasyListButton()
        ' Only a postback triggered by the wizard callback carries action 1, because a normal load
        ' leaves the hidden field at 0.
        If page.IsPostBack AndAlso page.Request.Form.Item("txtEasyListAction") = "1" Then
            Dim js = page.Request.Form.Item("txtEasyListJS")
            If Not String.IsNullOrWhiteSpace(js) Then

                'Vaststellen van de EasyList
                Dim EasyListName As String = ""
                ' The list ID is the text between "AlreTorList.aspx?ID=" and the next "&". For
                ' example, "...AlreTorList.aspx?ID=abc&x=1" gives "abc".
                Dim startlook = "AlreTorList.aspx?ID="
                Dim pos = js.IndexOf(startlook)
                ' pos > 0 also skips a marker at the very start of the text. When no & follows,
                ' the end is taken just after the next }.
                If pos > 0 Then
                    pos = pos + startlook.Length
                    Dim endpos = js.IndexOf("&", pos)
                    If endpos = -1 Then endpos = js.IndexOf("}", pos) + 1

                    Dim EasyListID = js.Substring(pos, endpos - pos)
                    ' The caption uses FreeTextField_06 and falls back to Description, and an
                    ' empty result skips SaveCaption below.
                    EasyListName = conn.QueryUnsecure("select IsNull(FreeTextField_06, Description) from Absences where ID = @P1", EasyListID)
                End If

                'Bepaal de volgende positie
                Dim MaxPosition = conn.QueryUnsecure("select max(Position) from RequestFieldOptions where RequestType = @P1", EntityKey)
                ' A request type without options gives NULL, so its first field gets position 1;
                ' otherwise the new field goes after the highest position.
                If MaxPosition Is Nothing Then MaxPosition = 0
                MaxPosition += 1

                'Toevoegen van het nieuwe veld
                Dim newFieldID = Nothing
                Dim bc = New Repository.BusinessComponent(env, "RequestField")
                bc.AddNew(New String() {"RequestType", "FieldID"}, New Object() {EntityKey, 92})
                bc.Prop("Position").Value = MaxPosition
                ' The whole wizard result is kept as the field's default string.
                bc.Prop("DefaultString").Value = js
                bc.Prop("Columns").Value = 2
                bc.Prop("Front").Value = True
                bc.Update()
                ' The generated ID exists only after Update, and both the label and the redirect
                ' need it.
                newFieldID = bc.Prop("ID").Value
                bc = Nothing

                'Toekennen van de caption
                If Not String.IsNullOrEmpty(EasyListName) Then
                    SaveCaption(EasyListName, newFieldID)
                End If

                'Open de lijn
                Dim formname = "WflRequestField.aspx"
                Dim uri As New UrlCreator(formname, env)
                uri.Add("BCAction", "1")
                uri.Add("ID", newFieldID)
                ' Redirecting with BCAction=1 and the new ID opens the new field's form.
                page.RedirectClient(uri.ToString)
            End If
        End If
    End Sub

    Private Function AddJavaScript() As Boolean
        ' With no matching page row the function returns False, and the caller then shows no
        ' button.
        Dim PageID = conn.QueryUnsecure("select ID from BribeNoSupportedPages where ASPXPage = 'WflRequest.aspx'")
        If PageID Is Nothing Then
            Return False
        Else
            Dim builder As New System.Text.StringBuilder
            builder.Append("
        function ShowEasyListWizard() {
            var url = 'BribeNoSectionWizard.aspx?MyPageMode=1&PageID=[[PageID]]&IsRequest=0&IsRequestType=1';

            var callback = function () {
                if (SysDialog.returnValue != null && SysDialog.returnValue != '') {
                    SysSetValue('txtEasyListJS', SysDialog.returnValue);
                    SysSetValue('txtEasyListAction', 1);
                    SysSubmit(1);
                }
            }

            var wh = ($(window).height() / 100) * 90;
            var ww = ($(window).width() / 100) * 90;
            SysShowModalPopup(url, null, ww + 'px', wh + 'px', callback);
        }
")
            ' The [[PageID]] placeholder in the template is replaced with the ID found above
            ' before the script is registered.
            Dim script = builder.ToString.Replace("[[PageID]]", PageID.ToString)
            ' The fixed key registers the block once per page, and the True argument makes it add
            ' the script tags.
            page.ClientScript.RegisterClientScriptBlock(MyBase.GetType(), "EasyListRequestTypeButton", script, True)
            Return True
        End If
    End Function

    Private Sub SaveCaption(Caption As String, newFieldID As String)
        Dim ConnectTerm As New DynamicTerm(env, DynamicTerm.TermIDRange.CALENDAR)
        Dim labels As New Workflow.UI.Controls.LabelLanguages
        ' The same caption is stored for the current language and for each language in
        ' term.Languages. The labels are then sorted and serialized to XML for the label row.
        labels.Add(New Workflow.UI.Controls.LabelLanguage(env.Term.Language, Caption))

        For Each t In term.Languages
            labels.Add(New Workflow.UI.Controls.LabelLanguage(t.Code, Caption))
        Next
        labels.Lang.Sort()
        Dim xmlvalue = labels.Serialize(labels)

        ' A new term ID is taken from the CALENDAR range and inserted with the caption before the
        ' label row that refers to it.
        Dim termID = ConnectTerm.GenerateNextTermID
        ConnectTerm.InsertNewTerm(termID, "WFC", Caption)

        ' The label row links the request type, field 92 and the new field ID to the term and its
        ' XML.
        Dim bldr As New InsertBuilder(conn)
        bldr.Table = "RequestFieldLabels"
        bldr.AppendField("RequestType", EntityKey)
        bldr.AppendField("FieldID", 92)
        bldr.AppendField("FieldIDGUID", newFieldID)
        bldr.AppendField("TermID", termID)
        bldr.AppendField("XMLValue", xmlvalue)
        conn.Exec(bldr)
    End Sub

End Class
