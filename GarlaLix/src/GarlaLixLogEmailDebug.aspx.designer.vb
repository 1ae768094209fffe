Partial Public Class GarlaLixLogEmailDebug

    '''<summary>
    '''ExactCSS control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExactCSS As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''RequestID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RequestID As Global.Exact.Web.UI.Controls.InputField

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
    '''btnRefresh control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRefresh As Global.Exact.Web.UI.Controls.Button

    '''<summary>
    '''ErrorMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorMsg As Global.Exact.Web.UI.Controls.BCErrorMessages

    '''<summary>
    '''ccFilter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccFilter As Global.Exact.Web.UI.Controls.CardRow

    '''<summary>
    '''crFilter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crFilter1 As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csFilter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csFilter1 As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfFilterSysCreated control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterSysCreated As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''FilterSysCreated control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterSysCreated As Global.Exact.Web.UI.Controls.DateRange

    '''<summary>
    '''cfFilterSubject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterSubject As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''FilterSubject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterSubject As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''crFilter2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents crFilter2 As Global.Exact.Web.UI.Controls.CardColumn

    '''<summary>
    '''csFilter2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csFilter2 As Global.Exact.Web.UI.Controls.CardSection

    '''<summary>
    '''cfFilterUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterUser As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''FilterUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterUser As Global.Exact.Web.UI.Controls.ComboBox

    '''<summary>
    '''cfFilterDirection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cfFilterDirection As Global.Exact.Web.UI.Controls.CardField

    '''<summary>
    '''FilterDirection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FilterDirection As Global.Exact.Web.UI.Controls.ComboBox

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
    '''csLog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents csLog As Global.Exact.Web.UI.Controls.CardListView

    '''<summary>
    '''lstLog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstLog As Global.Exact.Web.UI.Controls.ListView

    '''<summary>
    '''colEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colEmail As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colDirection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colDirection As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colSubject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colSubject As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colMessage As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colDocument As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colRequest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colRequest As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colSysCreated control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colSysCreated As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colView control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colView As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''errNoDataFound control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errNoDataFound As Global.Exact.Web.UI.Controls.BCErrorMessages
End Class
