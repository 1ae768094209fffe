' Adds a section to a page after it initializes: a header row and two label-and-checkbox rows
' appended to a table on the "TabMore" tab page. AfterInit first stores the value of the
' "DocTypeID" input field and builds the section only when that field is found. The section is
' placed in the table found on the tab, and nothing is added when the tab or a table is missing.
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI

Public Class DocTypeMaintExtension
    Inherits ApplicationExtensionBase

    Private _CurrentEntity As Object

    Public Overrides Sub AfterInit()
        MyBase.AfterInit()

        ' The section depends only on the DocTypeID control being present; its value is not
        ' checked, so an empty value still gets the section.
        If FindCurrentEntity() Then
            'customization here    
            AddCustomSection()

        End If

    End Sub

    Private Function FindCurrentEntity() As Boolean
        ' TryCast returns Nothing both when the control is absent and when it is not an
        ' InputField, so either case makes this return False.
        Dim ID As InputField = TryCast(page.FindControl("DocTypeID"), InputField)

        If ID Is Nothing Then
            Return False
        End If

        _CurrentEntity = ID.Value

        Return True

    End Function

    Private ReadOnly Property CurrentEntity()
        Get
            Return _CurrentEntity
        End Get
    End Property



    Private Sub AddCustomSection()
        Dim lit As New Literal
        Dim litDocHTML As New Literal
        Dim chkContainsWMTemplates As New CheckBox
        Dim litContainsBaseWMTemplates As New Literal
        Dim chkContainsBaseWMTemplates As New CheckBox

        Dim tabMore As TabPage = CType(page.FindControl("TabMore"), TabPage)

        If tabMore Is Nothing Then Return

        ' SingleOrDefault gives the one HtmlTable directly under the tab that has an ID, or
        ' Nothing when there is none, and throws if two or more such tables exist.
        Dim htmlTable As HtmlTable =
             (From x In tabMore.Controls.OfType(Of HtmlTable)()
              Where x.ID IsNot Nothing).SingleOrDefault()

        ' Used only when no direct child table matched; looks up "Table4" by ID through the tab's
        ' FindControl.
        If htmlTable Is Nothing Then htmlTable = CType(tabMore.FindControl("Table4"), HtmlTable)
        If htmlTable Is Nothing Then Return

        Dim sectionRow As New HtmlTableRow
        sectionRow.Attributes.Add("class", "SectionHeader")

        Dim separatorCell As New HtmlTableCell("th")
        ' The header spans six columns, while each row below has just two cells, a 20% label and a
        ' 30% field.
        separatorCell.ColSpan = 6
        lit.ID = "litRalnoNo"
        lit.Caption = "Easy WordMerge"
        lit.CaptionID = 421000
        separatorCell.Controls.Add(lit)
        sectionRow.Cells.Add(separatorCell)

        htmlTable.Rows.Add(sectionRow)

        'Contains WordMerge templates'

        Dim separatorCell2 As HtmlTableRow

        separatorCell2 = New HtmlTableRow
        ' A fresh cell is created before each use because the previous instance has already been
        ' added to a row.
        separatorCell = New HtmlTableCell
        separatorCell.Attributes.Add("class", "Label")
        separatorCell.Attributes.Add("width", "20%")

        litDocHTML.Caption = "Contains WordMerge templates"
        litDocHTML.CaptionID = 421096
        separatorCell.Controls.Add(litDocHTML)
        separatorCell2.Cells.Add(separatorCell)

        separatorCell = New HtmlTableCell
        separatorCell.Attributes.Add("class", "Field")
        separatorCell.Attributes.Add("width", "30%")

        chkContainsWMTemplates.ID = "RalnoNoContainsTemplates"
        chkContainsWMTemplates.DataSource = "bc"
        ' With AutoPostBack off, ticking the box does not submit the page by itself.
        chkContainsWMTemplates.AutoPostBack = False
        separatorCell.Controls.Add(chkContainsWMTemplates)
        separatorCell2.Cells.Add(separatorCell)
        htmlTable.Rows.Add(separatorCell2)

        'Contains WordMerge Base templates'

        separatorCell2 = New HtmlTableRow
        separatorCell = New HtmlTableCell
        separatorCell.Attributes.Add("class", "Label")
        separatorCell.Attributes.Add("width", "20%")

        litContainsBaseWMTemplates.Caption = "Contains WordMerge base templates"
        litContainsBaseWMTemplates.CaptionID = 421291
        separatorCell.Controls.Add(litContainsBaseWMTemplates)
        separatorCell2.Cells.Add(separatorCell)

        separatorCell = New HtmlTableCell
        separatorCell.Attributes.Add("class", "Field")
        separatorCell.Attributes.Add("width", "30%")

        chkContainsBaseWMTemplates.ID = "RalnoNoContainsBaseTemplates"
        chkContainsBaseWMTemplates.DataSource = "bc"
        chkContainsBaseWMTemplates.AutoPostBack = False
        separatorCell.Controls.Add(chkContainsBaseWMTemplates)
        separatorCell2.Cells.Add(separatorCell)
        htmlTable.Rows.Add(separatorCell2)


        ' Only a table without a parent is attached to the tab; a table found on the tab already
        ' has one, so its new rows show in place.
        If htmlTable.Parent Is Nothing Then tabMore.Controls.Add(htmlTable)
    End Sub

End Class
