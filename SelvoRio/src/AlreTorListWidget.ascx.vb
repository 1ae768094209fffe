' Shows a configured list inside a web-part widget through EasyListWorker, but only when a global
' setting is configured with a value of zero or more. On Load it builds the worker from the bound
' list field and registers parameters decoded from a JSON field. It then initializes the list
' definition before the list data. Failures add messages to errNoDataFound. After a successful
' data load it sets a default title when none is configured and injects alignment CSS into phCSS.
Imports SelvoRio.General
Imports GarlaTor.General
Imports Exact.Core
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Controls.WebParts
Imports Exact.Web.UI.Page
Imports System.Web.Script.Serialization
Imports System.Web.UI

Public Class AlreTorListWidget
    Inherits Exact.Web.UI.Controls.WebParts.BaseWebPartControl

    Protected Sub Page_Init() Handles Me.Init
        ' Set during Init, so the widget type is already in place when Page_Load runs.
        WidgetType = BaseWebPartControl.WebPartType.Widget
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' The setting defaults to -1 when absent, which skips all rendering.
        If env.Setting(SettingType.Global, "AlreTorListRequestType", -1) >= 0 Then
            If bfEasyList.Value IsNot Nothing Then
                If IconField.Value IsNot Nothing Then
                    TitleIconImageUrl = "images/" & IconField.Value
                End If

                Dim wrk As New EasyListWorker(env, term, ResultList, errNoDataFound, errLicense, False, False, False, 0, CStr(bfEasyList.Value), True, False, False, Me.ID, False)
                If ParametersJson.Value IsNot Nothing Then
                    Dim jsParameters = New JavaScriptSerializer().Deserialize(Of List(Of EasyListParameter))(CStr(ParametersJson.Value))
                    ' An empty JSON array passes the null check but registers nothing.
                    If jsParameters IsNot Nothing AndAlso jsParameters.Count > 0 Then
                        'First sort JSParameters on ID and then add them in this order
                        For Each jsParameter As EasyListParameter In (From x In jsParameters Order By x.ID)
                            wrk.AddWebpartParam(jsParameter.ID, jsParameter.Value, jsParameter.Source)
                        Next
                    End If
                End If

                ' InitList must succeed before InitListData. On failure, a message appears only
                ' when the worker reports needed SQL parameters.
                If Not wrk.InitList() Then
                    If wrk.NeedSQLParameters Then
                        errNoDataFound.Errors.Add(term.ConstructTerm(20005, "Missing", 26031, ":Parameters"))
                    End If
                Else
                    If wrk.MissingUrlParams.Count > 0 Then
                        ' For missing parameters 1 and 3 this appends ": P1, P3".
                        errNoDataFound.Errors.Add(term.ConstructTerm(20005, "Missing", 26031, ":Parameters", 0, ": P" & String.Join(", P", wrk.MissingUrlParams)))
                    End If

                    ' Any value other than Y or N leaves the worker's own header setting
                    ' unchanged.
                    If ShowColumnHeaders.Value = "Y" Then
                        wrk.ShowColumnHeaders = True
                    ElseIf ShowColumnHeaders.Value = "N" Then
                        wrk.ShowColumnHeaders = False
                    End If

                    If Not wrk.InitListData() Then
                        ' Returning here skips both the title and the CSS steps.
                        Return
                    End If
                    If String.IsNullOrWhiteSpace(CStr(TitleField.Value)) Then
                        If wrk.EasyListRequestInfo.CustomPageTitle <> "" Then
                            Me.Title = wrk.EasyListRequestInfo.CustomPageTitle
                        Else
                            Me.Title = String.Format("Easy Lists: {0} - {1}", Tools.FormatHumanID(CStr(wrk.EasyListRequestInfo.HID)), wrk.EasyListRequestInfo.Description)
                        End If
                    End If
                    Dim CSS As String = wrk.GetCSSAlignment()
                    If Not String.IsNullOrWhiteSpace(CSS) Then
                        phCSS.Controls.Add(New LiteralControl("<style>" & Chr(13) & Chr(10) & CSS & Chr(13) & Chr(10) & "</style>"))
                    End If
                End If
            End If
        End If
    End Sub
End Class
