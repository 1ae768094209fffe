' Stand-ins for the host's request pages that SelvoRio's extensions extend or open: the request
' card (WflRequest, with the fields of a request and its parameter table kept in XMLData; QuavaVan's
' rules run on it when it is shown and saved), the
' request-type card (WflRequestType, with the list of the type's fields), the card of one such field
' (WflRequestField), and the dashboard (Dashboard) that shows the web parts registered for it
' ("webpart Dashboard <control>.ascx").
Imports System.Web
Imports Exact.Core
Imports Exact.Web.UI.Controls

Public Class WflRequest
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents bc As BCDataSource
    Protected WithEvents RequestID As InputField
    Protected WithEvents XmlData As MemoField

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        bc.ListPage = "TopMenu.aspx"
        bc.Apply()
        If Not bc.BusinessComponent.IsNewRecord Then RequestID.Value = bc.Prop("ID").Value
        If Not IsPostBack AndAlso RequestID.Value IsNot Nothing Then XmlData.Value = conn.QueryUnsecure("select Data from XMLData where ID = @P1", RequestID.Value, Exact.Data.EDLQueryOptions.SingleValue)
    End Sub

    ''' <summary>The parameter table of the request is stored under the request's ID.</summary>
    Private Sub bc_AfterUpdate(sender As Object, e As EventArgs) Handles bc.AfterUpdate
        Dim id = bc.Prop("ID").Value
        conn.ExecUnsecure("delete from XMLData where ID = @P1", id)
        If XmlData.Value IsNot Nothing Then conn.ExecUnsecure("insert into XMLData (ID, Data, Syscreated, Syscreator) values (@P1, @P2, @P3, @P4)", New Object() {id, XmlData.Value, Date.Now, env.ResourceID})
    End Sub
End Class

Public Class WflRequestType
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents RequestTypeID As InputField
    Protected WithEvents FieldList As ListView

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        RequestTypeID.Value = Request.QueryString("ID")
    End Sub

    Protected Sub FieldList_OnGetData(sender As Object, e As EventArgs)
        Dim rows = conn.QueryUnsecure("select ID, Position, FieldID, DefaultString from RequestFieldOptions where RequestType = @P1 order by Position", RequestTypeID.Value, Exact.Data.EDLQueryOptions.Rows)
        If rows Is Nothing Then Return
        For i = 0 To UBound(rows)
            FieldList.RowStart(i)
            FieldList.RowCellRef(rows(i, 1), "WflRequestField.aspx?BCAction=1&ID=" & HttpUtility.UrlEncode(CStr(rows(i, 0))))
            FieldList.RowCell(rows(i, 2))
            FieldList.RowCell(rows(i, 3))
            FieldList.RowEnd()
        Next
    End Sub
End Class

Public Class WflRequestField
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents bc As BCDataSource

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        bc.Apply()
    End Sub
End Class

Public Class Dashboard
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents phWebParts As System.Web.UI.WebControls.PlaceHolder

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Dim i = 0
        For Each control In Registrations.Names("webpart", "Dashboard")
            i += 1
            Dim part = LoadControl(control)
            part.ID = "wp" & i
            phWebParts.Controls.Add(part)
        Next
    End Sub
End Class
