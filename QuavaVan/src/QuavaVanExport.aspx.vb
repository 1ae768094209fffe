' An administrator page that lists verification definitions in a filterable, sortable grid and
' downloads the checked ones as an XML file. Page_Load fills the lookup fields (pages, categories
' and the caption dictionaries), then calls HandleExport. The grid events List_OnQuery and
' List_OnGetData, and the export path, all go through GetData, which turns the filter controls
' into a query and stores the result in mData. An export runs when ExportID holds a value or when
' a postback arrives with DoExport set to 1. The matching definitions and their categories are
' serialized with XmlSerializer and written to the response as an attachment.
Imports QuavaVan.General
Imports QuavaVan.General.Models
Imports QuavaVan.General.Queries
Imports Exact.Common
Imports Exact.Core
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page

Public Class QuavaVanExport
    Inherits Base

    ''' <summary>
    ''' Target of each row's description link, opened with BCAction 1 and that row's ID.
    ''' </summary>
    Private Const PAGE_MAINT As String = "QuavaVanVerification.aspx"

    ''' <summary>
    ''' Keyed by the stored *_Value strings of a verification and used by List_OnGetData to show
    ''' captions; a value with no entry makes the dictionary lookup throw KeyNotFoundException.
    ''' </summary>
    Private ddTestMessageTypes As Dictionary(Of String, DDTest) = Nothing
    Private ddTestMessageFormats As Dictionary(Of String, DDTest) = Nothing
    Private ddTestMessageTimings As Dictionary(Of String, DDTest) = Nothing
    Private ddTestActions As Dictionary(Of String, DDTest) = Nothing
    ''' <summary>
    ''' Lookup lists loaded in Page_Load; mData holds the last GetData result and is shared by the
    ''' grid events and the export.
    ''' </summary>
    Private mCategories As List(Of Category) = Nothing
    Private mPages As List(Of PageInfo) = Nothing
    Private mData As List(Of Verification) = Nothing

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        'Special settings for this AddOn
        MultiBrowserSupport = True 'true because otherwise the Export to the browser can not be done
        ' These settings are applied at Init, before Load also checks env.IsAdmin.
        AppUserLicenseType = UserLicenseType.Administrative
        AppSecurityLevel = 10
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not env.IsAdmin Then
            AccessDenied()
        End If

        'Licensing
        LicenseHelper.HasValidLicense(env, errmsg)

        ' Any exception while loading lookups or exporting is shown as a list message, and the
        ' export button, filter and data sections are hidden.
        Try
            'set values
            mPages = New PageInfoQueries(env).GetAllPageInfo()

            ' mPages is loaded first because it is passed in here and is also used later to
            ' resolve each row's page caption.
            UIHelpers.LoadSupportedPages(env, FilterPage, mPages)
            UIHelpers.LoadCategoriesIntoDropDown(env, FilterCategory)

            Dim q As New DDTestQueries(env)
            ddTestMessageFormats = q.GetMessageFormats()
            ddTestMessageTimings = q.GetMessageTimings()
            ddTestMessageTypes = q.GetMessageTypes()
            ddTestActions = q.GetActions()

            mCategories = New CategoriesQueries(env).GetAllCategories()

            ' Runs after every lookup is loaded, because the export calls GetData and reads
            ' mCategories.
            HandleExport()

        Catch ex As Exception
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.List
            errmsg.Errors.Add(ex.Message)
            btnExport.Visible = False
            crFilter.Visible = False
            crData.Visible = False
        End Try

        ' Reset when the load completes, so a later postback exports again only if the client sets
        ' DoExport to 1 again.
        DoExport.Value = 0
    End Sub

    ''' <summary>
    ''' Each filter control left at Nothing adds no restriction. A recognised code sets the matching
    ''' field of VerifyQueriesCommand, and an unknown code throws NotImplementedException. Sorting
    ''' happens in memory afterwards, using the grid's current sort column.
    ''' </summary>
    Private Sub GetData()

        'filtering
        Dim q As New VerifyQueries(env)
        Dim filter As New VerifyQueriesCommand

        If FilterPage.Value IsNot Nothing Then
            ' Guid.Parse throws FormatException if the selected value is not a valid GUID.
            filter.PageID = Guid.Parse(FilterPage.Value.ToString)
        End If

        If FilterCategory.Value IsNot Nothing Then
            filter.CategoryID = Guid.Parse(FilterCategory.Value.ToString)
        End If

        If FilterEnabled.Value IsNot Nothing Then
            ' 1 restricts to active and 0 to inactive rows; any other value leaves Active unset,
            ' so both are returned.
            If FilterEnabled.Value = 1 Then
                filter.Active = TriState.True
            ElseIf FilterEnabled.Value = 0 Then
                filter.Active = TriState.False
            End If
        End If

        If FilterModified.Value IsNot Nothing Then
            filter.ModifiedSince = FilterModified.Value
        End If

        If FilterType.Value IsNot Nothing Then
            If FilterType.Value = "E" Then
                filter.Type = Models.Verification.Types.Error
            ElseIf FilterType.Value = "I" Then
                filter.Type = Models.Verification.Types.Information
            ElseIf FilterType.Value = "P" Then
                filter.Type = Models.Verification.Types.PopUp
            Else
                Throw New NotImplementedException($"Not implemented: filter type {FilterType.Value}")
            End If
        End If

        If FilterDisplayOptions.Value IsNot Nothing Then
            ' D maps to Display and S to AfterSave.
            If FilterDisplayOptions.Value = "D" Then
                filter.Timing = Models.Verification.Timings.Display
            ElseIf FilterDisplayOptions.Value = "S" Then
                filter.Timing = Models.Verification.Timings.AfterSave
            Else
                Throw New NotImplementedException($"Not implemented: filter timing {FilterDisplayOptions.Value}")
            End If
        End If

        If FilterAction.Value IsNot Nothing Then
            ' Action codes: M, O, S, T, A, W and N, each mapped to the action enum member in the
            ' branch below.
            If FilterAction.Value = "M" Then
                filter.Action = Models.Verification.Actions.Message
            ElseIf FilterAction.Value = "O" Then
                filter.Action = Models.Verification.Actions.Orbis
            ElseIf FilterAction.Value = "S" Then
                filter.Action = Models.Verification.Actions.StoredProcedure
            ElseIf FilterAction.Value = "T" Then
                filter.Action = Models.Verification.Actions.ExecuteTable
            ElseIf FilterAction.Value = "A" Then
                filter.Action = Models.Verification.Actions.AccessDenied
            ElseIf FilterAction.Value = "W" Then
                filter.Action = Models.Verification.Actions.EasyWordMerge
            ElseIf FilterAction.Value = "N" Then
                filter.Action = Models.Verification.Actions.N8n
            Else
                Throw New NotImplementedException($"Not implemented: filter action {FilterAction.Value}")
            End If
        End If

        mData = q.GetVerifications(filter)
        ' A Nothing or empty result leaves mData as returned and skips sorting; callers test both
        ' cases.
        If mData Is Nothing OrElse mData.Count = 0 Then Exit Sub

        'sort the list
        'This sorting could not be sorted on the database level. The list is small though...
        If lst.SortColumn = "colDescription" Then
            ' Only these four column names re-sort the list; any other SortColumn keeps the order
            ' the query returned.
            If lst.SortDescending Then
                mData = mData.OrderByDescending(Function(x) x.Description).ToList()
            Else
                mData = mData.OrderBy(Function(x) x.Description).ToList()
            End If
        ElseIf lst.SortColumn = "colEnabled" Then
            If lst.SortDescending Then
                mData = mData.OrderByDescending(Function(x) x.Active).ToList()
            Else
                mData = mData.OrderBy(Function(x) x.Active).ToList()
            End If
        ElseIf lst.SortColumn = "colModified" Then
            If lst.SortDescending Then
                mData = mData.OrderByDescending(Function(x) x.Modified).ToList()
            Else
                mData = mData.OrderBy(Function(x) x.Modified).ToList()
            End If
        ElseIf lst.SortColumn = "colPriority" Then
            If lst.SortDescending Then
                mData = mData.OrderByDescending(Function(x) x.SortOrder).ToList()
            Else
                mData = mData.OrderBy(Function(x) x.SortOrder).ToList()
            End If
        End If

    End Sub


