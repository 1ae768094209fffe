Option Strict On
Option Explicit On


Partial Public Class SelmeRoDossierLogViewer

    '''<summary>
    '''Baco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Baco As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''hdr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdr As Global.Exact.Web.UI.Controls.Header

    '''<summary>
    '''Criteria control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Criteria As Global.Exact.Web.UI.Controls.Search

    '''<summary>
    '''searchbuttons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents searchbuttons As Global.Exact.Web.UI.Controls.SearchButtons

    '''<summary>
    '''sfsCriteria control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sfsCriteria As Global.Exact.Web.UI.Controls.SearchFields

    '''<summary>
    '''sfSent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sfSent As Global.Exact.Web.UI.Controls.SearchField

    '''<summary>
    '''StartDateSent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StartDateSent As Global.Exact.Web.UI.Controls.DateField

    '''<summary>
    '''StartTimeSent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StartTimeSent As Global.Exact.Web.UI.Controls.TimeField

    '''<summary>
    '''EndDateSent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EndDateSent As Global.Exact.Web.UI.Controls.DateField

    '''<summary>
    '''EndTimeSent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EndTimeSent As Global.Exact.Web.UI.Controls.TimeField

    '''<summary>
    '''sfResult control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sfResult As Global.Exact.Web.UI.Controls.SearchField

    '''<summary>
    '''Result control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Result As Global.Exact.Web.UI.Controls.ComboBox

    '''<summary>
    '''sfFinished control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sfFinished As Global.Exact.Web.UI.Controls.SearchField

    '''<summary>
    '''StartDateFinished control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StartDateFinished As Global.Exact.Web.UI.Controls.DateField

    '''<summary>
    '''StartTimeFinished control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StartTimeFinished As Global.Exact.Web.UI.Controls.TimeField

    '''<summary>
    '''EndDateFinished control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EndDateFinished As Global.Exact.Web.UI.Controls.DateField

    '''<summary>
    '''EndTimeFinished control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EndTimeFinished As Global.Exact.Web.UI.Controls.TimeField

    '''<summary>
    '''sfRequestHID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sfRequestHID As Global.Exact.Web.UI.Controls.SearchField

    '''<summary>
    '''RequestHID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RequestHID As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''sfDescription control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sfDescription As Global.Exact.Web.UI.Controls.SearchField

    '''<summary>
    '''DescriptionOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DescriptionOptions As Global.Exact.Web.UI.Controls.ImageButtonList

    '''<summary>
    '''Description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Description As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''sfDossierID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sfDossierID As Global.Exact.Web.UI.Controls.SearchField

    '''<summary>
    '''DossierID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DossierID As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''lvLog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lvLog As Global.Exact.Web.UI.Controls.ListView

    '''<summary>
    '''colID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colID As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colDescription control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colDescription As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colSent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colSent As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colFinished control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colFinished As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colCompleted control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colCompleted As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colRejected control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colRejected As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colDossierID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colDossierID As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colDocumentCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colDocumentCount As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colAttachmentCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colAttachmentCount As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colSMSCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colSMSCount As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colIDinCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colIDinCount As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colIDinCompleteCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents colIDinCompleteCount As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''ErrorMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorMsg As Global.Exact.Web.UI.Controls.BCErrorMessages
End Class
