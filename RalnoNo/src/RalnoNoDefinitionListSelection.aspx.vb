' Serves a page that edits one parameter of a definition list, bound through the bc data source.
' Load sets read-only mode from the access checks before applying bc. InitControls then fills both
' column dropdowns and the header from bc's ListID, so it runs after bc.Apply.
Imports Exact.Web.UI.Controls

Public Class RalnoNoDefinitionListSelection
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Created on first use of DataHelper, then reused for the rest of the request.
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

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.OTHERS_RELEASE
        AppSecurityLevel = 10
        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.None
        IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not RalnoNo.General.Security.HasPageAccess(env) Then
            AccessDenied()
        End If
        ' Any exception from the rights checks forces read-only mode, hides save and delete, and
        ' shows the message instead of failing the page.
        Try
            RalnoNo.General.Security.HasWordMergeAccess(env, errmsg)
            If Not RalnoNo.General.Security.HasDefinitionEditRights(env) Then
                [ReadOnly] = True
            End If
        Catch ex As Exception
            [ReadOnly] = True
            btnSave.Visible = False
            btnDelete.Visible = False
            bc.Errors.Add(ex.Message)
        End Try
        ' Creating a parameter while editable requires ListID in the query string; otherwise
        ' access is refused.
        If Not [ReadOnly] AndAlso bc.Action = BCDataSourceAction.bdcNew AndAlso Request.QueryString("ListID") Is Nothing Then
            AccessDenied()
        End If


        bc.ListPage = "RalnoNoDefinitionList.aspx?BCAction=1&ID=" & bc.Prop("ListID").Value

        bc.Apply()
        ' Rebuilt after Apply so the back link uses ListID as it stands once bc is applied.
        bc.ListPage = "RalnoNoDefinitionList.aspx?BCAction=1&ID=" & bc.Prop("ListID").Value
        InitControls()

        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.None
    End Sub

    Private Sub InitControls()
        Dim defid As Object = DataHelper.SingleValue("RalnoNoDefLists", "ID", bc.Prop("ListID").Value, "DefID")
        ' With no definition ID found, the DefColumnID query stays unset.
        If defid IsNot Nothing Then
            ' Byte[] columns are excluded; a column whose alias differs shows as, for example,
            ' "Name as [Title]".
            DefColumnID.ListValues = "select ID, case when ColumnName = Alias then ColumnName else ColumnName + ' as [' + Alias + ']' end as Col from RalnoNoDefColumns where DefID = " & conn.Literal(defid, 0) & " and DataType not in ('Byte[]') order by Col"
        End If
        ListColumnID.ListValues = "select ID, case when ColumnName = Alias then ColumnName else ColumnName + ' as [' + Alias + ']' end as Col from RalnoNoDefListColumns where ListID = " & conn.Literal(bc.Prop("ListID").Value, 0) & " and DataType not in ('Byte[]') order by Col"

        If bc.Action = BCDataSourceAction.bdcEdit Then
            hdr.Caption = term.ConstructTerm(421081, "List parameter", 0, CStr(bc.Prop("ListIDName").Value))
        Else
            hdr.Caption = term.ConstructTerm(421081, "List parameter", 1355, ":New")
        End If

        btnClose.navigateURL = bc.ListPage
    End Sub


End Class
