' Builds a page that lists the WordMerge definitions attached to one integration and turns each
' title into a link to RalnoNoGenerate.aspx. Page_Load checks access, reads EditRights, then
' InitUI works out from mc, ival and idesc which source the merge uses and may set ShowList to
' False, after which InitList builds the list view. The list view raises Query, which fills its
' Data from GetDefinitions, and GetData, which writes each row and builds its link with
' CreateGenerateLink. EditRights controls both the status filter and the extra Status column, so
' both must stay in step.
Imports Exact.Data
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports Exact.Core
Imports Exact.Common
Imports RalnoNo.General

Partial Public Class RalnoNoSynergyIntegrationGenerate
    Inherits Base

    ''' <summary>
    ''' Column positions in the rows returned by GetDefinitions; they must follow the order of its
    ''' Select list, or ListViewOnGetData reads the wrong values.
    ''' </summary>
    Private Enum DefinitionFields
        ID = 0
        Title = 1
        Description = 2
        StatusTermID = 3
        StatusDescription = 4
    End Enum

    Private EditRights As Boolean
    ''' <summary>
    ''' InitUI sets this to False when there is neither a merge cache ID nor an integration value;
    ''' every list method checks it first and returns without doing any work.
    ''' </summary>
    Private ShowList As Boolean = True

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.UserOrRO
        AppSecurityLevel = 10
    End Sub


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Any exception from the WordMerge access check denies access; a normal return falls
            ' through to the page access check below.
            Security.HasWordMergeAccess(env, errMsg)
        Catch ex As Exception
            AccessDenied()
        End Try
        If Not Security.HasPageAccess(env) Then
            AccessDenied()
        End If

        ' Read before InitList so the column set and the definition filter agree.
        EditRights = General.Consts.UserHasEditRights(env)
        InitUI()
        InitList()

    End Sub

    Private Sub InitUI()
        ' The ID is looked up again in RalnoNoSearchMergeCache and the result overwrites mc.Value,
        ' so the branches below act on the looked-up value, not the one the page received.
        If (mc.Value IsNot Nothing) Then
            ''search existing record so check if it is still the ID
            Dim qb As QueryBuilder = New QueryBuilder(conn)
            qb.Top = 1
            qb.Select = "ID"
            qb.From = "RalnoNoSearchMergeCache"
            qb.AppendWhereParameter("ID", 1)
            mc.Value = conn.Query(qb, mc.Value, CType(16, EDLQueryOptions), Nothing, -1)
        End If

        If mc.Value Is Nothing AndAlso ival.Value Is Nothing Then
            'nothing to work with now
            ShowList = False
            Exit Sub
        End If

        ' With a merge cache the field caption says the merge is based on search results;
        ' otherwise the integration description is shown in both the header and the field caption.
        If mc.Value IsNot Nothing Then
            cfIntegrationValue.Caption = "Based on searchresults"
            cfIntegrationValue.CaptionID = 421201
        Else
            hdr.CaptionSuffix = idesc.Value
            hdr.CaptionSuffixID = 0
            IntegrationValue.Caption = idesc.Value
            IntegrationValue.CaptionID = 0
        End If
    End Sub



