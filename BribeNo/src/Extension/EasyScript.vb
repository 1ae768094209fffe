Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Linq
Imports Exact.Core
Imports Exact.Data

Namespace Extension

    ''' <summary>
    ''' Renders an EasyScript section into a place holder of a host page, as its type says: a script
    ''' (J) or a widget (W) is its script as written, a section (S) is its script under its caption,
    ''' and a tab (T) shows its enabled subsections in their display order, under its caption when
    ''' ShowCaption is set. A disabled or unknown section renders nothing.
    ''' </summary>
    Public Class EasyScript
        Private ReadOnly page As Page
        Private ReadOnly conn As EDLConnection
        Private ReadOnly env As Environment

        Private Enum Fields
            ID
            SectionType
            Caption
            CaptionID
            CaptionXML
            Script
            ShowCaption
        End Enum

        Private Const SELECT_SECTION As String = "select ID, SectionType, Caption, CaptionID, CaptionXML, Script, ShowCaption from BribeNoSections where Enabled = 1"

        Public Sub New(page As Page, conn As EDLConnection, env As Environment)
            Me.page = page
            Me.conn = conn
            Me.env = env
        End Sub

        Public Sub Handler(scriptID As String, target As PlaceHolder)
            If String.IsNullOrWhiteSpace(scriptID) Then Return
            Dim section = conn.QueryUnsecure(SELECT_SECTION & " and ID = @P1", scriptID, EDLQueryOptions.Row)
            If section Is Nothing Then Return

            Select Case CStr(section(Fields.SectionType))
                Case "T"
                    Dim tab As New Exact.Web.UI.Controls.CardSection With {.ID = "esTab" & target.Controls.Count}
                    If section(Fields.ShowCaption) Then tab.Caption = GetCaption(section)
                    target.Controls.Add(tab)
                    Dim subsections = conn.QueryUnsecure(SELECT_SECTION & " and ParentSectionID = @P1 order by DisplayOrder, Caption", section(Fields.ID), EDLQueryOptions.Rows)
                    If subsections Is Nothing Then Return
                    For i As Integer = 0 To UBound(subsections)
                        Dim subsection(6) As Object
                        For f As Integer = 0 To 6
                            subsection(f) = subsections(i, f)
                        Next
                        AddSection(subsection, tab)
                    Next
                Case "S"
                    AddSection(section, target)
                Case Else
                    target.Controls.Add(New LiteralControl(CStr(section(Fields.Script))))
            End Select
        End Sub

        Private Sub AddSection(section As Object, target As Control)
            Dim cs As New Exact.Web.UI.Controls.CardSection With {.ID = "esSection" & target.Controls.Count, .Caption = GetCaption(section)}
            cs.Controls.Add(New LiteralControl(CStr(section(Fields.Script))))
            target.Controls.Add(cs)
        End Sub

        ''' <summary>The caption in the user's language from CaptionXML (see BribeNoSectionTitle), else the caption's term.</summary>
        Private Function GetCaption(section As Object) As String
            If Not String.IsNullOrWhiteSpace(section(Fields.CaptionXML)) Then
                Dim lang = XElement.Parse(section(Fields.CaptionXML)).Elements("lang").FirstOrDefault(Function(x) CStr(x.Attribute("code")) = env.Term.Language)
                If lang IsNot Nothing AndAlso lang.Value <> "" Then Return lang.Value
            End If
            Return env.Term.String(section(Fields.CaptionID), section(Fields.Caption))
        End Function
    End Class

End Namespace
