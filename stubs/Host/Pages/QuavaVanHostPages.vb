' Stand-in for the host's request card (WflRequest), whose rules QuavaVan runs when it is shown and
' when it is saved: the record of the query's ID in a data source over the entity Request, the
' fields of the extensions' examples, and the workflow block next to which the rules' messages stand.
Imports Exact.Web.UI.Controls

Public Class WflRequest
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents bc As BCDataSource

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        bc.ListPage = "TopMenu.aspx"
        bc.Apply()
    End Sub
End Class
