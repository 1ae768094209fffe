Option Strict On
Option Explicit On


Partial Public Class RalnoNoGroup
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
'''Buttons control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents Buttons As Global.Exact.Web.UI.Controls.ButtonBar

'''<summary>
'''btnSave control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents btnSave As Global.Exact.Web.UI.Controls.Button

'''<summary>
'''btnDelete control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents btnDelete As Global.Exact.Web.UI.Controls.Button

'''<summary>
'''btnClose control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button

'''<summary>
'''bc control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents bc As Global.Exact.Web.UI.Controls.BCDataSource

'''<summary>
'''errmsg control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents errmsg As Global.Exact.Web.UI.Controls.BCErrorMessages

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
'''csGeneral control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents csGeneral As Global.Exact.Web.UI.Controls.CardSection

'''<summary>
'''cfTitle control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents cfTitle As Global.Exact.Web.UI.Controls.CardField

'''<summary>
'''GroupTitle control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents GroupTitle As Global.Exact.Web.UI.Controls.InputField

'''<summary>
'''cfTitleTermID control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents cfTitleTermID As Global.Exact.Web.UI.Controls.CardField

'''<summary>
'''TitleTermID control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents TitleTermID As Global.Exact.Web.UI.Controls.InputField

'''<summary>
'''cfDescription control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents cfDescription As Global.Exact.Web.UI.Controls.CardField

'''<summary>
'''Description control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents Description As Global.Exact.Web.UI.Controls.MemoField

'''<summary>
'''cfDisplayOrder control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents cfDisplayOrder As Global.Exact.Web.UI.Controls.CardField

'''<summary>
'''DisplayOrder control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents DisplayOrder As Global.Exact.Web.UI.Controls.ComboBox

'''<summary>
'''crDefs control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents crDefs As Global.Exact.Web.UI.Controls.CardRow

'''<summary>
'''ccDefs control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents ccDefs As Global.Exact.Web.UI.Controls.CardColumn

'''<summary>
'''csDefs control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents csDefs As Global.Exact.Web.UI.Controls.CardSection

'''<summary>
'''listDefs control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents listDefs As Global.Exact.Web.UI.Controls.ListView

'''<summary>
'''btnAddDef control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents btnAddDef As Global.Exact.Web.UI.Controls.Button

'''<summary>
'''errNoDataFound control.
'''</summary>
'''<remarks>
'''Auto-generated field.
'''To modify move field declaration from designer file to code-behind file.
'''</remarks>
Protected WithEvents errNoDataFound As Global.Exact.Web.UI.Controls.BCErrorMessages
End Class
