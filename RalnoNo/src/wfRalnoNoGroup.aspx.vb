' Provides the edit page for one definition group record, which is held by the bc data source
' control. Page_Load checks access rights and may switch the page to read-only. It sets the return
' page after a save, then applies bc before InitControls reads bc's action and title. The listDefs
' view queries the definitions linked to the group through ListDefs_OnQuery. ListDefs_onGetData
' then renders each row, either as plain text or as links that open the modal URL built by
' GetUrlEditDef.
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls
Partial Public Class RalnoNoGroup
    Inherits Exact.Web.UI.Page.Base

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        Me.MultiBrowserSupport = True

        Me.AppUserLicenseType = Exact.Common.UserLicenseType.Professional
        Me.AppSecurityLevel = 10
        Me.IgnoreCallStack = True
    End Sub

    ''' <summary>
    ''' Cache for the DataHelper property, filled on its first read from the page's conn and env.
    ''' </summary>
    Private mDataHelper As RalnoNo.General.DataHelper = Nothing

    Private ReadOnly Property DataHelper As RalnoNo.General.DataHelper
        Get
            If mDataHelper Is Nothing Then
                mDataHelper = New RalnoNo.General.DataHelper(conn, env)
            End If

            Return mDataHelper
        End Get
    End Property

    ''' <summary>
    ''' Load or reset the controls.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If General.Security.HasPageAccess(env) = False Then
            AccessDenied()
        End If

        If General.Security.HasDefinitionEditRights(env) = False Then
            Me.ReadOnly = True
        End If

        Try
            ' If this check throws, its message is shown and the page becomes read-only, with the
            ' definition list and the save and delete buttons hidden.
            General.Security.HasWordMergeAccess(env, errmsg)
        Catch ex As Exception
            Me.bc.Errors.Add(ex.Message)
            Me.ReadOnly = True
            Me.crDefs.Visible = False
            Me.listDefs.Visible = False
            Me.cr.Visible = False
            Me.btnSave.Visible = False
            Me.btnDelete.Visible = False
        End Try

        ' Applies only to a save on a page opened with no action. The list page then points back
        ' here with BCAction 1 and the saved record's ID.
        If Me.bc.StartAction = BCDataSourceAction.ActionNone AndAlso Me.bc.Action = BCDataSourceAction.ActionSave Then
            Dim listpage As New UrlCreator(env)
            listpage.Ref = "RalnoNoGroup.aspx"
            listpage.Add("BCAction", 1)
            listpage.Add("ID", Me.bc.Prop("ID").Value)

            Me.bc.ListPage = listpage.ToString

            listpage = Nothing
        End If

        ' Must run before InitControls, which reads bc.Action and the Title property.
        Me.bc.Apply()
        InitControls()
    End Sub

    Private Sub InitControls()
        Select Case bc.Action
            Case BCDataSourceAction.ActionEdit, BCDataSourceAction.ActionCopy
                hdr.Caption = term.ConstructTerm(421049, "Definition Group", 0, CStr(Me.bc.Prop("Title").Value))
                ' The DisplayOrder choices list every group by its current order. For a new record
                ' the order field is hidden instead.
                DisplayOrder.ListValues = "select DisplayOrder, Title, TitleTermID from RalnoNoGroups order by DisplayOrder"
            Case Else
                hdr.Caption = term.ConstructTerm(421049, "Definition Group", 1355, ":New")
                cfDisplayOrder.Visible = False
        End Select

        ' The definitions section is hidden whenever the page was opened with no starting action.
        If Me.bc.StartAction = BCDataSourceAction.ActionNone Then
            crDefs.Visible = False
        End If

        If Not Me.ReadOnly Then
            btnAddDef.OnClick = "OpenModalWindow('" & GetUrlEditDef() & "', (innerWidth * 0.9), (innerHeight * 0.9));"
        Else
            btnAddDef.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Load data for the listview.
    ''' </summary>
    Protected Sub ListDefs_OnQuery(sender As Object, e As EventArgs)
        With listDefs
            Dim qb As QueryBuilder = New QueryBuilder(conn)
            qb.Select = "gd.ID, gd.DisplayOrder, d.Title"
            qb.From = "RalnoNoGroupDefs gd"
            qb.AppendFrom(JoinType.InnerJoin, "RalnoNoDefs d", "d.ID = gd.DefID")
            ' Placeholder 1 is bound to the group's ID by the conn.Query call below.
            qb.AppendWhereParameter("gd.GroupID", 1)
            qb.OrderBy = "gd.DisplayOrder"

            .Data = conn.Query(qb, Me.bc.Prop("ID").Value)

            ' The info message appears only when the first page is empty.
            If .Rows = 0 And .Paging.PageNumber = 1 Then
                errNoDataFound.Mode = BCErrorMessages.BCErrorMessagesMode.Info
                errNoDataFound.Errors.Add(term.String(6450, "No data found."))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Called when the ListView control retrieves the data.
    ''' </summary>
    Protected Sub ListDefs_onGetData(sender As Object, e As EventArgs)
        ' Becomes -1 when there are no rows, so the loop body never runs.
        Dim lastRowNumber As Integer = listDefs.Rows - 1
        With listDefs
            Dim onClick As String = ""
            If Not Me.ReadOnly Then
                ' Built once outside the loop, so every row's link carries the same URL, holding
                ' only the group ID.
                onClick = "onClick=""OpenModalWindow('" & GetUrlEditDef() & "', (innerWidth * 0.9), (innerHeight * 0.9));"""
            End If
            For rowNr As Integer = 0 To lastRowNumber
                .RowStart(rowNr)
                If Me.ReadOnly = True Then
                    ' Columns 1 and 2 are DisplayOrder and Title from the query. Column 0, the ID,
                    ' is not shown.
                    .RowCell(.Data(rowNr, 1), "", True)
                    .RowCell(.Data(rowNr, 2), "", True)
                Else
                    .RowCellRef(.Data(rowNr, 1), "#", "", onClick)
                    .RowCellRef(.Data(rowNr, 2), "#", "", onClick)
                End If
                .RowEnd()
            Next rowNr
        End With
    End Sub

    ''' <summary>
    ''' Builds the URL of the group-definition page, passing this group's ID as GroupID.
    ''' </summary>
    Private Function GetUrlEditDef() As String
        Dim url As New UrlCreator(env)
        url.Ref = "RalnoNoGroupDef.aspx"

        url.Add("GroupID", Me.bc.Prop("ID").Value)

        Return url.ToString()
    End Function

End Class