#Region "Verification screen: List click event"

    ''' <summary>
    ''' Fills mData before the grid asks for rows in List_OnGetData; with no data it shows a message
    ''' and hides the grid.
    ''' </summary>
    Protected Sub List_OnQuery(sender As Object, e As EventArgs)
        'get the data
        With lst
            GetData()

            If mData Is Nothing OrElse mData.Count = 0 Then
                errNoDataFound.Errors.Add(term.String(6450, "No data found."))
                .Visible = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' A BCAction of -1 leaves that parameter out, and ID is added only when it is supplied. Only
    ''' BCAction 0 also carries the current page filter as PageID. For example,
    ''' CreateURL(PAGE_MAINT, 1, id) produces a reference with BCAction=1 and ID=id but no PageID.
    ''' </summary>
    Private Function CreateURL(url As String, Optional BCAction As Integer = -1, Optional ID As Guid? = Nothing) As String
        Dim q = New UrlCreator(env) With {
                .Ref = url}

        If BCAction > -1 Then
            q.Add("BCAction", BCAction)
        End If

        If ID.HasValue Then
            q.Add("ID", ID.Value)
        End If

        'to be able to go back to the filtered page list
        If BCAction = 0 Then
            If Me.FilterPage.Value IsNot Nothing Then
                q.Add("PageID", Me.FilterPage.Value)
            End If
        End If

        Return q.ToString()
    End Function

    ''' <summary>
    ''' Writes one grid row per item in mData, in the order left by GetData. Every branch writes the
    ''' same number of cells: one for the page, one for the category and two for the action details.
    ''' This keeps each row aligned with the grid columns.
    ''' </summary>
    Protected Sub List_OnGetData(sender As Object, e As EventArgs)
        'fill the data
        Dim row As Integer = 0
        Dim url As String

        With lst
            For Each verification In mData
                .RowStart(row)

                ' The check value is the ID as a string; GetDefinitionsToExport matches the
                ' selected values against definition.ID.ToString.
                cCheck.RowCellCheck(verification.ID.ToString)

                url = CreateURL(PAGE_MAINT, 1, verification.ID)
                .RowCellRef(verification.Description, url)

                'page (& control)
                If verification.PageID = Guid.Empty Then
                    'no page id > global
                    .RowCellSpace(1)
                Else
                    ' Each non-empty PageID may occur at most once in mPages. SingleOrDefault
                    ' throws on duplicates; a PageID missing from mPages gets an empty cell.
                    Dim p As PageInfo = mPages.SingleOrDefault(Function(x) x.ID = verification.PageID)
                    If p Is Nothing Then
                        .RowCellSpace(1)
                    ElseIf p.IsMaintScreen Then
                        'row contains a link
                        If String.IsNullOrWhiteSpace(p.CaptionSuffix) Then
                            'just one translation needed
                            .RowCellTerm(p.CaptionID, p.Caption, 25319, "Edit")
                        Else
                            'two translations needed, so we can't add the link but have to let some javascript do that work
                            .RowCell(term.ConstructTerm(p.CaptionID, p.Caption, p.CaptionSuffixID, p.CaptionSuffix, 25319, "Edit"), "", True)
                        End If
                    Else
                        'row doesn't contain a link
                        If String.IsNullOrWhiteSpace(p.CaptionSuffix) Then
                            'just one translation needed
                            .RowCellTerm(p.CaptionID, p.Caption)
                        Else
                            'two translations needed
                            .RowCellTerm(p.CaptionID, p.Caption, p.CaptionSuffixID, p.CaptionSuffix)
                        End If
                    End If
                End If

                'category
                If verification.CategoryID <> Guid.Empty AndAlso
                   mCategories IsNot Nothing AndAlso mCategories.Count > 0 AndAlso
                   mCategories.Any(Function(x) x.ID = verification.CategoryID) Then
                    ' The Any test above guarantees a match here, so cat is not Nothing; a
                    ' category ID listed twice would make SingleOrDefault throw.
                    Dim cat As Category = mCategories.SingleOrDefault(Function(x) x.ID = verification.CategoryID)
                    .RowCell(cat.Description)
                Else
                    .RowCellSpace(1)
                End If

                .RowCell(verification.Criteria)
                ' Both action and message type are looked up by their stored value, so a value
                ' missing from the dictionaries throws.
                .RowCell(ddTestActions(verification.Action_Value).Caption)
                ' Message actions fill the message and message-type cells. Actions with a data
                ' object show its name, or, for N8n, the connection and path, followed by a blank
                ' cell. All other actions get two blanks.
                If verification.Action = Models.Verification.Actions.Message Then
                    .RowCell(verification.Message)
                    .RowCell(ddTestMessageTypes(verification.MessageType_Value).Caption)
                ElseIf verification.Action = Models.Verification.Actions.Orbis Then
                    .RowCell(verification.ActionDataObject.Name)
                    .RowCellSpace(1)
                ElseIf verification.Action = Models.Verification.Actions.StoredProcedure OrElse verification.Action = Models.Verification.Actions.ExecuteTable Then
                    .RowCell(verification.ActionDataObject.Name)
                    .RowCellSpace(1)
                ElseIf verification.Action = Models.Verification.Actions.EasyWordMerge Then
                    .RowCell(verification.ActionDataObject.Name)
                    .RowCellSpace(1)
                ElseIf verification.Action = Models.Verification.Actions.N8n Then
                    .RowCell(N8nOmschrijving(verification.ActionDataObject))
                    .RowCellSpace(1)
                Else
                    .RowCellSpace(1)
                    .RowCellSpace(1)
                End If
                .RowCell(ddTestMessageTimings(verification.MessageTiming_Value).Caption)
                ' The message format applies only to Message actions; other rows get an empty
                ' cell.
                If verification.Action = Models.Verification.Actions.Message Then
                    .RowCell(ddTestMessageFormats(verification.MessageFormat_Value).Caption)
                Else
                    .RowCellSpace(1)
                End If
                .RowCellCheck(verification.Active, Checkmark.Standard, "align=""center""")
                .RowCell(verification.SortOrder, "style=""text-align: right;""")
                .RowCellDate(verification.Modified)

                .RowEnd()
                ' Row index passed to RowStart for the next verification.
                row += 1
            Next
        End With
    End Sub

