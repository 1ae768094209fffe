Partial Public Class GarlaLixSettingsEmailConfig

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
    '''btnSaveNew control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSaveNew As Global.Exact.Web.UI.Controls.Button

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
    '''ErrorMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorMsg As Global.Exact.Web.UI.Controls.BCErrorMessages

    '''<summary>
    '''bc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bc As Global.Exact.Web.UI.Controls.BCDataSource

    '''<summary>
    '''cr1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cr1 As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''cc11 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cc11 As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csGeneral control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csGeneral As Global.Exact.Web.UI.Controls.CardSection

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
    Protected WithEvents Description As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFolder As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''Folder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Folder As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''cfActive control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfActive As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''Active control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Active As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''cfMarkAsRead control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfMarkAsRead As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''MarkAsRead control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MarkAsRead As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''cr2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cr2 As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''cc21 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cc21 As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csSaveAs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csSaveAs As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfDocumentType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfDocumentType As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''DocumentType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DocumentType As Global.Exact.Web.UI.Controls.ComboBox

    '''<summary>
    '''cfRequestType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfRequestType As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''RequestType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RequestType As Global.Exact.Web.UI.Controls.ComboBox

    '''<summary>
    '''crDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crDocument As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''ccDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccDocument As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csDocument As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfAllowDuplicateDocuments control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfAllowDuplicateDocuments As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''AllowDuplicateDocuments control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AllowDuplicateDocuments As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''cfKeepRepliesTogether control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfKeepRepliesTogether As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''KeepRepliesTogether control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents KeepRepliesTogether As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''crRequest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crRequest As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''ccRequest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccRequest As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csRequest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csRequest As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfAllowDuplicateRequests control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfAllowDuplicateRequests As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''AllowDuplicateRequests control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AllowDuplicateRequests As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''cfUpdateDocumentInRequest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfUpdateDocumentInRequest As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''UpdateDocumentInRequest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UpdateDocumentInRequest As Global.Exact.Web.UI.Controls.CheckBox

    '''<summary>
    '''cfCreateRequestMoment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfCreateRequestMoment As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''CreateRequestMoment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CreateRequestMoment As Global.Exact.Web.UI.Controls.ComboBox
End Class
