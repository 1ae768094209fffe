Option Strict On
Option Explicit On

Partial Public Class AlreTorListTotals

	'''<summary>
	'''EasyListID control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents EasyListID As Global.Exact.Web.UI.Controls.InputField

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
	'''btnRefresh control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnRefresh As Global.Exact.Web.UI.Controls.Button

	'''<summary>
	'''btnNewColumn control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnNewColumn As Global.Exact.Web.UI.Controls.Button

	'''<summary>
	'''btnNewGroup control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnNewGroup As Global.Exact.Web.UI.Controls.Button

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
	'''errWarnings control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents errWarnings As Global.Exact.Web.UI.Controls.BCErrorMessages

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
	'''csColumns control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents csColumns As Global.Exact.Web.UI.Controls.CardListView

	'''<summary>
	'''ListColumns control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ListColumns As Global.Exact.Web.UI.Controls.ListView

	'''<summary>
	'''colColumn control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents colColumn As Global.Exact.Web.UI.Controls.ListViewColumn

	'''<summary>
	'''colAggregate control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents colAggregate As Global.Exact.Web.UI.Controls.ListViewColumn

	'''<summary>
	'''colIncludeNulls control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents colIncludeNulls As Global.Exact.Web.UI.Controls.ListViewColumn

	'''<summary>
	'''colDecimals control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents colDecimals As Global.Exact.Web.UI.Controls.ListViewColumn

	'''<summary>
	'''errNoColumns control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents errNoColumns As Global.Exact.Web.UI.Controls.BCErrorMessages

	'''<summary>
	'''csGroups control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents csGroups As Global.Exact.Web.UI.Controls.CardListView

	'''<summary>
	'''ListGroups control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ListGroups As Global.Exact.Web.UI.Controls.ListView

	'''<summary>
	'''colLevel control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents colLevel As Global.Exact.Web.UI.Controls.ListViewColumn

	'''<summary>
	'''colGroupColumn control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents colGroupColumn As Global.Exact.Web.UI.Controls.ListViewColumn

	'''<summary>
	'''colCaption control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents colCaption As Global.Exact.Web.UI.Controls.ListViewColumn

	'''<summary>
	'''colShowCount control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents colShowCount As Global.Exact.Web.UI.Controls.ListViewColumn

	'''<summary>
	'''errNoGroups control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents errNoGroups As Global.Exact.Web.UI.Controls.BCErrorMessages
End Class
