Option Strict On
Option Explicit On

Partial Public Class BribeNoWidget

    '''<summary>
    '''Properties-object.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Properties As Global.Exact.Web.UI.Controls.WebParts.WebPartProperties

    '''<summary>
    '''wpTitle-object.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wpTitle As Global.Exact.Web.UI.Controls.WebParts.WebPartProperty

    '''<summary>
    '''TitleField-object.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TitleField As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''wpEasyScript-object.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wpEasyScript As Global.Exact.Web.UI.Controls.WebParts.WebPartProperty

    '''<summary>
    '''bEasyScript-object.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bEasyScript As Global.Exact.Web.UI.Controls.BrowseField

    '''<summary>
    '''phScript-object.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phScript As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''errLicense-object.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errLicense As Global.Exact.Web.UI.Controls.BCErrorMessages
End Class
