' Lists merge definitions by group and status and exports the chosen ones as a downloadable XML
' file. On each load, Page_Load checks rights and runs HandleExport before anything is listed. An
' export is triggered either by ExportID for a single definition or by a postback with DoExport
' set to 1 for the checked rows. GetDefinitionsToExport loads each ID, CreateXML stamps and
' serializes the list, and SendXmlToBrowser replaces the page response with the file. Otherwise
' the groups are loaded into Definitions, which ListDefinitionsOnGetData filters with the Group
' and Status controls to build one header row per group.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Xml.Serialization
Imports RalnoNo.General
Imports RalnoNo.General.Models
Imports RalnoNo.General.Queries
Imports RalnoNo.Merge
Imports GarlaTor.General
Imports Exact.Documents.Common
Imports Exact.Web.UI.Controls

Partial Public Class RalnoNoDefinitionExport
    Inherits Exact.Web.UI.Page.Base


    Private Const PAGE_EDIT As String = "RalnoNoDefinition.aspx"


    Private Definitions As List(Of DefinitionGroup)


    ''' <summary>
    ''' Sets the page's browser support, licence type and security level during Init, before
    ''' Page_Load runs its own rights checks.
    ''' </summary>
    Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.Registered
        AppSecurityLevel = 10
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not General.Security.HasDefinitionEditRights(env) Then
            AccessDenied()
        End If

        Try

            General.Security.HasWordMergeAccess(env, errmsg)

            If Not IsPostBack Then
                ' On first load the status filter starts with these three codes ticked; later
                ' postbacks keep whatever the user chose.
                Status.Value = New Object() {"D", "T", "R"}
            End If

            HandleExport()
            ' Execution only reaches this line when no file was sent, so resetting the flag stops
            ' a later postback from exporting again.
            DoExport.Value = 0

            InitGroupsCheckboxes()

            Dim qrGroups As New Queries.DefinitionGroupQueries(env)
            Dim cmdGetGroups As New Queries.DefinitionGroupQueries.GetGroupsCommand With {
                .IncludeDefinitions = True, .IncludeDefinitions_Dev = True, .IncludeDefinitions_Archived = True,
                .IncludeDefinitions_Released = True, .IncludeDefinitions_Test = True, .IncludeNoGroup = True
            }
            ' Definitions is only filled here, after the export step, so if an exception occurs
            ' earlier the list callback finds it empty and draws no rows.
            Definitions = qrGroups.GetGroups(cmdGetGroups)

        Catch ex As Exception
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Exclamation
            errmsg.Errors.Add(ex.Message)
            btnExport.Visible = False
            crFilter.Visible = False
            crDefinitions.Visible = False
        End Try

    End Sub
    Private Sub InitGroupsCheckboxes()
        Dim qbGrups As New Exact.Data.QueryBuilder(conn)
        qbGrups.Select = "ID, Title, TitleTermID"
        qbGrups.From = "RalnoNoGroups"
        qbGrups.OrderBy = "DisplayOrder"

        Dim v = conn.Query(qbGrups)
        If IsNothing(v) Then
            cfGroup.Visible = False
            Return
        End If

        ' The "-" value stands for definitions without a group and is recognised by that value in
        ' ListDefinitionsOnGetData.
        Group.ListItems.Add(New ListItem("-", "Without Definition Group", 421120))

        ' UBound gives the last row index, and the columns follow the Select order: ID, Title,
        ' TitleTermID.
        For i = 0 To UBound(v)
            Group.ListItems.Add(New ListItem(v(i, 0), v(i, 1), v(i, 2)))
        Next

    End Sub
    Protected Sub ListDefinitionsOnQuery(sender As System.Object, e As System.EventArgs)

    End Sub
    Protected Sub ListDefinitionsOnGetData(sender As System.Object, e As System.EventArgs)

        If Definitions Is Nothing OrElse Definitions.Count = 0 Then
            Return
        End If

        ' If no status is ticked, statusCodes stays empty and the status filter below lets every
        ' definition through.
        Dim statusCodes As New List(Of String)
        If Not Status.Value Is Nothing Then
            For Each x In Status.Value
                statusCodes.Add(x)
            Next
        End If

        #Region "Get groups to list"
        Dim selectedGroups As New List(Of Guid)
        Dim optionWithoutGroup As Boolean = False
        If Not Group.Value Is Nothing Then
            'add selected groups to listview
            For Each x In Group.Value
                If x <> "-" Then
                    selectedGroups.Add(Guid.Parse(x.ToString))
                Else
                    optionWithoutGroup = True
                End If
            Next
        Else
            'no group selected
            optionWithoutGroup = True
        End If
        #End Region

        ' The row index keeps counting across groups, so each row index on the page is unique.
        Dim i As Integer = 0

        For Each defGroup In Definitions.OrderBy(Function(x) x.DisplayOrder)

            If defGroup.Definitions Is Nothing Then
                Continue For
            End If

            Dim skipGroup As Boolean = False
            ' skipGroup = True marks a group to be listed. For example, with only "-" ticked, only
            ' the group with the empty ID passes; with groups A and "-" ticked, A and the no-group
            ' entry pass.
            If optionWithoutGroup AndAlso defGroup.ID = Guid.Empty Then
                skipGroup = True
            Else
                ' With no group option ticked, every group is listed.
                If (selectedGroups.Count = 0 AndAlso (Group.Value Is Nothing OrElse Not optionWithoutGroup)) OrElse selectedGroups.Contains(defGroup.ID) Then
                    skipGroup = True
                End If
            End If

            ' Groups still marked False are left out entirely.
            If Not skipGroup Then
                Continue For
            End If

            Dim definitionsToShow As List(Of General.Models.Definition) = (From d In defGroup.Definitions Where statusCodes.Count = 0 OrElse (statusCodes.Count > 0 AndAlso statusCodes.Contains(d.StatusCode))).ToList()

            If definitionsToShow.Count = 0 Then
                Continue For
            End If

            With ListDefinitions

                ' One header row per group spans the four data columns: checkbox, title, human ID
                ' and status.
                .RowStartHeader()
                .RowCell(term.String(defGroup.TitleTermID, defGroup.Title), "colspan=""4""", True)
                .RowEnd()

                For Each def In definitionsToShow

                    .RowStart(i)
                    ' The checkbox value is the definition ID, which GetDefinitionsToExport reads
                    ' back from cCheck.Value.
                    cCheck.RowCellCheck(def.ID.ToString)
                    .RowCellRef(def.Title, GetEditURL(def.ID.ToString))
                    .RowCellRef(Exact.Core.Tools.FormatHumanID(def.HID), GetEditURL(def.ID.ToString))
                    .RowCellTerm(def.StatusTermID, def.Status)
                    .RowEnd()

                    i += 1

                Next

            End With

        Next

    End Sub
    ''' <summary>
    ''' Builds the edit-page link with BCAction=1 and the given ID, used for both the title and the
    ''' human ID cells.
    ''' </summary>
    Private Function GetEditURL(ID) As String
        Dim url As Exact.Core.UrlCreator = New Exact.Core.UrlCreator(env)
        url.Ref = PAGE_EDIT
        url.Add("BCAction", 1)
        url.Add("ID", ID)
        Return url.ToString
    End Function

    Private Sub HandleExport()

        ' Runs when a single ID is given, or on a postback where DoExport equals 1.
        If Not ExportID.Value Is Nothing OrElse (IsPostBack AndAlso Not (DoExport.Value <> 1)) Then

            Dim exportDefinitions As List(Of Merge.Definition) = GetDefinitionsToExport()

            ' If every ID failed to load or none was checked, a message is shown and the normal
            ' page renders instead of a file.
            If exportDefinitions.Count = 0 Then
                errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Exclamation
                errmsg.Errors.Add(term.String(421174, "No definitions selected to export."))
                Return
            End If

            Dim xml As String = CreateXML(exportDefinitions)

            Dim fileName As String
            ' A single export puts the definition's title into the name, e.g. "Easy WordMerge -
            ' Export (Invoice).xml".
            If Not ExportID.Value Is Nothing Then
                'single definition export
                fileName = String.Format("{0} - {1} ({2}).xml", term.String(421000, "Easy WordMerge"), term.String(17083, "Export"), exportDefinitions(0).Title)
            Else
                'multiple definitions export
                fileName = String.Format("{0} - {1}.xml", term.String(421000, "Easy WordMerge"), term.String(17083, "Export"))
            End If
            ' The title is user data, so characters not allowed in file names are replaced before
            ' it goes into the header.
            fileName = Functions.ReplaceIllegalFileNameChars(fileName)

            ExportID.Value = Nothing
            SendXmlToBrowser(xml, fileName)

        End If

    End Sub
    Private Function GetDefinitionsToExport() As List(Of Merge.Definition)

        Dim lst As New List(Of Merge.Definition)
        Dim defIDs As New List(Of Object)

        ' An ExportID takes priority, and the checked rows are then ignored.
        If ExportID.Value Is Nothing Then
            If Not cCheck.Value Is Nothing Then
                For Each x In cCheck.Value
                    defIDs.Add(x)
                Next
            End If
        Else
            defIDs.Add(ExportID.Value)
        End If

        Dim src As New DocFunctionsInc(env)

        For Each d In defIDs
            ' An ID that throws while loading is skipped, so the result can be shorter than defIDs
            ' or even empty.
            Try
                Dim def As Merge.Definition = DefinitionHelpers.GetDefinition(d, conn, True, True, Not src.StandardDocStructure)
                If Not def Is Nothing Then
                    lst.Add(def)
                End If
            Catch ex As Exception 'skip definitions that cannot be loaded

            End Try
        Next

        Return lst

    End Function

    ''' <summary>
    ''' The ExportDate change is made on the caller's definition objects themselves. The serializer
    ''' is built from the list's runtime type.
    ''' </summary>
    Private Function CreateXML(ByRef Definitions As List(Of Merge.Definition)) As String

        Dim sw As New GarlaTor.General.Serializers.Utf8StringWriter()
        Dim xs As XmlSerializer = New XmlSerializer(Definitions.[GetType]())

        'set export date to all definitions
        For Each def In Definitions
            ' DateTime.Now is read once per definition, so stamps within one export can differ
            ' slightly.
            def.ExportDate = DateTime.Now
        Next

        xs.Serialize(sw, Definitions)
        Dim xml As String = sw.ToString()
        sw.Close()
        Return xml
    End Function

    Private Sub SendXmlToBrowser(ByVal xml As String, ByVal filename As String) 'download EasyWM definition

        ' Buffered page output and headers are dropped so the response holds only the XML, and
        ' Expires = -1 keeps it from being cached.
        Response.Clear()
        Response.ClearHeaders()
        Response.Expires = -1
        Response.ContentType = "application/xml; charset=""utf-8"""
        ' "attachment" makes the browser offer a download under the given name instead of showing
        ' the XML.
        Response.AddHeader("Content-Disposition", "attachment;filename=""" + filename + """")
        Response.Write(xml)
        ' Ends the response, so no page markup follows the XML.
        Response.End()

    End Sub
End Class
