' Stand-ins for the host pages that RalnoNo's extensions extend and its pages link to, holding only
' what those look up: the account, request and project searches (their search control, result
' buttons, header and query), the document type card, and the documents (new, view, download).
Imports System.IO
Imports System.Web
Imports Exact.Data
Imports Exact.Web.UI.Controls

''' <summary>The host's account search: the query of the accounts found is qbSearch.</summary>
Public Class CRMSearch
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents Search As Search
    Protected WithEvents Name As InputField
    Protected WithEvents List As ListView
    Protected qbSearch As QueryBuilder

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        qbSearch = New QueryBuilder(conn)
        qbSearch.Select = "c.cmp_wwn, c.cmp_code, c.cmp_name, cn.cnt_id, cn.fullname"
        qbSearch.From = "cicmpy c left join cicntp cn on cn.cnt_id = c.cnt_id"
        If Name.Value IsNot Nothing Then qbSearch.AppendWhere("c.cmp_name", Operators.Like, Name.Value)
        qbSearch.OrderBy = "c.cmp_name"
    End Sub

    Protected Sub List_OnQuery(sender As Object, e As EventArgs)
        If Search.Action = SearchAction.Result Then List.Data = conn.Query(qbSearch, Nothing, EDLQueryOptions.Rows)
    End Sub

    Protected Sub List_OnGetData(sender As Object, e As EventArgs)
        For i = 0 To List.Rows - 1
            List.RowStart(i)
            List.RowCell(List.Data(i, 1))
            List.RowCell(List.Data(i, 2))
            List.RowCell(List.Data(i, 4))
            List.RowEnd()
        Next
    End Sub
End Class

''' <summary>The host's request search: the query of the requests found is qb.</summary>
Public Class WflSearch
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents Search As Search
    Protected WithEvents Description As InputField
    Protected WithEvents List As ListView
    Protected qb As QueryBuilder

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        qb = New QueryBuilder(conn)
        qb.Select = "rq.ID, rq.Description, h.fullname"
        qb.From = "Absences rq left join humres h on h.res_id = rq.EmpID"
        If Description.Value IsNot Nothing Then qb.AppendWhere("rq.Description", Operators.Like, Description.Value)
        qb.OrderBy = "rq.ID"
    End Sub

    Protected Sub List_OnQuery(sender As Object, e As EventArgs)
        If Search.Action = SearchAction.Result Then List.Data = conn.Query(qb, Nothing, EDLQueryOptions.Rows)
    End Sub

    Protected Sub List_OnGetData(sender As Object, e As EventArgs)
        For i = 0 To List.Rows - 1
            List.RowStart(i)
            List.RowCell(List.Data(i, 0))
            List.RowCell(List.Data(i, 1))
            List.RowCell(List.Data(i, 2))
            List.RowEnd()
        Next
    End Sub
End Class

''' <summary>The host's project search: its search object runs the query with the page's controls.</summary>
Public Class ProSearch
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents Search As Search
    Protected WithEvents SearchResultsList As ListView
    Protected SearchObject As Exact.Project.ProSearch

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        SearchObject = New Exact.Project.ProSearch(env)
        If Search.Action <> SearchAction.Result Then Return
        Dim c As New List(Of Object) From {Search, SearchResultsList}
        For Each name In {"Msg", "GroupBy", "scDocs", "scReqs", "Quick", "View"}
            c.Add(FindControl(name))
        Next
        c.Add(Me)
        For Each name In {"QuickSearch", "ResID", "Children", "Requests", "scDesc", "scStartdate", "scAccount", "scDivision", "scJobgroup", "FromMgrRpt", "Assortment", "Manager", "Division", "CostCenter", "bInvolve", "MgrRptGroupBy", "Status", "RestrictionField1", "RestrictionValue1", "FilterChildren", "ChildProj", "RandomSearch", "RandomStart", "ItemAssortment", "Description", "FilterRemarks", "DescriptionOperator", "Project", "Group", "Group2", "Group3", "Group4", "ItemCode", "CostUnit", "Jobgroup", "ProjType", "Security", "Resource", "FromAccount", "Customer", "FromOpportunity", "Opportunity", "Evaluation", "Confirmation", "Proposal", "PRStartDate", "scProject", "scCostcenter", "scItem", "scParent", "scAssortment", "scProjectmanager", "scAccountmanager", "scStatus", "scType", "Address_Continent", "Address_Country"}
            c.Add(FindControl(name))
        Next
        SearchObject.OnQuery(c.ToArray())
    End Sub

    Protected Sub SearchResultsList_OnGetData(sender As Object, e As EventArgs)
        For i = 0 To SearchResultsList.Rows - 1
            SearchResultsList.RowStart(i)
            SearchResultsList.RowCell(SearchResultsList.Data(i, 0))
            SearchResultsList.RowCell(SearchResultsList.Data(i, 1))
            SearchResultsList.RowEnd()
        Next
    End Sub
End Class

''' <summary>The host's document type card: the type (DocTypeID) and its options, with a "More" tab.</summary>
Public Class DocTypeMaint
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents bc As BCDataSource

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        bc.Apply()
    End Sub