#Region "Listview"

    Private Function GetDefinitions()
        If ShowList = False Then
            'no listview so do nothing
            Return Nothing
        End If

        Dim qb As QueryBuilder = New QueryBuilder(conn)
        With qb
            .Select = "d.ID, d.Title, d.Description, dd.TermID, dd.Description"
            .From = "RalnoNoIntegrationPageDefs pd"
            .AppendFrom(JoinType.Standard, "RalnoNoDefs d", "d.ID = pd.DefID")
            ' Joining DDTests on the stored status character gives the term ID and description
            ' shown in the Status column.
            .AppendFrom(JoinType.Standard, "DDTests dd", "dd.TableName = 'RalnoNoDefs' and dd.FieldName = 'Status' and dd.DatabaseChar = d.Status")
            .AppendWhereParameter("pd.IntegrationID", 1)
            ' Users with edit rights see definitions whose status is neither T nor R; other users
            ' see only status R.
            If EditRights Then
                .AppendWhere("d.Status", Operators.NotEqualTo, New Object() {"T", "R"})
            Else
                .AppendWhere("d.Status", "R")
            End If
            .OrderBy = "d.Title"
        End With

        ' iid.Value fills the single IntegrationID parameter.
        Return conn.Query(qb, iid.Value)
    End Function

    Private Sub InitList()
        If ShowList = False Then
            'no listview so do nothing
            Return
        End If

        Dim cs As CardSection = New CardSection
        Dim lv As ListView = New ListView
        cs.ID = "cs"
        With lv
            .ID = "lv"
            .Caption = "WordMerge Definitions"
            .CaptionID = 421004
            .ShowPageSize = False
            Dim lvc As ListViewColumn = New ListViewColumn
            lvc.ID = "colTitle"
            lvc.Caption = "Title"
            lvc.CaptionID = 10189
            ' Widths add up to 100% either way: 30 + 60 + 10 with the Status column, 30 + 70
            ' without it.
            lvc.Width = "30%"
            .Columns.Add(lvc)
            lvc = New ListViewColumn
            With lvc
                .ID = "colDescription"
                .Caption = "Description"
                .CaptionID = 4243
                If EditRights Then
                    .Width = "60%"
                Else
                    .Width = "70%"
                End If
            End With
            .Columns.Add(lvc)
            If EditRights Then
                lvc = New ListViewColumn
                lvc.ID = "colStatus"
                lvc.Caption = "Status"
                lvc.CaptionID = 4332
                lvc.Width = "10%"
                .Columns.Add(lvc)
            End If
            ' InitList runs on every load, so the controls and these handlers are created again on
            ' each request.
            AddHandler lv.Query, AddressOf ListViewOnQuery
            AddHandler lv.GetData, AddressOf ListViewOnGetData
        End With
        cs.Controls.Add(lv)
        cc.Controls.Add(cs)
    End Sub

    Private Sub ListViewOnQuery(ByVal sender As Object, ByVal e As EventArgs)
        If ShowList = False Then
            'no listview so do nothing
            Exit Sub
        End If

        Dim lv As ListView = CType(sender, ListView)
        If lv IsNot Nothing Then
            lv.Data = GetDefinitions()
        End If
    End Sub

    Private Sub ListViewOnGetData(ByVal sender As Object, ByVal e As EventArgs)
        If ShowList = False Then
            'no listview so do nothing
            Exit Sub
        End If

        Dim lv As ListView = CType(sender, ListView)
        ' Rows are written only when the query returned data; Data holds one row per definition,
        ' so i runs from 0 to UBound(Data, 1).
        If lv IsNot Nothing AndAlso lv.Data IsNot Nothing AndAlso lv.Rows <> 0 Then
            With lv
                For i As Integer = 0 To UBound(.Data, 1)
                    .RowStart(i)
                    .RowCellRef(.Data(i, DefinitionFields.Title), CreateGenerateLink(.Data(i, DefinitionFields.ID)), "", "")
                    .RowCell(.Data(i, DefinitionFields.Description), "", True)
                    ' The status cell is written only when EditRights added the Status column,
                    ' which keeps the cells aligned with the columns.
                    If EditRights Then
                        .RowCellTerm(.Data(i, DefinitionFields.StatusTermID), .Data(i, DefinitionFields.StatusDescription), 0, "")
                    End If
                    .RowEnd()
                Next
            End With
        End If
    End Sub

    Private Function CreateGenerateLink(ByVal DefinitionID As String) As String
        Dim UrlCreator As UrlCreator
        UrlCreator = New UrlCreator(env)
        UrlCreator.Ref = "RalnoNoGenerate.aspx"
        UrlCreator.Add("DefinitionID", DefinitionID)
        UrlCreator.Add("iid", iid.Value)
        ' Passes on the same source InitUI chose: the integration value and description when there
        ' is no merge cache ID, otherwise only mc.
        If mc.Value Is Nothing Then
            UrlCreator.Add("ival", ival.Value)
            UrlCreator.Add("idesc", idesc.Value)
        Else
            UrlCreator.Add("mc", mc.Value)
        End If
        ' ReferenceURL is forwarded only when the page received one.
        If ReferenceURL.Value IsNot Nothing Then
            UrlCreator.Add("ReferenceURL", ReferenceURL.Value)
        End If

        Return UrlCreator.ToString
    End Function


#End Region


End Class
