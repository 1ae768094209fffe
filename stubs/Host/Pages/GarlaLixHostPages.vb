' Stand-in for the host's request-type page, which GarlaLix and SelvoRio extend: it shows its record's
' fields through the data source bc, and the list of the type's fields.
Imports System.Web
Imports Exact.Web.UI.Controls

''' <summary>The host's request-type page (entity RequestType): the field RequestTypeID, the tab tabGeneral with its table tblGeneral.</summary>
Public Class WflRequestType
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents bc As BCDataSource
    Protected WithEvents RequestTypeID As InputField
    Protected WithEvents FieldList As ListView

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        If Not IsPostBack Then RequestTypeID.Value = Request.QueryString("ID")
        bc.Open()
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        bc.Apply()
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
