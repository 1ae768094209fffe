Option Strict On
Option Explicit On


Partial Public Class BribeNoImport
    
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
    '''Buttons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Buttons As Global.Exact.Web.UI.Controls.ButtonBar
    
    '''<summary>
    '''btnDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnDisplay As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''btnImport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnImport As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''btnClose control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''errmsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errmsg As Global.Exact.Web.UI.Controls.BCErrorMessages
    
    '''<summary>
    '''crImport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crImport As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''ccImport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccImport As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csImport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csImport As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFile As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''FileAttachment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FileAttachment As Global.System.Web.UI.HtmlControls.HtmlInputFile
    
    '''<summary>
    '''clvConfirm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents clvConfirm As Global.Exact.Web.UI.Controls.CardListView
    
    '''<summary>
    '''lvConfirm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lvConfirm As Global.Exact.Web.UI.Controls.ListView
    
    '''<summary>
    '''cCheck control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cCheck As Global.Exact.Web.UI.Controls.ListViewCheckBoxColumn
End Class
