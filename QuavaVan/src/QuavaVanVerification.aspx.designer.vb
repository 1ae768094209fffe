Partial Public Class QuavaVanVerification
    
    '''<summary>
    '''MakeCopy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MakeCopy As Global.Exact.Web.UI.Controls.InputField
    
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
    '''btnCopy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnCopy As Global.Exact.Web.UI.Controls.Button
    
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
    '''cr1cc1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cr1cc1 As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csGeneral control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csGeneral As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfCategoryID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfCategoryID As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''CategoryID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CategoryID As Global.Exact.Web.UI.Controls.ComboBox
    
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
    '''cfRemarks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfRemarks As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''Remarks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Remarks As Global.Exact.Web.UI.Controls.MemoField
    
    '''<summary>
    '''cfPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfPage As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''PageID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PageID As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cfConnection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfConnection As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''Connection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Connection As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cfCriteria control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfCriteria As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''Criteria control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Criteria As Global.Exact.Web.UI.Controls.MemoField
    
    '''<summary>
    '''cmbPropsCriteria control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmbPropsCriteria As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''btnPropsCriteria control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnPropsCriteria As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''cfAction control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfAction As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''Action control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Action As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cr2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cr2 As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''cr2cc1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cr2cc1 As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csOptions1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csOptions1 As Global.Exact.Web.UI.Controls.CardSection
    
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
    '''cfMessageTiming control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfMessageTiming As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''MessageTiming control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MessageTiming As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cfMessageFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfMessageFormat As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''MessageFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MessageFormat As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cfMessageType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfMessageType As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''MessageType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MessageType As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cr3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cr3 As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''cr3cc1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cr3cc1 As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csValidation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csValidation As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfMessage As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''Message control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Message As Global.Exact.Web.UI.Controls.MemoField
    
    '''<summary>
    '''cmbPropsMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmbPropsMessage As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''btnPropsMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnPropsMessage As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''cfN8nConnection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nConnection As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''N8nConnection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nConnection As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cfN8nPath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nPath As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''N8nPath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nPath As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''cfN8nBody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfN8nBody As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''N8nBody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents N8nBody As Global.Exact.Web.UI.Controls.MemoField
    
    '''<summary>
    '''cmbPropsN8n control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmbPropsN8n As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''btnPropsN8n control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnPropsN8n As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''cfActionDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfActionDetails As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''ActionDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ActionDetails As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''ActionData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ActionData As Global.Exact.Web.UI.Controls.MemoField
    
    '''<summary>
    '''cfSortOrder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfSortOrder As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''SortOrder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SortOrder As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''cfExecuteTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfExecuteTable As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''ExecuteTables control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExecuteTables As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''ExecuteTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExecuteTable As Global.Exact.Web.UI.Controls.MemoField
    
    '''<summary>
    '''ExecuteTables2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExecuteTables2 As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''ExecuteTables3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExecuteTables3 As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''ExecuteTables4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExecuteTables4 As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''ExecuteTables5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExecuteTables5 As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''csParameters control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csParameters As Global.Exact.Web.UI.Controls.CardSection
End Class