#End Region

#Region "Export"

    ''' <summary>
    ''' An ExportID value triggers the export even outside a postback; otherwise only a postback
    ''' with DoExport set to 1 does. ExportID is cleared before the file is written.
    ''' </summary>
    Private Sub HandleExport()
        If ExportID.Value IsNot Nothing OrElse (IsPostBack AndAlso DoExport.Value = 1) Then
            Dim exportDef = GetDefinitionsToExport()
            ' No selection, no data and no matching ID all lead to the same "nothing selected"
            ' message.
            If exportDef Is Nothing OrElse exportDef.Verifications.Count = 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.List
                errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
            Else
                Dim xml = CreateXML(exportDef)
                ' With the default texts the file name becomes "EasyVerify - Export.xml".
                Dim filename As String = $"{term.String(0, "EasyVerify")} - {term.String(17083, "Export")}.xml"
                ExportID.Value = Nothing

                'push the xml to the browser
                SendXmlToBrowser(xml, filename)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The IDs come from ExportID alone when it is set, otherwise from the checked grid rows. Only
    ''' definitions that are also in the current filtered GetData result are exported, so a selected
    ''' row outside the filter is dropped.
    ''' </summary>
    Private Function GetDefinitionsToExport() As ExportImport
        Dim exportIDs As New List(Of Object)
        If ExportID.Value Is Nothing Then
            If cCheck.Value IsNot Nothing Then
                'get all selected Ids from the grid
                For Each id As Object In CType(cCheck.Value, IEnumerable)
                    exportIDs.Add(id)
                Next
            End If
        Else
            exportIDs.Add(ExportID.Value)
        End If

        If exportIDs.Count = 0 Then Return Nothing

        'get the data
        GetData()
        If mData Is Nothing OrElse mData.Count = 0 Then Return Nothing

        'collect the definitions to export
        Dim export As New ExportImport
        ' Each distinct non-empty category ID is added once, in the order first seen, so each
        ' category is exported once however many definitions use it.
        Dim catIDs As New List(Of Guid)
        For Each definition As Verification In mData
            ' The comparison is against the ID in its string form, the same form used for the
            ' grid's check values.
            If exportIDs.Contains(definition.ID.ToString) Then
                export.Verifications.Add(definition)

                'collect category ids
                If definition.CategoryID <> Guid.Empty AndAlso Not catIDs.Contains(definition.CategoryID) Then
                    catIDs.Add(definition.CategoryID)
                End If
            End If
        Next

        'categories
        If catIDs.Count > 0 Then
            For Each id As Guid In catIDs
                ' Category IDs that are absent from mCategories are skipped rather than exported
                ' as empty entries.
                If mCategories.Any(Function(x) x.ID = id) Then
                    export.Categories.Add(mCategories.SingleOrDefault(Function(x) x.ID = id))
                End If
            Next
        End If

        Return export
    End Function

    Private Function CreateXML(ByRef Definitions As ExportImport) As String
        'create xml
        Dim stringWriter As New GarlaTor.General.Serializers.Utf8StringWriter()
        ' The serializer is built from the runtime type of the object being exported, and the
        ' result is read back from the writer as one string.
        Dim writer As New System.Xml.Serialization.XmlSerializer(Definitions.GetType())
        writer.Serialize(stringWriter, Definitions)

        Dim xml As String = stringWriter.ToString()
        stringWriter.Close()

        Return xml
    End Function

    Private Sub SendXmlToBrowser(xml As String, filename As String)
        'push the xml to the browser
        Response.Clear()
        Response.ClearHeaders()
        Response.Expires = -1
        Response.ContentType = "application/xml; charset=""utf-8"""
        Response.AddHeader("Content-Disposition", $"attachment;filename=""{filename}""")
        Response.Write(xml)
        ' Response.End stops any further page processing, so no page markup is appended after the
        ' XML.
        Response.End()
    End Sub

    ''' <summary>
    ''' Nothing gives an empty string, a blank Path gives just the connection name (or empty), and
    ''' otherwise both parts are joined; for example, ConnectionName "Main" with Path "hooks/a"
    ''' gives "Main / hooks/a".
    ''' </summary>
    Private Function N8nOmschrijving(ByRef data As ActionData) As String
        If data Is Nothing Then Return ""
        If String.IsNullOrWhiteSpace(data.Path) Then Return If(data.ConnectionName, "")

        Return $"{data.ConnectionName} / {data.Path}"
    End Function

#End Region

End Class
