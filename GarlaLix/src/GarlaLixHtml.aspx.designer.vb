Partial Public Class GarlaLixHtml
    
    '''<summary>
    '''ExactCSS control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExactCSS As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''RequestID control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RequestID As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''Card control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Card As Global.Exact.Web.UI.Controls.CardControl
    
    '''<summary>
    '''hdr control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdr As Global.Exact.Web.UI.Controls.Header
    
    '''<summary>
    '''hdrProps control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdrProps As Global.Exact.Web.UI.Controls.HeaderProperties
    
    '''<summary>
    '''btnBar control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnBar As Global.Exact.Web.UI.Controls.ButtonBar
    
    '''<summary>
    '''btnClose control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''cr control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cr As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''cc control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cc As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csHtml control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csHtml As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfHtml control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfHtml As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''phHtml control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phHtml As Global.System.Web.UI.WebControls.PlaceHolder
End Class