End Class

''' <summary>The host's new document: type, subject and its file, kept as a document with an attachment.</summary>
Public Class DocDocumentEdit
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents bc As BCDataSource
    Protected WithEvents File As System.Web.UI.HtmlControls.HtmlInputFile

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack AndAlso Request.QueryString("Type") IsNot Nothing Then bc.Prop("Type").Value = Request.QueryString("Type")
        If bc.BusinessComponent.IsNewRecord Then
            bc.Prop("createdby").Value = env.ResourceID
            bc.Prop("createddate").Value = Now
        End If
        bc.Apply()
        If IsPostBack AndAlso bc.Errors.Count = 0 AndAlso Not bc.BusinessComponent.IsNewRecord AndAlso File.PostedFile IsNot Nothing AndAlso File.PostedFile.ContentLength > 0 Then
            Dim data(File.PostedFile.ContentLength - 1) As Byte
            File.PostedFile.InputStream.Read(data, 0, data.Length)
            Dim docs As New Exact.Documents.Common.DocFunctionsInc(env)
            docs.InsertDocumentAttachment(bc.Prop("ID").Value, 2, Path.GetFileName(File.PostedFile.FileName), data)
            Response.Redirect("DocView.aspx?DocumentID=" & HttpUtility.UrlEncode(CStr(bc.Prop("ID").Value)), False)
        End If
    End Sub
End Class

''' <summary>The host's document: its subject and the links to its attachments.</summary>
Public Class DocView
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents lblSubject As System.Web.UI.WebControls.Label
    Protected WithEvents phAttachments As System.Web.UI.WebControls.PlaceHolder

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim id = Request.QueryString("DocumentID")
        lblSubject.Text = HttpUtility.HtmlEncode(CStr(conn.QueryUnsecure("select Subject from BacoDiscussions where ID = @P1", id, EDLQueryOptions.SingleValue)))
        Dim rows = conn.QueryUnsecure("select ID, AttachmentFileName from Attachments where Entity = @P1 and EntityType = 2 order by AttachmentFileName", id, EDLQueryOptions.Rows)
        If rows Is Nothing Then Return
        For i = 0 To UBound(rows)
            phAttachments.Controls.Add(New System.Web.UI.WebControls.HyperLink With {.NavigateUrl = "DocBinBlob.aspx?ID=" & HttpUtility.UrlEncode(id) & "&AttID=" & HttpUtility.UrlEncode(CStr(rows(i, 0))) & "&Download=1", .Text = CStr(rows(i, 1))})
        Next
    End Sub
End Class

''' <summary>Downloads an attachment of a document.</summary>
Public Class DocBinBlob
    Inherits Exact.Web.UI.Page.Base

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim row = conn.QueryUnsecure("select AttachmentFileName, Attachment from Attachments where ID = @P1 and Entity = @P2", {Request.QueryString("AttID"), Request.QueryString("ID")}, EDLQueryOptions.Row)
        If row Is Nothing Then
            DataNotFound()
            Return
        End If
        Response.Clear()
        Response.ContentType = "application/octet-stream"
        Response.AddHeader("Content-Disposition", "attachment;filename=""" & CStr(row(0)) & """")
        Response.BinaryWrite(CType(row(1), Byte()))
        Response.End()
    End Sub
End Class
