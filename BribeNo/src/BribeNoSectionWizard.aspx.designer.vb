Option Strict On
Option Explicit On


Partial Public Class BribeNoSectionWizard
    
    '''<summary>
    '''PageID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PageID As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''MyPageMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyPageMode As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''Generate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Generate As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''DeleteLineID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteLineID As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''AddLine control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddLine As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''CurrentElementID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CurrentElementID As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''IsRequest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IsRequest As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''IsSearch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IsSearch As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''IsRequestType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IsRequestType As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''IsWorkspace control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IsWorkspace As Global.Exact.Web.UI.Controls.InputField
    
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
    '''Buttons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Buttons As Global.Exact.Web.UI.Controls.ButtonBar
    
    '''<summary>
    '''btnOk control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnOk As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''btnClose control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''btnAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnAdd As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''errMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errMsg As Global.Exact.Web.UI.Controls.BCErrorMessages
    
    '''<summary>
    '''crPropertyBrowser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crPropertyBrowser As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''ccPropertyBrowser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccPropertyBrowser As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csPropertyBrowser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csPropertyBrowser As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfPropertyBrowser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfPropertyBrowser As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''PropertyBrowser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PropertyBrowser As Global.Exact.Web.UI.Controls.BrowseField
    
    '''<summary>
    '''crEasyList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crEasyList As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''ccEasyList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccEasyList As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''alreTorList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents alreTorList As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfEasyList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfEasyList As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''bfEasyList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bfEasyList As Global.Exact.Web.UI.Controls.BrowseField
    
    '''<summary>
    '''alreTorListType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents alreTorListType As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''EasyListType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EasyListType As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''Cardsection1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Cardsection1 As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfEasyListOptionNoHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfEasyListOptionNoHeader As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''EasyListOptionNoHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EasyListOptionNoHeader As Global.Exact.Web.UI.Controls.CheckBox
    
    '''<summary>
    '''cfEasyListOptionNoTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfEasyListOptionNoTitle As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''EasyListOptionNoTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EasyListOptionNoTitle As Global.Exact.Web.UI.Controls.CheckBox
    
    '''<summary>
    '''cfEasyListOptionNoParam control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfEasyListOptionNoParam As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''EasyListOptionNoParam control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EasyListOptionNoParam As Global.Exact.Web.UI.Controls.CheckBox
    
    '''<summary>
    '''cfEasyListOptionJson control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfEasyListOptionJson As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''EasyListOptionJson control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EasyListOptionJson As Global.Exact.Web.UI.Controls.CheckBox
    
    '''<summary>
    '''cfEasyListOptionLazy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfEasyListOptionLazy As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''EasyListOptionLazy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EasyListOptionLazy As Global.Exact.Web.UI.Controls.CheckBox
    
    '''<summary>
    '''crButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crButtons As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''ccButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccButtons As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csButtonsSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csButtonsSettings As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfButtonsAlignment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfButtonsAlignment As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''ButtonsAlignment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ButtonsAlignment As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''csButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csButtons As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''lstButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstButtons As Global.Exact.Web.UI.Controls.ListView
    
    '''<summary>
    '''colButtonsTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colButtonsTitle As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colButtonsURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colButtonsURL As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colButtonsJavaScript control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colButtonsJavaScript As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colButtonsActionDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colButtonsActionDelete As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''crMonitor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crMonitor As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''ccMonitor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccMonitor As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csMonitor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csMonitor As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''crMonitorItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crMonitorItems As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''ccMonitorItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccMonitorItems As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csMonitorItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csMonitorItems As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''lstMonitorItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstMonitorItems As Global.Exact.Web.UI.Controls.ListView
    
    '''<summary>
    '''crMonitorReplace control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crMonitorReplace As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''ccMonitorReplace control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccMonitorReplace As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csMonitorReplace control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csMonitorReplace As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''lstMonitorReplace control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstMonitorReplace As Global.Exact.Web.UI.Controls.ListView
    
    '''<summary>
    '''colMonitorReplaceID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colMonitorReplaceID As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colMonitorReplaceURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colMonitorReplaceURL As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colMonitorReplaceTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colMonitorReplaceTitle As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colMonitorReplaceActionDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colMonitorReplaceActionDelete As Global.Exact.Web.UI.Controls.ListViewColumn
End Class
