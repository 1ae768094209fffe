Partial Public Class GarlaTorLicense

    '''<summary>
    '''ExactCSS control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExactCSS As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Card control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Card As Global.Exact.Web.UI.Controls.CardControl

    '''<summary>
    '''hdr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdr As Global.Exact.Web.UI.Controls.Header

    '''<summary>
    '''hbFavorite control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hbFavorite As Global.Exact.Web.UI.Controls.HeaderButton

    '''<summary>
    '''hdrProps control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdrProps As Global.Exact.Web.UI.Controls.HeaderProperties

    '''<summary>
    '''btnBar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnBar As Global.Exact.Web.UI.Controls.ButtonBar

    '''<summary>
    '''btnSave control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSave As Global.Exact.Web.UI.Controls.Button

    '''<summary>
    '''btnClose control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button

    '''<summary>
    '''errLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errLicense As Global.Exact.Web.UI.Controls.BCErrorMessages

    '''<summary>
    '''cr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cr As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''cc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cc As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csCurrent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csCurrent As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfAccountCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfAccountCode As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''AccountCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AccountCode As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfLicenseCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfLicenseCode As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''LicenseCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LicenseCode As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfLicenseName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfLicenseName As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''LicenseName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LicenseName As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfRequestLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfRequestLicense As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''RequestLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RequestLicense As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''crModules control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crModules As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''ccModules control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccModules As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csModules control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csModules As Global.Exact.Web.UI.Controls.CardListView

    '''<summary>
    '''lvModules control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lvModules As Global.Exact.Web.UI.Controls.ListView

    '''<summary>
    '''colDescription control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colDescription As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colStartDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colStartDate As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colEndDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colEndDate As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colActive control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colActive As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colSpacer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colSpacer As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''errNoModules control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errNoModules As Global.Exact.Web.UI.Controls.BCErrorMessages

    '''<summary>
    '''crUpdate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crUpdate As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''ccUpdate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccUpdate As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csUpdate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csUpdate As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfLicFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfLicFile As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''NewLicFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NewLicFile As Global.System.Web.UI.HtmlControls.HtmlInputFile
End Class
