Imports Exact.Web.UI.Controls
Imports QuavaVan.General.Queries

''' <summary>
''' Runs the rules of a host page when it is shown (EasyVerify in Display mode): the page is found in
''' QuavaVanPages by its ASPX name; its data source, error messages and card by the IDs that the
''' page's row names; its record by the key field (KeyInputField) or, without one, by the query
''' value of that name.
''' </summary>
Public Class EasyVerifyExtension
    Inherits Exact.Web.UI.Page.ApplicationExtensionBase

    Public Overrides Sub AfterLoad()
        If Settings.SolutionDisabled(env) Then Return
        Dim pageInfo = New PageInfoQueries(env).GetPageInfoByAppName(IO.Path.GetFileName(page.Request.Path))
        If pageInfo Is Nothing Then Return

        Dim keyField = TryCast(FindControl(pageInfo.KeyInputField), BaseValidatedControl)
        Dim verifySettings As New EasyVerify.VerifySettings With {
            .AppName = pageInfo.ASPXPage,
            .PageInfo = pageInfo,
            .Page = page,
            .VerifyMode = EasyVerify.Modes.Display,
            .bc = TryCast(FindControl(pageInfo.BCDataSource), BCDataSource),
            .ErrMsg = TryCast(FindControl(pageInfo.BCErrorMessages), BCErrorMessages),
            .Card = TryCast(FindControl(pageInfo.CardID), CardControl),
            .KeyValue = If(keyField IsNot Nothing, keyField.Value, page.Request.QueryString(pageInfo.KeyInputField))
        }
        Call New EasyVerify(env, page).Verify(verifySettings)
    End Sub

    Private Function FindControl(id As String) As System.Web.UI.Control
        If String.IsNullOrEmpty(id) Then Return Nothing
        Return page.FindControl(id)
    End Function
End Class
