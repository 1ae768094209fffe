' An admin-only page that lists request definitions from the Absences table with filters and
' sorting, and downloads selected definitions as an XML file. Page_Load checks access and the
' configured request type, fills the status filter, then calls HandleExport. An export starts from
' a single ExportID or from a postback with DoExport set to 1. GetDefinitionsToExport loads each
' chosen definition with its bulk actions and totals and reports failures through the shared
' ExportFailed flag. CreateXML serializes the list, and SendXmlToBrowser replaces the page output
' with the file.
Imports System.IO
Imports System.Xml
Imports Exact.Core
Imports Exact.Data
Imports SelvoRio.General
Imports GarlaTor.General
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports System.Xml.Serialization

Public Class AlreTorListExport
    Inherits Base

#Region "Page_*"

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        MyBase.AppUserLicenseType = Exact.Common.UserLicenseType.IntentDevelop
        MyBase.AppSecurityLevel = 10
        MyBase.IgnoreCallstack = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Non-admins are sent to AccessDenied before any setting or query is read.
        If Not env.IsAdmin Then AccessDenied()

        ' The setting defaults to -1 when it is not configured, so an unset request type redirects
        ' to the settings page and ends this response.
        If env.Setting(SettingType.Settings, "AlreTorListRequestType", -1) < 0 Then
            Response.Redirect("SelvoRioettings.aspx", True)
        End If

        ' ======================================================================
        ' License file check
        ' ======================================================================

#Region "Licensing"
        Settings.ShowLicenseErrors(env, errmsg)
#End Region

        Try
            ' CInt turns the setting into an integer before it is joined into the status query
            ' text.
            Status.ListValues = "select StatusID, Description, DescriptionTermID from RequestTypeStatus where AbsenceTypesID = " & CInt(env.Setting(SettingType.Settings, "AlreTorListRequestType", -1)) & " order by OrderID"
            UIHelpers.LoadCategoriesIntoDropDown(env, FilterCategory)

            ' HandleExport runs inside the Try, so an exception there hides the export button and
            ' both panels and shows the message instead.
            HandleExport()

            DoExport.Value = 0
        Catch ex As Exception
            errmsg.Mode = Exact.Web.UI.Controls.BCErrorMessages.BCErrorMessagesMode.Error
            errmsg.Errors.Add(ex.Message)
            btnExport.Visible = False
            crFilter.Visible = False
            crDefinitions.Visible = False
        End Try

        ' DoExport is reset after the Try as well, so it is also cleared when an error skipped the
        ' reset inside it. The next postback exports only if DoExport is set to 1 again.
        DoExport.Value = 0
    End Sub

#End Region

#Region "ListDefinitions"

    ''' <summary>
    ''' The enum positions must match the column order in the AppendSelect of GetData: ID=0 is a.ID
    ''' and Modified=6 is a.Sysmodified. Reordering either one shifts every cell in the grid.
    ''' </summary>
    Private Enum Fields
        ID
        HID
        Title
        StatusDescription
        StatusTermID
        Created
        Modified
    End Enum

    Private Function GetData() As Object
        Dim qb As QueryBuilder = New QueryBuilder(conn)

        With qb
            .AppendSelect("a.ID, a.HID, a.Description, rs.Description, rs.DescriptionTermID, a.Syscreated, a.Sysmodified")
            .From = "Absences a"

            .AppendFrom(JoinType.inner, "RequestTypeStatus rs", "rs.StatusID = a.Status and rs.AbsenceTypesID = a.Type")
            ' try_cast gives NULL for free-text values that are not GUIDs, and the left join still
            ' keeps those rows.
            .AppendFrom(JoinType.left, "GarlaTorCategories cat", "cat.ID = try_cast(a.FreeTextField_11 as uniqueidentifier)")

            ' Hard conditions
            .AppendWhereParameter("a.Type", 1)

            ' User-supplied filters
            If FilterCategory.Value IsNot Nothing Then .AppendWhere("cat.ID", FilterCategory.Value)
            ' The status filter can hold several values, so it uses the In operator.
            If Status.Value IsNot Nothing Then .AppendWhere("a.Status", Operators.[In], Status.Value)
            ' The user picks the comparison operator for the description in DescriptionOperator.
            If Description.Value IsNot Nothing Then .AppendWhere("a.Description", CType(DescriptionOperator.Value, Operators), Description.Value)
            ' The modified-date filter is applied as a range from ValueFrom to ValueTo.
            If Modified.Value IsNot Nothing Then .AppendWhere("a.Sysmodified", Modified.ValueFrom, Modified.ValueTo)

            ' ORDER BY from user selection
            Select Case ListDefinitions.SortColumn
                ' Each grid column maps to a sort field. For example, "colID" sorts by a.HID, and
                ' any unknown column falls back to a.Sysmodified.
                Case "colTitle" : .AppendOrderBy("a.Description", ListDefinitions.SortDescending)
                Case "colID" : .AppendOrderBy("a.HID", ListDefinitions.SortDescending)
                Case "colStatus" : .AppendOrderBy("a.Status", ListDefinitions.SortDescending)
                Case "colCreated" : .AppendOrderBy("a.Syscreated", ListDefinitions.SortDescending)
                Case Else : .AppendOrderBy("a.Sysmodified", ListDefinitions.SortDescending)
            End Select
        End With

        Return conn.Query(qb, env.Setting(SettingType.Settings, "AlreTorListRequestType", -1))

    End Function

    Protected Sub ListDefinitionsOnQuery(sender As Object, e As EventArgs)
        ListDefinitions.Data = GetData()
    End Sub

    ''' <summary>
    ''' Each row starts with a check cell holding the row ID. Title and formatted HID both link to
    ''' the same edit URL, followed by the status term and the two dates.
    ''' </summary>
    Protected Sub ListDefinitionsOnGetData(sender As Object, e As EventArgs)
        With ListDefinitions
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                cCheck.RowCellCheck(.Data(row, Fields.ID))
                .RowCellRef(CStr(.Data(row, Fields.Title)), GetEditURL(.Data(row, Fields.ID)), "", "")
                .RowCellRef(Exact.Core.Tools.FormatHumanID(CStr(.Data(row, Fields.HID))), GetEditURL(.Data(row, Fields.ID)), "", "")
                .RowCellTerm(CInt(.Data(row, Fields.StatusTermID)), CStr(.Data(row, Fields.StatusDescription)))
                .RowCellDate(CDate(.Data(row, Fields.Created)))
                .RowCellDate(CDate(.Data(row, Fields.Modified)))
                .RowEnd()
            Next
        End With
    End Sub
