Partial Public Class RalnoNoGenerate

	'''<summary>
	'''DefinitionID control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents DefinitionID As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''iid control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents iid As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''mc control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents mc As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''ival control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ival As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''idesc control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents idesc As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''UIAction control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents UIAction As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''PreviousUIAction control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents PreviousUIAction As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''HideGenerateSection control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents HideGenerateSection As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''Source control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents Source As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''ReferenceURL control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ReferenceURL As Global.Exact.Web.UI.Controls.InputField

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
	'''hbDefinition control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents hbDefinition As Global.Exact.Web.UI.Controls.HeaderButton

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
	'''btnPrevious control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnPrevious As Global.Exact.Web.UI.Controls.Button

	'''<summary>
	'''btnNext control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnNext As Global.Exact.Web.UI.Controls.Button

	'''<summary>
	'''btnPreview control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnPreview As Global.Exact.Web.UI.Controls.Button

	'''<summary>
	'''btnGenerate control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnGenerate As Global.Exact.Web.UI.Controls.Button

	'''<summary>
	'''btnClose control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button

	'''<summary>
	'''errMsg control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents errMsg As Global.Exact.Web.UI.Controls.BCErrorMessages

	'''<summary>
	'''crDefinition control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents crDefinition As Global.Exact.Web.UI.Controls.CardRow

	'''<summary>
	'''ccDefinition control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ccDefinition As Global.Exact.Web.UI.Controls.CardColumn

	'''<summary>
	'''csDefinition control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents csDefinition As Global.Exact.Web.UI.Controls.CardSection

	'''<summary>
	'''cfDefinition control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents cfDefinition As Global.Exact.Web.UI.Controls.CardField

	'''<summary>
	'''DefinitionTitle control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents DefinitionTitle As Global.Exact.Web.UI.Controls.InputField

	'''<summary>
	'''cfDefinitionDescription control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents cfDefinitionDescription As Global.Exact.Web.UI.Controls.CardField

	'''<summary>
	'''DefinitionDescription control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents DefinitionDescription As Global.Exact.Web.UI.Controls.Literal

	'''<summary>
	'''cfDefinitionInTest control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents cfDefinitionInTest As Global.Exact.Web.UI.Controls.CardField

	'''<summary>
	'''DefinitionInTest control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents DefinitionInTest As Global.Exact.Web.UI.Controls.Literal

	'''<summary>
	'''crTemplateDocument control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents crTemplateDocument As Global.Exact.Web.UI.Controls.CardRow

	'''<summary>
	'''ccTemplateDocument control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ccTemplateDocument As Global.Exact.Web.UI.Controls.CardColumn

	'''<summary>
	'''csTemplateDocument control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents csTemplateDocument As Global.Exact.Web.UI.Controls.CardSection

	'''<summary>
	'''crSelectionFields control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents crSelectionFields As Global.Exact.Web.UI.Controls.CardRow

	'''<summary>
	'''ccSelectionFields control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ccSelectionFields As Global.Exact.Web.UI.Controls.CardColumn

	'''<summary>
	'''csSelectionFields control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents csSelectionFields As Global.Exact.Web.UI.Controls.CardSection

	'''<summary>
	'''crIntegrationFields control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents crIntegrationFields As Global.Exact.Web.UI.Controls.CardRow

	'''<summary>
	'''ccIntegrationFields control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ccIntegrationFields As Global.Exact.Web.UI.Controls.CardColumn

	'''<summary>
	'''csIntegrationFields control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents csIntegrationFields As Global.Exact.Web.UI.Controls.CardSection

	'''<summary>
	'''crOutputFormats control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents crOutputFormats As Global.Exact.Web.UI.Controls.CardRow

	'''<summary>
	'''ccOutputFormats control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ccOutputFormats As Global.Exact.Web.UI.Controls.CardColumn

	'''<summary>
	'''csOutputFormats control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents csOutputFormats As Global.Exact.Web.UI.Controls.CardSection

	'''<summary>
	'''crConfirmation control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents crConfirmation As Global.Exact.Web.UI.Controls.CardRow

	'''<summary>
	'''ccConfirmation control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ccConfirmation As Global.Exact.Web.UI.Controls.CardColumn

	'''<summary>
	'''csConfirmation control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents csConfirmation As Global.Exact.Web.UI.Controls.CardSection

	'''<summary>
	'''cfEditWord control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents cfEditWord As Global.Exact.Web.UI.Controls.CardField

	'''<summary>
	'''cbEditWord control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents cbEditWord As Global.Exact.Web.UI.Controls.CheckBox

	'''<summary>
	'''cfOpenSingle control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents cfOpenSingle As Global.Exact.Web.UI.Controls.CardField

	'''<summary>
	'''cbOpenSingle control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents cbOpenSingle As Global.Exact.Web.UI.Controls.CheckBox

	'''<summary>
	'''crGenerate control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents crGenerate As Global.Exact.Web.UI.Controls.CardRow

	'''<summary>
	'''ccGenerate control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ccGenerate As Global.Exact.Web.UI.Controls.CardColumn

	'''<summary>
	'''csGenerate control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents csGenerate As Global.Exact.Web.UI.Controls.CardSection

	'''<summary>
	'''litGenerating control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents litGenerating As Global.System.Web.UI.WebControls.Literal

	'''<summary>
	'''infoMsg control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents infoMsg As Global.Exact.Web.UI.Controls.BCErrorMessages

	'''<summary>
	'''errNotifications control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents errNotifications As Global.Exact.Web.UI.Controls.BCErrorMessages
End Class
