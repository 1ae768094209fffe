Partial Public Class BribeNoExport
    
    '''<summary>
    '''ExactCSS control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExactCSS As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''DoExport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DoExport As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''ExportID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExportID As Global.Exact.Web.UI.Controls.InputField
    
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
    '''btnRefresh control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRefresh As Global.Exact.Web.UI.Controls.Button
    
    '''<summary>
    '''btnExport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnExport As Global.Exact.Web.UI.Controls.Button
    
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
    '''crFilter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crFilter As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''ccFilter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccFilter1 As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csFilter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csFilter1 As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfFilterEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterEnabled As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''FilterEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterEnabled As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cfFilterTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterTitle As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''FilterTitleOperator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterTitleOperator As Global.Exact.Web.UI.Controls.ImageButtonList
    
    '''<summary>
    '''FilterTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterTitle As Global.Exact.Web.UI.Controls.InputField
    
    '''<summary>
    '''cfFilterModified control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterModified As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''FilterModified control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterModified As Global.Exact.Web.UI.Controls.DateRange
    
    '''<summary>
    '''ccFilter2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccFilter2 As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''csFilter2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csFilter2 As Global.Exact.Web.UI.Controls.CardSection
    
    '''<summary>
    '''cfFilterSectionType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterSectionType As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''FilterSectionType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterSectionType As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cfFilterTabPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterTabPage As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''FilterTabPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterTabPage As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cfFilterPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterPage As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''FilterPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterPage As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''cfFilterCategory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterCategory As Global.Exact.Web.UI.Controls.CardField
    
    '''<summary>
    '''FilterCategory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterCategory As Global.Exact.Web.UI.Controls.ComboBox
    
    '''<summary>
    '''crData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crData As Global.Exact.Web.UI.Controls.CardRow
    
    '''<summary>
    '''ccData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccData As Global.Exact.Web.UI.Controls.CardColumn
    
    '''<summary>
    '''clvData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents clvData As Global.Exact.Web.UI.Controls.CardListView
    
    '''<summary>
    '''List control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents List As Global.Exact.Web.UI.Controls.ListView
    
    '''<summary>
    '''cCheck control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cCheck As Global.Exact.Web.UI.Controls.ListViewCheckBoxColumn
    
    '''<summary>
    '''colCaption control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colCaption As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colDescription control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colDescription As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colType As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colParent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colParent As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colPage As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colPageType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colPageType As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''colEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colEnabled As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''Listviewcolumn1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Listviewcolumn1 As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''Listviewcolumn2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Listviewcolumn2 As Global.Exact.Web.UI.Controls.ListViewColumn
    
    '''<summary>
    '''errNoDataFound control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errNoDataFound As Global.Exact.Web.UI.Controls.BCErrorMessages
End Class