#End Region

#Region "Private functions"

    ''' <summary>
    ''' The URL opens WflRequest.aspx with BCAction=1 and the given ID.
    ''' </summary>
    Private Function GetEditURL(ByVal ID As Object) As String
        Dim URL As New UrlCreator(env) With {.Ref = "WflRequest.aspx"}

        URL.Add("BCAction", 1)
        URL.Add("ID", ID)

        Return URL.ToString()
    End Function

#End Region

#Region "Do Export"

    ''' <summary>
    ''' GetDefinitionsToExport sets this flag and HandleExport reads it within the same request.
    ''' </summary>
    Private ExportFailed As Boolean

    Private Sub HandleExport()
        ' The two triggers are a single ExportID value, or a postback whose DoExport field the
        ' client set to 1.
        If ExportID.Value IsNot Nothing OrElse (IsPostBack AndAlso DoExport.Value = 1) Then
            Dim Definitions As List(Of RequestInformation) = GetDefinitionsToExport()

            ' The error texts were already added during gathering, so only the message mode is set
            ' here.
            If ExportFailed Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Error
                Exit Sub
            End If

            If Definitions.Count = 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Error
                errmsg.Errors.Add(term.String(13926, "You haven't selected anything."))
                Exit Sub
            End If

            Dim xml As String = CreateXML(Definitions)

            Dim filename As String
            If ExportID.Value IsNot Nothing Then
                ' A single export puts the first definition's description in the file name.
                filename = $"{term.String(0, "EasyLists")} - {term.String(17083, "Export")} ({Definitions.Item(0).Description}).xml"
            Else
                filename = $"{term.String(0, "EasyLists")} - {term.String(17083, "Export")}.xml"
            End If
            ' The name is sanitized before it goes into the Content-Disposition header.
            filename = IOHelpers.SanitizeFileName(filename)

            ExportID.Value = Nothing
            SendXmlToBrowser(xml, filename)
        End If
    End Sub

    ''' <summary>
    ''' IDs come from the checked rows, or from ExportID alone when it is set.
    ''' </summary>
    Private Function GetDefinitionsToExport() As List(Of RequestInformation)
        Dim ret As New List(Of RequestInformation)
        Dim ids As New List(Of Object)

        If ExportID.Value Is Nothing Then
            If cCheck.Value IsNot Nothing Then
                For Each id As Object In cCheck.Value
                    ids.Add(id)
                Next
            End If
        Else
            ids.Add(ExportID.Value)
        End If

        For Each id As Object In ids
            ' A failing definition is reported, and no file is sent so the report is shown.
            Try
                ' Definition is typed Object, so the BulkActions and Totals assignments are
                ' late-bound.
                Dim Definition As Object = RequestInformationHelper.RequestInformationForID(env, conn, CStr(id), True)
                If Definition IsNot Nothing Then
                    Definition.BulkActions = BulkActionWorker.GetActions(env, conn, CStr(Definition.ID), False)
                    Definition.Totals = TotalsWorker.GetDefinition(env, conn, CStr(Definition.ID))
                    ret.Add(CType(Definition, RequestInformation))
                End If
            Catch ex As Exception
                errmsg.Errors.Add(ex.Message)
                ExportFailed = True
            End Try
        Next
        Return ret
    End Function

    Private Function CreateXML(ByRef Definitions As List(Of RequestInformation)) As String
        Dim Writer As New GarlaTor.General.Serializers.Utf8StringWriter()
        ' The serializer is built for the runtime list type, so the root element is the serialized
        ' list of RequestInformation.
        Dim serializer As New XmlSerializer(Definitions.GetType())
        Dim XML As String

        serializer.Serialize(Writer, Definitions)
        XML = Writer.ToString()
        Writer.Close()

        Return XML
    End Function

    ''' <summary>
    ''' Clearing removes any buffered page output and headers, so the response holds only the XML.
    ''' Expires = -1 marks it already expired, and Response.End stops the rest of the page from
    ''' rendering.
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

End Class
