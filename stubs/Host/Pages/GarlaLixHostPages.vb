' Stand-in for the host's request-type page, which GarlaLix extends: it shows its record's fields
' through the data source bc.
Imports Exact.Web.UI.Controls

''' <summary>The host's request-type page (entity RequestType): the field RequestTypeID, the tab tabGeneral with its table tblGeneral.</summary>
Public Class WflRequestType
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents bc As BCDataSource
    Protected WithEvents RequestTypeID As InputField

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        If Not IsPostBack Then RequestTypeID.Value = Request.QueryString("ID")
        bc.Open()
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        bc.Apply()
    End Sub
End Class
