Option Strict On
Option Explicit On


Partial Public Class GarlaTorSettings

    '''<summary>
    '''ExactCSS control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExactCSS As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Action control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Action As Global.Exact.Web.UI.Controls.InputField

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
    '''btnEdit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnEdit As Global.Exact.Web.UI.Controls.Button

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
    '''ErrorMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorMsg As Global.Exact.Web.UI.Controls.BCErrorMessages

    '''<summary>
    '''crConnection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crConnection As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''ccConnection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccConnection As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csConnection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csConnection As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cf1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cf1 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''ifConnName1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnName1 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''ifConnString1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnString1 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cf2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cf2 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''ifConnName2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnName2 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''ifConnString2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnString2 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cf3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cf3 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''ifConnName3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnName3 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''ifConnString3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnString3 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cf4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cf4 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''ifConnName4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnName4 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''ifConnString4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnString4 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cf5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cf5 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''ifConnName5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnName5 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''ifConnString5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifConnString5 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''Cardfield1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Cardfield1 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''ifEncrypted control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifEncrypted As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''Cardfield2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Cardfield2 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''ifExample1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifExample1 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''crDelegation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crDelegation As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''ccDelegation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccDelegation As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csDelegation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csDelegation As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfDelegationEnabledPersonalCard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfDelegationEnabledPersonalCard As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''DelegationEnabledPersonalCard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DelegationEnabledPersonalCard As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''cfDelegationEnabledSearchResults control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfDelegationEnabledSearchResults As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''DelegationEnabledSearchResults control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DelegationEnabledSearchResults As Global.Exact.Web.UI.Controls.CheckBox
End Class
