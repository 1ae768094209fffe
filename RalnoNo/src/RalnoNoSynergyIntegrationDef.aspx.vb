' Edits one record that links a definition, and one of its columns, to an integration page through
' the bc data source control. Page_Init sets page options, and Page_Load checks rights and the
' IntegrationID, applies bc, then calls InitControls. InitControls builds the definition and
' column pick lists from the current IntegrationID and DefID values. InitUI_SearchPageIntegration
' narrows the column list to the integration's data type and, for search pages, fills and defaults
' the column type. Both lookups share the lazily created DataHelper.
Partial Class RalnoNoSynergyIntegrationDef
  Inherits Exact.Web.UI.Page.Base

  Private mDataHelper As RalnoNo.General.DataHelper = Nothing

  Private ReadOnly Property DataHelper As RalnoNo.General.DataHelper
    Get
      ' Created on first use only, so the connection and environment are read when a lookup first
      ' needs them.
      If mDataHelper Is Nothing Then
        mDataHelper = New RalnoNo.General.DataHelper(conn, env)
      End If
      Return mDataHelper
    End Get
  End Property


  Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
    MyBase.MultiBrowserSupport = True
    MyBase.AppUserLicenseType = Exact.Common.UserLicenseType.Easyweb

    MyBase.AppSecurityLevel = 10
    MyBase.RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.dc_None
    MyBase.IgnoreCallStack = True
  End Sub

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    If Not RalnoNo.General.Security.HasDefinitionEditRights(env) Then AccessDenied()
    Try
      ' If this check throws, the page stays open but becomes read-only and shows the message,
      ' rather than denying access.
      RalnoNo.General.Security.HasWordMergeAccess(env, errMsg)
    Catch ex As Exception
      bc.Errors.Add(ex.Message)
      Me.ReadOnly = True
    End Try


    If bc.StartAction = Exact.Web.UI.Controls.BCDataSourceAction.dsa_none Then
      ' Only a plain open with no start action must carry an IntegrationID in the query string.
      If Request.QueryString("IntegrationID") Is Nothing OrElse IntegrationID.Value Is Nothing Then AccessDenied()
    End If

    bc.ListPage = "RalnoNoSynergyIntegration.aspx?ID=" & IntegrationID.Value

    bc.Apply()
    ' Set again after Apply so the list link uses IntegrationID as it stands once bc has loaded or
    ' changed the record.
    bc.ListPage = "RalnoNoSynergyIntegration.aspx?ID=" & IntegrationID.Value
    btnClose.navigateURL = bc.ListPage

    InitControls()
  End Sub

  Private Sub InitControls()
    ' Both branches build the same caption; the only difference is that the else branch hides
    ' btnDelete.
    If bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.bca_Insert OrElse bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.bca_InsertFirstActionVersion OrElse (bc.StartAction <> Exact.Web.UI.Controls.BCDataSourceAction.dsa_none And bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.bca_Update) Then
      hdr.Caption = term.ConstructTerm(421106, "Integration", CInt(bc.prop("IntegrationIDCaptionTermID").Value), CStr(bc.prop("IntegrationIDCaption").Value))
    Else
      hdr.Caption = term.ConstructTerm(421106, "Integration", CInt(bc.prop("IntegrationIDCaptionTermID").Value), CStr(bc.prop("IntegrationIDCaption").Value))
      btnDelete.Visible = False
    End If

    ' When an insert starts with a definition already given, that definition is locked.
    If bc.StartAction = Exact.Web.UI.Controls.BCDataSourceAction.bca_Insert AndAlso DefID.Value IsNot Nothing Then
      DefID.Enabled = False
    End If

    Dim qb As New Exact.Data.QueryBuilder(conn)
    qb.Select = "d.ID, d.Title"
    qb.From = "RalnoNoDefs d"
    qb.OrderBy = "d.Title"
    ' With no definition chosen, the list offers only definitions not yet linked to this
    ' integration.
    If DefID.Value Is Nothing Then
      qb.AppendWhereUnsecure("not exists(select * from RalnoNoIntegrationPageDefs p where p.IntegrationID = " + conn.Literal(IntegrationID.Value, 0) + " and p.DefID = d.ID)")
    Else
      If DefID.Enabled Then
        ' An editable existing choice is ORed into the filter so the current definition still
        ' appears although it is already linked.
        Dim ob As New Exact.Data.OrBuilder(conn)
        ob.AppendWhereUnsecure("not exists(select * from RalnoNoIntegrationPageDefs p where p.IntegrationID = " + conn.Literal(IntegrationID.Value, 0) + " and p.DefID = d.ID)")
        ob.AppendWhere("d.ID", DefID.Value)
        qb.AppendWhere(ob)
      Else
        qb.AppendWhere("d.ID", DefID.Value)
      End If
    End If
    DefID.ListValues = qb.SQL
    qb = Nothing

    'fill column list
    If DefID.Value IsNot Nothing Then
      Dim qbCol As New Exact.Data.QueryBuilder(conn)
      With qbCol
        .Select = "ColumnName, Alias"
        .From = "RalnoNoDefColumns"
        .AppendWhere("DefID", DefID.Value)
        .AppendWhere("DataType", Exact.Data.Operators.eIsNotEqualTo, "Byte[]")
        InitUI_SearchPageIntegration(qbCol)
        .OrderBy = "Alias"
        ColumnID.ListValues = .SQL
      End With
    End If

    IntegrationIDTitle.Caption = CType(bc.prop("IntegrationIDCaption").Value, String)
    IntegrationIDTitle.CaptionID = CType(bc.prop("IntegrationIDCaptionTermID").Value, Integer)
  End Sub

  Private Sub InitUI_SearchPageIntegration(Optional ByRef qbCol As Exact.Data.QueryBuilder = Nothing)
    ' The integration's PageID leads to a page name, which builds the Integration. If construction
    ' fails, the error is shown and neither the data type filter nor the column type setup is
    ' applied.
    Dim pageID = DataHelper.SingleValue("RalnoNoIntegrationPages", "ID", IntegrationID.Value, "PageID")
    If pageID IsNot Nothing Then
      Dim pageName = DataHelper.SingleValue("RalnoNoASPXSupported", "ID", pageID, "PageName")
      Dim integration As RalnoNo.General.Integration
      Try
        integration = New RalnoNo.General.Integration(CStr(pageName), env, conn)
      Catch ex As Exception
        errMsg.Errors.Add(ex.Message)
        Exit Sub
      End Try

      If qbCol IsNot Nothing Then qbCol.AppendWhere("DataType", integration.DatatypeName)
      If integration.IsSearchPage Then
        cfDefColumnType.Visible = True
        For Each colType As RalnoNo.General.Integration.ColumnType In integration.ColumnTypeInfo
          DefColumnType.ListItems.Add(New Exact.Web.UI.Controls.ListItem(colType.Code, colType.Caption, colType.CaptionID))
        Next
        If String.Compare(CStr(pageName), "CRMSearch.aspx", True) = 0 Then
          'default column type for CRM based on column name
          If DefColumnType.Value Is Nothing AndAlso DefColumnName.Value IsNot Nothing Then
            Dim colName = DefColumnName.Value.ToString.ToLower
            If colName.EndsWith("cnt_id") OrElse colName.EndsWith("customercontactid") OrElse colName.EndsWith("contactid") OrElse colName.EndsWith("cntid") Then
              DefColumnType.Value = "C"
            Else
              DefColumnType.Value = "A"
            End If
          End If
        Else
          ' On any other search page, every load sets the first listed column type, replacing any
          ' stored value.
          DefColumnType.Value = integration.ColumnTypeInfo(0).Code
        End If
      Else
        cfDefColumnType.Visible = False
      End If
    End If

  End Sub

End Class
