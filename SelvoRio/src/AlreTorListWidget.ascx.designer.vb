Partial Public Class AlreTorListWidget

    '''<summary>
    '''Properties control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Properties As Global.Exact.Web.UI.Controls.WebParts.WebPartProperties

    '''<summary>
    '''wpTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wpTitle As Global.Exact.Web.UI.Controls.WebParts.WebPartProperty

    '''<summary>
    '''TitleField control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TitleField As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''wpEasyList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wpEasyList As Global.Exact.Web.UI.Controls.WebParts.WebPartProperty

    '''<summary>
    '''bfEasyList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bfEasyList As Global.Exact.Web.UI.Controls.BrowseField

    '''<summary>
    '''wpParameters control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wpParameters As Global.Exact.Web.UI.Controls.WebParts.WebPartProperty

    '''<summary>
    '''Parameters control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Parameters As Global.Exact.Web.UI.Controls.BrowseField

    '''<summary>
    '''wpParametersJson control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wpParametersJson As Global.Exact.Web.UI.Controls.WebParts.WebPartProperty

    '''<summary>
    '''ParametersJson control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ParametersJson As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''wpIconField control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wpIconField As Global.Exact.Web.UI.Controls.WebParts.WebPartProperty

    '''<summary>
    '''IconField control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IconField As Global.Exact.Web.UI.Controls.ComboBox

    '''<summary>
    '''wpShowColumnHeaders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wpShowColumnHeaders As Global.Exact.Web.UI.Controls.WebParts.WebPartProperty

    '''<summary>
    '''ShowColumnHeaders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ShowColumnHeaders As Global.Exact.Web.UI.Controls.ComboBox

    '''<summary>
    '''phCSS control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phCSS As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Action control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Action As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''SelectedFavorite control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SelectedFavorite As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''errLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errLicense As Global.Exact.Web.UI.Controls.BCErrorMessages

    '''<summary>
    '''ResultList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ResultList As Global.Exact.Web.UI.Controls.ListView

    '''<summary>
    '''errNoDataFound control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errNoDataFound As Global.Exact.Web.UI.Controls.BCErrorMessages
End Class
