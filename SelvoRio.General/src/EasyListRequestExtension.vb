' Adds list-specific behaviour to the request page once the page has loaded. AfterLoad first asks
' IsEasyListType whether the request matches the configured type. Only if it does, it injects a
' style-and-script literal and then adds an Actions button and a Totals button. IsEasyListType
' also fills the shared RequestID field, but only on the bulk-action path, and both button methods
' read that field. So the check must run before them. When the page is opened with a Type query
' value instead, no buttons appear.
Imports Exact.Core
Imports Exact.Web
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports Exact.Data
Imports System.Web.UI

''' <summary>
''' Adds EasyList behaviour to the request page, but only when the request's type equals the web
''' setting AlreTorListRequestType.
''' </summary>
Public Class EasyListRequestExtension
    Inherits ApplicationExtensionBase

    Private RequestType As Integer = -1
    Private RequestID As String = String.Empty

    Public Overrides Sub AfterLoad()
        MyBase.AfterLoad()

        ' IsEasyListType must stay first, because AddActionsButton and AddTotalsButton do nothing
        ' until it has stored RequestID.
        If IsEasyListType() Then
            AddCSSenJavascripts()
            AddActionsButton()
            AddTotalsButton()
        End If
    End Sub


    Private Function IsEasyListType() As Boolean
        ' The setting defaults to -1 when absent, and any negative value turns the whole extension
        ' off. For example, with the setting at 12, a page with Type=12 passes, while Type=7,
        ' Type=abc or no Type at all returns False.
        Dim EasyListRequestType = env.[Setting](SettingType.Web, "AlreTorListRequestType", -1)
        If EasyListRequestType < 0 Then
            Return False
        Else
            ' With BCAction=1 the request type is not on the query string. It is read from the
            ' database using the ID held in the page's RequestID input field.
            If DirectCast(page, System.Web.UI.Page).Request.QueryString("BCAction") = "1" Then
                ' --Bulk actions
                Dim IDField As InputField = TryCast(DirectCast(page, System.Web.UI.Page).FindControl("RequestID"), InputField)
                ' A missing field or a Nothing value stops here, so RequestID stays empty.
                If IDField Is Nothing OrElse IDField.Value Is Nothing Then Return False
                ' RequestID is stored before the type is known. If the type then fails to match,
                ' the method returns False and AfterLoad never reaches the button methods that
                ' read it.
                RequestID = IDField.Value
                ' --check whether the request is an easylist, based on request type
                Dim RequestType = conn.QueryUnsecure("select Type from Absences where ID = @P1", IDField.Value)
                If RequestType Is Nothing Then Return False
                Dim nRequestType As Integer = -1
                ' The result goes through ToString and Integer.TryParse, so any text that is not a
                ' whole number returns False rather than throwing. A type that does not equal the
                ' setting also returns False.
                If Integer.TryParse(RequestType.ToString(), nRequestType) Then
                    If nRequestType <> EasyListRequestType Then
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                ' --called directly as a request
                Dim RequestTypeFromQueryString = DirectCast(page, System.Web.UI.Page).Request.QueryString("Type")
                Dim nRequestType As Integer = -1
                ' Integer.TryParse also fails when the query value is Nothing, so a page without
                ' Type is rejected.
                If Integer.TryParse(RequestTypeFromQueryString, nRequestType) Then
                    If nRequestType <> EasyListRequestType Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        End If

        ' Reached only when the parsed type equals the configured type on whichever path was
        ' taken.
        Return True
    End Function


    ''' <summary>
    ''' Switches the comment box to a monospace font and 25 rows. It hides the timestamp button,
    ''' turns off auto-timestamping and removes the key handlers. The fullscreen button is rerouted
    ''' to SelvoRioysPopupMemo.
    ''' </summary>
    Private Sub AddCSSenJavascripts()
        ' The memo text is passed to the popup in 4096-character chunks. For 10000 characters,
        ' nParts = floor(10000/4096 + 1) = 3, giving chunks 0-4095, 4096-8191 and 8192-9999. At an
        ' exact multiple such as 8192, the last chunk is an empty string. The callback writes back
        ' only when the memo is editable and the popup returned a value. A tooltip over 160
        ' characters is cut to 157 plus " ...". The memo icons swap only when the text changes
        ' between empty and non-empty. SelvoRioysSetFullscreen passes no button and no
        ' readOnly, so it opens editable and skips the tooltip and icons.
        Dim strScript As String =
            "<style type=""text/css"">" & vbLf &
            "#RequestComments" & vbLf &
            "{" & vbLf &
            "    font-family: Consolas, Courier New, Courier, monospace !important;" & vbLf &
            "}" & vbLf &
            "</style>" & vbLf &
            "<script>" & vbLf &
            "$(function() {" & vbLf &
            "    $('#RequestComments').attr('onkeyup', '');" & vbLf &
            "    $('#RequestComments').attr('rows', '25');" & vbLf &
            "    $('button[onclick=""SysSetTimestamp(\'RequestComments\')""]').hide();" & vbLf &
            vbTab & "$('button[onclick=""SysSetFullscreen(\'RequestComments\')""]').attr('onclick', 'SelvoRioysSetFullscreen(\'RequestComments\');');" & vbLf &
            "    SysSet('AutoTimeStamp', 'off');" & vbLf &
            "    $('textarea[id*=""RequestComments""], textarea[id*=""WorkflowComments""]').off('keydown');" & vbLf &
            "});" & vbLf &
            "" & vbLf &
            "function SelvoRioysPopupMemo(tag, buttonid, imgMemo, imgNoMemo, fullScreen, readOnly) {" & vbLf &
            vbTab & "if (readOnly == null) readOnly = 0;" & vbLf &
            "" & vbLf &
            vbTab & "var rc = SysGetElement(tag);" & vbLf &
            vbTab & "var arglen = rc.value.length;" & vbLf &
            vbTab & "var dlgargs = new Array();" & vbLf &
            vbTab & "var block = 4096;" & vbLf &
            vbTab & "if (arglen <= block) {" & vbLf &
            vbTab & vbTab & "dlgargs[0] = rc.value;" & vbLf &
            vbTab & "}" & vbLf &
            vbTab & "else {" & vbLf &
            vbTab & vbTab & "var nParts = Math.floor((arglen / block) + 1);" & vbLf &
            vbTab & vbTab & "dlgargs[0] = rc.value.substr(0, block);" & vbLf &
            vbTab & vbTab & "for (i = 2; i < nParts; i++) {" & vbLf &
            vbTab & vbTab & vbTab & "dlgargs[i - 1] = rc.value.substr((i - 1) * block, block);" & vbLf &
            vbTab & vbTab & "}" & vbLf &
            vbTab & vbTab & "dlgargs[nParts - 1] = rc.value.substr((nParts - 1) * block);" & vbLf &
            vbTab & "}" & vbLf &
            vbTab & "var left;" & vbLf &
            vbTab & "var top;" & vbLf &
            vbTab & "var height;" & vbLf &
            vbTab & "var width;" & vbLf &
            vbTab & "if (fullScreen) {" & vbLf &
            vbTab & vbTab & "if (Sys.Browser.agent == Sys.Browser.InternetExplorer && Sys.Browser.version == 10) {" & vbLf &
            vbTab & vbTab & vbTab & "height = window.screen.availHeight - 100;" & vbLf &
            vbTab & vbTab & vbTab & "width = window.screen.availWidth - 20;" & vbLf &
            vbTab & vbTab & "}" & vbLf &
            vbTab & vbTab & "else {" & vbLf &
            vbTab & vbTab & vbTab & "height = window.screen.availHeight;" & vbLf &
            vbTab & vbTab & vbTab & "width = window.screen.availWidth;" & vbLf &
            vbTab & vbTab & "}" & vbLf &
            vbTab & vbTab & "top = 0;" & vbLf &
            vbTab & vbTab & "left = 0;" & vbLf &
            vbTab & "}" & vbLf &
            vbTab & "else {" & vbLf &
            vbTab & vbTab & "height = 300;" & vbLf &
            vbTab & vbTab & "width = 500;" & vbLf &
            vbTab & vbTab & "left = window.screenLeft + 400;" & vbLf &
            vbTab & vbTab & "top = window.screenTop + 200;" & vbLf &
            vbTab & "}" & vbLf &
            "" & vbLf &
            "    var callback = function () {" & vbLf &
            vbTab & vbTab & "var newtext = SysDialog.returnValue;" & vbLf &
            vbTab & vbTab & "if (readOnly == 0 && newtext != null) {" & vbLf &
            vbTab & vbTab & vbTab & "rc.value = newtext;" & vbLf &
            vbTab & vbTab & vbTab & "document.getElementById(rc.id).scrollTop = document.getElementById(rc.id).scrollHeight" & vbLf &
            "" & vbLf &
            vbTab & vbTab & vbTab & "var button = SysGetElement(buttonid);" & vbLf &
            vbTab & vbTab & vbTab & "if (button != null) {" & vbLf &
            vbTab & vbTab & vbTab & vbTab & "if (newtext.length > 160) {" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "button.title = newtext.substr(0, 157) + ' ...';" & vbLf &
            vbTab & vbTab & vbTab & vbTab & "}" & vbLf &
            vbTab & vbTab & vbTab & vbTab & "else {" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "button.title = newtext;" & vbLf &
            vbTab & vbTab & vbTab & vbTab & "}" & vbLf &
            vbTab & vbTab & vbTab & vbTab & "if ((arglen > 0 && newtext.length == 0) || (arglen == 0 && newtext.length > 0)) {" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "var i1 = $(SysGetElement(imgMemo));" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "var i2 = $(SysGetElement(imgNoMemo));" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "if (newtext.length == 0) {" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "i1.hide();" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "i2.show();" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "}" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "else {" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "i1.show();" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "    i2.hide();" & vbLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "}" & vbLf &
            vbTab & vbTab & vbTab & vbTab & "}" & vbLf &
            vbTab & vbTab & vbTab & "}" & vbLf &
            "        }" & vbLf &
            vbTab & "}" & vbLf &
            "" & vbLf &
            vbTab & "var popupSize = getDesiredPopupSize();" & vbLf &
            "    SysShowModalPopup('SelvoRioysPopupMemo.aspx?Mode=' + readOnly, dlgargs, popupSize.width, popupSize.height, callback);" & vbLf &
            "}" & vbLf &
            "" & vbLf &
            "function SelvoRioysSetFullscreen(tag) {" & vbLf &
            "    SelvoRioysPopupMemo(tag, null, null, null, true);" & vbLf &
            "}" & vbLf &
            "</script>"
        ' The fixed ID litEasyList names the literal that carries both the style block and the
        ' script. The script's jQuery ready handler waits until the document has loaded, so the
        ' comment box exists before its attributes, buttons and key handlers are changed.
        Dim ltlEasyList As New Web.UI.LiteralControl With {
            .ID = "litEasyList",
            .Text = strScript
        }

        ' The literal is appended to the end of the server form's control collection, so it
        ' renders after the form's existing controls.
        DirectCast(page, System.Web.UI.Page).Form.Controls.Add(ltlEasyList)
    End Sub

    Private Sub AddActionsButton()
        ' RequestID is non-empty only after the bulk-action path of IsEasyListType, so a request
        ' opened directly never gets the Actions button.
        If Not String.IsNullOrWhiteSpace(RequestID) Then
            ' Registered under the key AlreTorList, so a second registration with that key adds
            ' nothing. The query string gives the file a new URL when the number changes.
            DirectCast(page, System.Web.UI.Page).ClientScript.RegisterClientScriptInclude("AlreTorList", "AlreTorList.js?v=9")

            ' The Actions button needs the FreeBoolField_01 checkbox. It is added to the same
            ' parent container, and if the checkbox is missing, no button is created.
            Dim chkSomethingFreeField As CheckBox = TryCast(DirectCast(page, System.Web.UI.Page).FindControl("FreeBoolField_01"), CheckBox)
            If chkSomethingFreeField IsNot Nothing Then
                ' A Nothing value short-circuits to False without calling CBool. So the button
                ' starts disabled unless the checkbox value converts to True.
                Dim chkValue As Object = chkSomethingFreeField.Value IsNot Nothing AndAlso CBool(chkSomethingFreeField.Value)
                ' The request ID goes into the popup URL as it stands, so RequestID 42 gives
                ' AlreTorListActions.aspx?EasyListID=42.
                Dim strUrl As String = String.Format("AlreTorListActions.aspx?EasyListID={0}", RequestID)

                Dim btnActions As New Button With {
                    .ID = "btnAlreTorActions",
                    .Caption = "Actions",
                    .CaptionID = 5794,
                    .Enabled = CBool(chkValue),
                    .OnClick = String.Format("OpenEasyPopUp('{0}', false);", strUrl)
                }

                ' Adding to the checkbox's parent rather than the page places the button beside
                ' the checkbox in the rendered layout.
                chkSomethingFreeField.Parent.Controls.Add(btnActions)
            End If
        End If
    End Sub

    Private Sub AddTotalsButton()
        ' Like the Actions button, this needs the RequestID from the bulk-action path. Unlike it,
        ' this method registers no script include and always leaves the button enabled.
        If Not String.IsNullOrWhiteSpace(RequestID) Then
            ' The Totals button is attached beside the FreeIntField_01 combo box, and a page
            ' without that control gets no Totals button.
            Dim FreeInt1 As ComboBox = TryCast(DirectCast(page, System.Web.UI.Page).FindControl("FreeIntField_01"), ComboBox)
            If FreeInt1 IsNot Nothing Then
                ' Built the same way as the Actions URL, so RequestID 42 opens
                ' AlreTorListTotals.aspx?EasyListID=42 through OpenEasyPopUp.
                Dim strUrl As String = String.Format("AlreTorListTotals.aspx?EasyListID={0}", RequestID)
                Dim btnTotals As New Button With {
                    .ID = "btnAlreTorTotals",
                    .Caption = "Totals",
                    .CaptionID = 5413,
                    .OnClick = String.Format("OpenEasyPopUp('{0}', false);", strUrl)
                }

                FreeInt1.Parent.Controls.Add(btnTotals)
            End If
        End If
    End Sub
End Class
