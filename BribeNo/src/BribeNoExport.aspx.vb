' Admin page that lists section definitions with filters and sorting, and exports chosen
' definitions as a downloadable XML file. Page_Load fills the page and category filter dropdowns,
' shows any license message, then calls HandleExport, which acts only when a single ExportID is
' posted or DoExport is 1 on postback. The list control calls List_OnQuery, which runs the
' filtered query built in GetData, then List_OnGetData, which renders rows by the Fields column
' positions. Export reloads full rows in GetDefinitionsToExport by the ExportFields positions,
' serializes them in CreateXML and streams them in SendXmlToBrowser.
Imports Exact.Data
Imports Exact.Web.UI.Controls
Imports System.IO
Imports System.Xml.Serialization
Imports BribeNo.General
Imports GarlaTor.General
Imports System.Web.UI

Partial Class BribeNoExport
    Inherits Exact.Web.UI.Page.Base

#Region "Declarations and Constants"
    ''' <summary>
    ''' Target page of every caption link in the list; each row links there with BCAction=1 and that
    ''' row's ID.
    ''' </summary>
    Private Const PAGE_MAINT As String = "BribeNoSection.aspx"
#End Region

#Region "Event handling"


    ''' <summary>
    ''' Runs before Load and sets the base page's browser support, required license type and
    ''' security level.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.Basic
        AppSecurityLevel = 10
    End Sub


    ''' <summary>
    ''' Handles the Load event of the Page control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Checked first, so AccessDenied is called for non-admin users before filters are loaded
        ' or any export is attempted.
        If Not env.IsAdmin Then
            AccessDenied()
        End If

        Try
            ' Fills the page and category dropdowns whose selected values GetData later turns into
            ' where clauses.
            BribeNo.General.UIHelpers.LoadSupportedPages(env, FilterPage)
            GarlaTor.General.UIHelpers.LoadCategoriesIntoDropDown(env, FilterCategory)

            BribeNo.General.UIHelpers.ShowLicenseMessage(env, errmsg)

            ' Export runs after the filter controls are filled; when a file is sent,
            ' SendXmlToBrowser ends the response.
            HandleExport()
        Catch ex As Exception
            ' Any failure is shown as an alert, and the export button, filter area and data area
            ' are hidden so the page cannot be used half-loaded.
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Alert
            errmsg.Errors.Add(ex.Message)

            btnExport.Visible = False
            crFilter.Visible = False
            crData.Visible = False
        End Try

        'Reset DoExport to prevent unwanted export after pagination
        DoExport.Value = 0
    End Sub

#End Region

#Region "Functions and subroutines"

#Region "Filters and data collection"
    ''' <summary>
    ''' Builds one query over pages, sections, section type descriptions and parent sections, adds a
    ''' where clause only for each filter that has a value, and sorts by the list's chosen column.
    ''' </summary>
    Private Function GetData() As Object

        Dim query As New QueryBuilder(conn)
        With query
            .AppendSelect("s.ID" &
                            ", s.Caption" &
                            ", s.CaptionID" &
                            ", p.Caption" &
                            ", p.CaptionID" &
                            ", p.CaptionSuffix" &
                            ", p.CaptionSuffixID" &
                            ", p.IsMaintScreen" &
                            ", s.Enabled" &
                            ", s.Description" &
                            ", s.syscreated" &
                            ", s.sysmodified" &
                            ", s.SectionType" &
                            ", dd.Description" &
                            ", dd.TermID" &
                            ", parent.ID" &
                            ", parent.Caption" &
                            ", parent.CaptionID" &
                            ", p.PageType")
            .AppendFrom("BribeNoSupportedPages p")
            .AppendFrom(JoinType.Join, "BribeNoSections s", "s.PageID = p.ID")
            ' Inner join, so a section whose SectionType has no matching description row for
            ' BribeNoSections.SectionType is left out of the list.
            .AppendFrom(JoinType.Join, "DDtests dd", "dd.TableName = 'BribeNoSections' and dd.FieldName = 'SectionType' and dd.DatabaseChar = s.SectionType")
            ' Left join, so a section with no ParentSectionID is still listed, with empty parent
            ' columns.
            .AppendFrom(JoinType.Left, "BribeNoSections parent", "parent.ID = s.ParentSectionID")

            If FilterEnabled.Value IsNot Nothing Then
                .AppendWhere("s.Enabled", FilterEnabled.Value)
            End If
            If FilterTitle.Value IsNot Nothing Then
                ' The operator dropdown holds the numeric value of an Operators member, which is
                ' converted here before it is applied to the caption.
                Dim operatorSelected As Operators = CInt(FilterTitleOperator.Value)
                .AppendWhere("s.Caption", operatorSelected, FilterTitle.Value)
            End If
            If FilterModified.Value IsNot Nothing Then
                ' The modified filter is a range, so its from and to bounds are passed rather than
                ' its single Value.
                .AppendWhere("s.Sysmodified", FilterModified.ValueFrom, FilterModified.ValueTo)
            End If
            If FilterSectionType.Value IsNot Nothing Then
                .AppendWhere("s.SectionType", FilterSectionType.Value)
            End If
            If FilterTabPage.Value IsNot Nothing Then
                .AppendWhere("s.ParentSectionID", FilterTabPage.Value)
            End If
            If FilterPage.Value IsNot Nothing Then
                .AppendWhere("s.PageID", FilterPage.Value)
            End If
            If FilterCategory.Value IsNot Nothing Then
                .AppendWhere("s.CategoryID", FilterCategory.Value)
            End If

            ' Unknown or empty sort columns fall back to the modified date, in the direction the
            ' list reports.
            Select Case List.SortColumn
                Case "colCaption"
                    .AppendOrderBy("s.Caption", List.SortDescending)
                Case "colDescription"
                    .AppendOrderBy("s.Description", List.SortDescending)
                Case "colPage"
                    .AppendOrderBy("p.Caption", List.SortDescending)
                Case "colPageType"
                    .AppendOrderBy("p.PageType", List.SortDescending)
                Case "colEnabled"
                    .AppendOrderBy("s.Enabled", List.SortDescending)
                Case "colCreated"
                    .AppendOrderBy("s.Syscreated", List.SortDescending)
                Case Else
                    .AppendOrderBy("s.Sysmodified", List.SortDescending)
            End Select

        End With

        ' Columns come back in select order, which is what the Fields enum indexes; e.g.
        ' p.PageType is the 19th column, Fields.PageType = 18.
        Return conn.Query(query)

    End Function

    Protected Sub List_OnQuery(sender As Object, e As EventArgs)
        With List
            .Data = GetData()
            ' With zero rows a "No data found." message is shown and the list is hidden instead of
            ' rendering an empty grid.
            If .Rows = 0 Then
                errNoDataFound.Errors.Add(term.String(6450, "No data found."))
                .Visible = False
            End If
        End With
    End Sub

    Protected Sub List_OnGetData(sender As Object, e As EventArgs)
        Dim row As Integer = 0
        With List
            ' Cells are written in a fixed order, one per list column, so adding, removing or
            ' moving a cell shifts every later column.
            For row = 0 To List.Rows - 1
                .RowStart(row)

                'create URL to show record
                Dim url As New Exact.Core.UrlCreator(env)
                url.Ref = PAGE_MAINT
                url.Add("BCAction", 1)
                url.Add("ID", List.Data(row, Fields.ID))

                'Setting the Checkbox
                cCheck.RowCellCheck(.Data(row, Fields.ID))

                ' The caption is resolved through its term ID with the stored caption as fallback
                ' and linked to PAGE_MAINT.
                .RowCellRef(term.String(CInt(.Data(row, Fields.CaptionID)), CStr(.Data(row, Fields.Caption))), url.ToString)
                .RowCell(.Data(row, Fields.Description), "", True)
                .RowCellTerm(.Data(row, Fields.SectionDescriptionTermID), .Data(row, Fields.SectionDescription), Nothing)
                .RowCellTerm(.Data(row, Fields.ParentCaptionID), .Data(row, Fields.ParentCaption), Nothing)
                .RowCellTerm(.Data(row, Fields.PageCaptionID), .Data(row, Fields.PageCaption), Nothing)

                ' Single-letter page type codes map to translated labels; any other code still
                ' writes an empty cell so later columns stay aligned.
                If .Data(row, Fields.PageType) = "E" Then
                    .RowCell(term.String(25319, "Edit"), "", True)
                ElseIf .Data(row, Fields.PageType) = "V" Then
                    .RowCell(term.String(855, "View"), "", True)
                ElseIf .Data(row, Fields.PageType) = "S" Then
                    .RowCell(term.String(8788, "Search"), "", True)
                ElseIf .Data(row, Fields.PageType) = "W" Then
                    .RowCell(term.String(42194, "Workspace"), "", True)
                Else
                    .RowCell("", "", True)
                End If


                ' Enabled is shown as a centered checkmark rather than as text.
                .RowCellCheck(.Data(row, Fields.Enabled), Checkmark.Standard, "align=""center""")
                .RowCellDate(.Data(row, Fields.Created))
                .RowCellDate(.Data(row, Fields.Modified))
                .RowEnd()
            Next
        End With
    End Sub

#End Region

#Region "Export"

    Private Sub HandleExport()
        ' ExportID exports one definition from any request; a bulk export of the checked rows
        ' needs a postback with DoExport set to 1.
        If ExportID.Value IsNot Nothing OrElse (IsPostBack AndAlso DoExport.Value = 1) Then
            'Gather list of Definitions to export
            Dim defs As List(Of EasySection) = GetDefinitionsToExport()

            ' A null result and an empty list are treated alike: nothing was selected, so an alert
            ' is shown and no file is sent.
            If defs Is Nothing OrElse defs.Count = 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Alert
                errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
                Return
            End If

            'Create xml
            Dim xml As String = CreateXML(defs)

            'Determine filename
            Dim filename As String
            ' With the default texts and a definition described as "Header", a single export is
            ' named "EasyScript - Export (Header).xml"; a bulk export has no description part.
            If ExportID.Value IsNot Nothing Then
                filename = $"{term.String(0, "EasyScript")} - {term.String(17083, "Export")} ({defs.Item(0).Description}).xml"
            Else
                filename = term.String(0, "EasyScript") & " - " & term.String(17083, "Export") & ".xml"
            End If

            ' The description comes from user data, so characters not allowed in file names are
            ' replaced before the name goes into the header.
            filename = BribeNo.General.Settings.ReplaceIllegalFileNameChars(filename)

            'Send xml to browser
            ExportID.Value = Nothing
            SendXmlToBrowser(xml, filename)
        End If
    End Sub


    Private Function GetDefinitionsToExport() As List(Of EasySection)

        Dim def As EasySection
        Dim retVal As New List(Of EasySection)

        'Getting the list with ID's for export
        '=====================================
        Dim idList As New List(Of Object)
        'getting a single ID for export
        If ExportID.Value IsNot Nothing Then
            ' A single ExportID takes precedence, so checked rows are ignored when it is set.
            idList.Add(ExportID.Value)
        Else
            If cCheck.Value IsNot Nothing Then
                For Each id As Object In cCheck.Value
                    idList.Add(id)
                Next
            End If
        End If

        Dim query As New QueryBuilder(conn)
        With query
            .Select =
                "s.ID, s.Caption, s.CaptionID, s.PageID, s.Script, s.Enabled, s.Description, s.RoleIDs" &
                ", s.Criteria, s.CaptionXML, s.SectionType, s.ParentSectionID, s.DisplayOrder, s.FullRow" &
                ", s.IsSqlCriteria, s.Connection, s.CategoryID, cat.Description"
            .From = "BribeNoSections s"
            .AppendFrom(JoinType.Left, "GarlaTorCategories cat", "cat.ID = s.CategoryID")
            ' Only the collected IDs are loaded, with every column needed to rebuild an
            ' EasySection.
            .AppendWhere("s.ID", Operators.IsInList_Like, idList.ToArray)
        End With
        Dim data = conn.Query(query)

        'Did we find something?
        If data Is Nothing Then
            ' A null query result means nothing matched, which HandleExport reports as an empty
            ' selection.
            Return Nothing
        End If

        'Put results in basket
        '=====================
        For row As Integer = 0 To UBound(data, 1)
            def = New EasySection
            With def
                ' IDs are parsed into Guids through their string form, so each row's ID, PageID
                ' and any ParentID or CategoryID must hold a valid Guid string.
                .ID = New Guid(data(row, ExportFields.ID).ToString)
                .Caption = CStr(data(row, ExportFields.Caption))
                .CaptionID = CInt(data(row, ExportFields.CaptionID))
                .Description = CStr(data(row, ExportFields.Description))
                .PageID = New Guid(data(row, ExportFields.PageID).ToString)
                .Script = CStr(data(row, ExportFields.Script))
                ' Numeric flags become Booleans by comparing with zero, e.g. 1 gives True and 0
                ' gives False; FullRow and IsSqlCriteria follow the same rule.
                .Enabled = data(row, ExportFields.Enabled) <> 0
                If data(row, ExportFields.RoleID) IsNot Nothing Then .RoleID = CStr(data(row, ExportFields.RoleID))
                .Criteria = CStr(data(row, ExportFields.Criteria))
                .CaptionXML = CStr(data(row, ExportFields.CaptionXML))
                .SectionType = CStr(data(row, ExportFields.SectionType))
                ' A missing parent is stored as Guid.Empty rather than left unset.
                If data(row, ExportFields.ParentID) Is Nothing Then
                    .ParentSectionID = Guid.Empty
                Else
                    .ParentSectionID = New Guid(data(row, ExportFields.ParentID).ToString)
                End If
                .DisplayOrder = CInt(data(row, ExportFields.DisplayOrder))
                .FullRow = data(row, ExportFields.FullRow) <> 0
                .IsSqlCriteria = data(row, ExportFields.IsSqlCriteria) <> 0
                .Connection = CStr(data(row, ExportFields.Connection))
                ' Category ID and description are set only when the section has a category;
                ' otherwise both keep their defaults.
                If data(row, ExportFields.CategoryID) IsNot Nothing Then
                    .CategoryID = New Guid(data(row, ExportFields.CategoryID).ToString)
                    .CategoryDescription = CStr(data(row, ExportFields.CategoryDescription))
                End If
            End With
            retVal.Add(def)
        Next

        Return retVal

    End Function

    ''' <summary>
    ''' Serializes the whole list with an XmlSerializer built for its runtime type and returns the
    ''' text; the list itself is not changed.
    ''' </summary>
    Private Function CreateXML(ByRef Definitions As List(Of EasySection)) As String

        'We do not create an XML file, but a simple string containing XML

        Dim sw As New GarlaTor.General.Serializers.Utf8StringWriter()

        'Use XMLSerializer to serialize to a stream, in this case StringWriter is used
        Dim x As New XmlSerializer(Definitions.GetType)
        x.Serialize(sw, Definitions)
        'Create XML string
        Dim xml = sw.ToString()
        sw.Close() ' dispose SW 

        Return xml

    End Function

    ''' <summary>
    ''' Clears any buffered page output and headers so only the XML is sent, marks it as already
    ''' expired so it is not cached, asks the browser to save it under the given name, and ends the
    ''' response so no page markup follows.
    ''' </summary>
    Private Sub SendXmlToBrowser(xml As String, filename As String)
        Response.Clear()
        Response.ClearHeaders()
        Response.Expires = -1
        Response.ContentType = "application/xml; charset=""utf-8"""
        Response.AddHeader("Content-Disposition", "attachment;filename=""" & filename & """")
        Response.Write(xml)
        Response.End()
    End Sub
#End Region

#End Region

#Region "Enum"
    ''' <summary>
    ''' Column positions of the GetDefinitionsToExport select list, in the same order; e.g.
    ''' CategoryDescription = 17 is cat.Description, the 18th column.
    ''' </summary>
    Private Enum ExportFields
        ID = 0
        Caption = 1
        CaptionID = 2
        PageID = 3
        Script = 4
        Enabled = 5
        Description = 6
        RoleID = 7
        Criteria = 8
        CaptionXML = 9
        SectionType = 10
        ParentID = 11
        DisplayOrder = 12
        FullRow = 13
        IsSqlCriteria = 14
        Connection = 15
        CategoryID = 16
        CategoryDescription = 17
    End Enum

    ''' <summary>
    ''' Column positions of the GetData select list, in the same order; changing that select list
    ''' means renumbering these members.
    ''' </summary>
    Private Enum Fields
        ID = 0
        Caption = 1
        CaptionID = 2
        PageCaption = 3
        PageCaptionID = 4
        PageCaptionSuffix = 5
        PageCaptionSuffixID = 6
        IsMaint = 7
        Enabled = 8
        Description = 9
        Created = 10
        Modified = 11
        SectionType = 12
        SectionDescription = 13
        SectionDescriptionTermID = 14
        ParentID = 15
        ParentCaption = 16
        ParentCaptionID = 17
        PageType = 18
    End Enum
#End Region
End Class
