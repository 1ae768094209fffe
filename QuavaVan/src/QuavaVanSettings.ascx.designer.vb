Option Strict On
Option Explicit On


Partial Public Class QuavaVanSettings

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
    '''btnClose control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button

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
    '''ErrorMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorMsg As Global.Exact.Web.UI.Controls.BCErrorMessages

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
    '''cfDisable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfDisable As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''Disable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Disable As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''crOrbis control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crOrbis As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''ccOrbis control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccOrbis As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csOrbis control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csOrbis As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfOrbisEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfOrbisEnabled As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''OrbisEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrbisEnabled As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''cfOrbisServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfOrbisServer As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''OrbisServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrbisServer As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfOrbisUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfOrbisUser As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''OrbisUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrbisUser As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfOrbisPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfOrbisPass As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''OrbisPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrbisPass As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''crN8n control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crN8n As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''ccN8n control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccN8n As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csN8n control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csN8n As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfN8nEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nEnabled As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''N8nEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nEnabled As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''cfN8nTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nTimeout As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''N8nTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nTimeout As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfN8nConn1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nConn1 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''N8nName1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nName1 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nUrl1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nUrl1 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderName1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderName1 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderValue1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderValue1 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfN8nConn2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nConn2 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''N8nName2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nName2 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nUrl2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nUrl2 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderName2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderName2 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderValue2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderValue2 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfN8nConn3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nConn3 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''N8nName3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nName3 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nUrl3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nUrl3 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderName3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderName3 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderValue3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderValue3 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfN8nConn4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nConn4 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''N8nName4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nName4 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nUrl4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nUrl4 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderName4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderName4 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderValue4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderValue4 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfN8nConn5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nConn5 As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''N8nName5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nName5 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nUrl5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nUrl5 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderName5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderName5 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''N8nHeaderValue5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHeaderValue5 As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfN8nFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nFields As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''N8nFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nFields As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfN8nHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nHelp As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''N8nHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nHelp As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''crSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crSQL As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''ccSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccSQL As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csSQL As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfSQL As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''ifSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifSQL As Global.Exact.Web.UI.Controls.MemoField
End Class
