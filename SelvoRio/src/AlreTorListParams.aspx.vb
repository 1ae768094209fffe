' Shows an input screen for the SQL parameters of an Easy List and passes the entered values on.
' Page_Load reads the request fields and builds an EasyListWorker. It checks that parameters are
' needed and defined, sets the header, and in widget mode preloads values from ParamsJson. It then
' calls InitUI and ReturnValues in that order, because ReturnValues reads the paramScreen that
' InitUI creates. On a confirmed postback the values either go back to the widget as JSON or are
' sent to AlreTorList.aspx as P-numbered query parameters.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq.Enumerable
Imports System.DateTime
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization

Imports Exact.Web.UI
Imports Exact.Web.UI.Controls

Imports Exact.Data
Imports Exact.Common
Imports Exact.Core
Imports SelvoRio.General

Partial Class AlreTorListParams
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Built anew on every request in Page_Load, then read by InitUI and ReturnValues.
    ''' </summary>
    Private elWorker As EasyListWorker

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = UserLicenseType.Consultant
        IgnoreCallStack = True
    End Sub

    ''' <summary>
    ''' Stays Nothing unless this is the first request in widget mode and ParamsJson is present.
    ''' After a parse error it becomes an empty list. It is handed to GenerateUI as the prefill.
    ''' </summary>
    Dim CurrentJSONParameters As System.Collections.Generic.List(Of EasyListParameter) = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A value with a dot after its first character goes through Tools.ParseHumanID, and any
        ' other value through env.ParseNumber. A negative result is then clamped to 0.
        Dim iHID As Integer = 0
        If Not HID.Value Is Nothing Then
            If HID.Value.ToString().IndexOf(".") > 0 Then
                iHID = Tools.ParseHumanID(CStr(HID.Value))
            Else
                iHID = env.ParseNumber(CStr(HID.Value))
            End If
        End If

        If iHID < 0 Then iHID = 0

        elWorker = New EasyListWorker(env, term, Nothing, Nothing, errLicense, False, False, IsPostBack, iHID, CStr(Tools.ValidateGuid(CStr(ID.Value))), False, IsModal.Value = 1, False, "", False)

        ' A list that neither initialises nor needs SQL parameters has nothing to ask for. A modal
        ' page shows an error and stops, and any other page gets AccessDenied.
        If elWorker.InitList = False AndAlso elWorker.NeedSQLParameters = False Then
            If MyBase.IsModal Then
                errLicense.Errors.Add("This EasyList doesn't need parameters.")
                Exit Sub
            End If

            AccessDenied()
        End If

        ' Title order: an explicit Title field first, then a non-blank CustomPageTitle, then the
        ' list Description.
        Dim sTitle As String
        If Not Title.Value Is Nothing Then
            sTitle = CStr(Title.Value)
        ElseIf Not String.IsNullOrWhiteSpace(elWorker.EasyListRequestInfo.CustomPageTitle) Then
            sTitle = elWorker.EasyListRequestInfo.CustomPageTitle
        Else
            sTitle = elWorker.EasyListRequestInfo.Description
        End If

        hdr.Caption = term.ConstructTerm(0, "Easy List", 26031, "-Parameters", 0, ":" & sTitle)

        ' In widget mode the button reads "Use" and the values are returned as JSON instead of by
        ' redirect. ParamsJson is only parsed on the first request, so postbacks keep the values
        ' the user entered.
        If Me.InWidget.Value = 1 Then
            btnShow.Caption = "Use"
            btnShow.CaptionID = 11227
            btnShow.CaptionSuffix = ":Parameters"
            btnShow.CaptionSuffixID = 26031

            If Not Page.IsPostBack AndAlso Not ParamsJson.Value Is Nothing Then
                Try
                    Dim ser As New JavaScriptSerializer()
                    CurrentJSONParameters = New System.Collections.Generic.List(Of EasyListParameter)
                    CurrentJSONParameters = ser.Deserialize(Of List(Of EasyListParameter))(CStr(ParamsJson.Value))
                Catch ex As Exception
                    Dim message As String = "Error parsing Jsonparameters: " & ex.Message
                    env.LogError(System.Web.HttpContext.Current, message)
                    CurrentJSONParameters = New System.Collections.Generic.List(Of EasyListParameter)
                End Try
            End If
        End If

        ' Leaving here skips InitUI and ReturnValues, so nothing can be submitted without
        ' parameter definitions.
        If Not elWorker.HasParametersDefined Then
            Me.btnShow.Visible = False
            ErrorMsg.Errors.Add("De SQL Query bevat parameters. Deze zijn niet meegegeven in de URL en ook niet gedefinieerd in de Easy List definitie.")
            Exit Sub
        End If

        InitUI()

        ReturnValues()
    End Sub

    Private paramScreen As ParameterScreenHelper

    ''' <summary>
    ''' ParamAction is read and reset to 0 straight away, so one submit triggers one return. The
    ''' same postback will not repeat it later.
    ''' </summary>
    Private Sub ReturnValues()
        Dim ok As Boolean = ParamAction.Value = 1
        ParamAction.Value = 0

        ' Values are only returned on a postback with parameter info present and no errors from
        ' the earlier steps.
        If ok AndAlso Page.IsPostBack AndAlso (Not CType(elWorker.EasyListRequestInfo.Parameters_Info, System.Collections.IList) Is Nothing) AndAlso ErrorMsg.Errors.Count = 0 Then

            If Me.InWidget.Value = 1 Then
                Try
                    Dim Parameters As New System.Collections.Generic.List(Of EasyListParameter)

                    ' Separators are skipped and parameters are sorted by ParamNumber. A value is
                    ' only filled in when its source is 1; for any other source it stays Nothing.
                    For Each p In elWorker.EasyListRequestInfo.Parameters_Info.Where(Function(x) x.ParamType <> ParameterInfo.ParamTypes.Seperator).OrderBy(Function(y) y.ParamNumber)
                        Dim iSource As Integer = paramScreen.ParameterSource(p.ParamNumber)
                        Dim sValue As String = Nothing
                        If iSource = 1 Then sValue = p.CurrentValueFormatted()
                        Parameters.Add(New EasyListParameter() With {.ID = p.ParamNumber, .Value = sValue, .Source = iSource})
                    Next

                    Dim serializer As New JavaScriptSerializer()
                    Me.ParamsJson.Value = serializer.Serialize(Parameters)

                    ' The popup closes only after ParamsJson holds the serialized list. A
                    ' serialization error goes to errLicense instead.
                    AppendStartUpScript("CloseParamsPopup();")

                Catch ex As Exception
                    errLicense.Errors.Add("Error converting entered values to Json string: " & ex.Message)
                End Try
            Else

                'stuur door
                Dim sQueryStringSeperator As String = "?"

                ' Each page field is forwarded only when it is not Nothing. IsModal is added only
                ' when it is greater than 0.
                Dim sURL As String = "AlreTorList.aspx"
                AddUrlParam(sURL, "ID", ID.Value, sQueryStringSeperator)
                AddUrlParam(sURL, "HID", HID.Value, sQueryStringSeperator)
                AddUrlParam(sURL, "Title", Title.Value, sQueryStringSeperator)
                AddUrlParam(sURL, "noheader", noheader.Value, sQueryStringSeperator)
                AddUrlParam(sURL, "js", js.Value, sQueryStringSeperator)
                AddUrlParam(sURL, "inscript", inscript.Value, sQueryStringSeperator)
                AddUrlParam(sURL, "jquery", jquery.Value, sQueryStringSeperator)
                If IsModal.Value > 0 Then
                    AddUrlParam(sURL, "IsModal", IsModal.Value, sQueryStringSeperator)
                End If

                ' AllowEmptyValue is True here, so a parameter with no value still appears, e.g.
                ' "P3=". This keeps every defined parameter in the URL.
                For Each p In elWorker.EasyListRequestInfo.Parameters_Info.Where(Function(x) x.ParamType <> ParameterInfo.ParamTypes.Seperator).OrderBy(Function(y) y.ParamNumber)
                    AddUrlParam(sURL, String.Format("P{0}", p.ParamNumber), p.CurrentValueFormatted(), sQueryStringSeperator, True)
                Next

                RedirectClient(sURL, True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Null values are skipped unless AllowEmptyValue is set. The first pair added gets "?", later
    ''' ones "&amp;", e.g. "AlreTorList.aspx?ID=x&amp;HID=y".
    ''' </summary>
    Private Sub AddUrlParam(ByRef url As String, ByVal key As String, ByVal value As String, ByRef QueryStringSeperator As String, Optional AllowEmptyValue As Boolean = False)
        If Not AllowEmptyValue AndAlso value Is Nothing Then Exit Sub

        ' The separator is ByRef, so the caller's variable becomes "&" after the first pair. Every
        ' later call building the same URL then uses it.
        url = url & QueryStringSeperator
        QueryStringSeperator = "&"

        If value Is Nothing Then
            url = url & String.Format("{0}=", key)
        Else
            url = url & String.Format("{0}={1}", key, Server.UrlEncode(value))
        End If

    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included, so the helper can rebuild the controls before
    ''' ReturnValues reads their sources.
    ''' </summary>
    Private Sub InitUI()

        paramScreen = New ParameterScreenHelper(env, conn, elWorker, cr, ErrorMsg)
        paramScreen.GenerateUI(CurrentJSONParameters, IsPostBack, Me.InWidget.Value = 1)
    End Sub
End Class
