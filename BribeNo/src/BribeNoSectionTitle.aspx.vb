Imports System.Web.UI.WebControls
Imports System.Xml.Linq
Imports Exact.Repository
Imports Exact.Web.UI.Controls

''' <summary>
''' The caption of a section in each of the host's languages, opened from the section card
''' (?SectionID=). It is kept in the section's CaptionXML as &lt;langs&gt;&lt;lang code="EN"&gt;...&lt;/lang&gt;&lt;/langs&gt;;
''' with no caption in any language, CaptionXML is cleared.
''' </summary>
Public Class BribeNoSectionTitle
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents hdr As Header
    Protected WithEvents errMsg As BCErrorMessages
    Protected WithEvents phLanguages As PlaceHolder
    Protected WithEvents SaveTitles As InputField

    Private section As BusinessComponent
    Private ReadOnly fields As New Dictionary(Of String, InputField)

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        AppSecurityLevel = 10
        section = New BusinessComponent(env, "BribeNoSections")
        ' Only administrators get past this, and only when Edit opens the section named by the
        ' SectionID query value; otherwise AccessDenied runs.
        If Not env.IsAdmin OrElse Not section.Edit(Request.QueryString("SectionID")) Then AccessDenied()
        hdr.Caption = "Easy Script - " & term.String(0, "Title") & ": " & section.Prop("Caption").Value

        Dim captions As New Dictionary(Of String, String)
        ' Stored captions become a map from language code to text; when a code repeats, the last
        ' lang element's text wins.
        If Not String.IsNullOrWhiteSpace(section.Prop("CaptionXML").Value) Then
            For Each lang In XElement.Parse(section.Prop("CaptionXML").Value).Elements("lang")
                captions(CStr(lang.Attribute("code"))) = lang.Value
            Next
        End If
        ' The inputs are rebuilt on every request, postbacks included, so they exist when posted
        ' values are read; stored text is filled in only on the first request, so edits are not
        ' overwritten.
        For Each language In term.Languages
            Dim cf As New CardField With {.ID = "cf" & language.Code, .Caption = language.Description}
            Dim field As New InputField With {.ID = "Caption" & language.Code}
            cf.Controls.Add(field)
            phLanguages.Controls.Add(cf)
            If Not IsPostBack AndAlso captions.ContainsKey(language.Code) Then field.Value = captions(language.Code)
            fields(language.Code) = field
        Next
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Saving runs only on a postback whose SaveTitles value is "1"; the value is then cleared
        ' so a later postback does not save again.
        If Not IsPostBack OrElse SaveTitles.Value <> "1" Then Return
        SaveTitles.Value = Nothing

        Dim langs As New XElement("langs")
        ' Blank inputs are skipped: EN "Hello" and NL "  " give <langs><lang
        ' code="EN">Hello</lang></langs>.
        For Each kv In fields.Where(Function(f) Not String.IsNullOrWhiteSpace(f.Value.Value))
            langs.Add(New XElement("lang", New XAttribute("code", kv.Key), CStr(kv.Value.Value).Trim()))
        Next
        section.Prop("CaptionXML").Value = If(langs.HasElements, langs.ToString(SaveOptions.DisableFormatting), Nothing)
        ' On success the modal popup closes; on failure the component's errors are shown and the
        ' popup stays open.
        If section.Update() Then
            AppendStartUpScript("SysCloseModalPopup();")
        Else
            errMsg.Errors.AddRange(section.Errors)
        End If
    End Sub
End Class
