Option Strict On
Option Explicit On


Partial Public Class SelmeRoDossierDelete

    '''<summary>
    '''Baco-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents Baco As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''DeleteHID-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents DeleteHID As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''CancelFirst-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents CancelFirst As Global.Exact.Web.UI.Controls.InputField

    '''<summary>
    '''Card-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents Card As Global.Exact.Web.UI.Controls.CardControl

    '''<summary>
    '''hdr-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents hdr As Global.Exact.Web.UI.Controls.Header

    '''<summary>
    '''hdrProps-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents hdrProps As Global.Exact.Web.UI.Controls.HeaderProperties

    '''<summary>
    '''btnBar-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents btnBar As Global.Exact.Web.UI.Controls.ButtonBar

    '''<summary>
    '''btnClose-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button

    '''<summary>
    '''btnRefresh-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents btnRefresh As Global.Exact.Web.UI.Controls.Button

    '''<summary>
    '''ErrorMsg-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents ErrorMsg As Global.Exact.Web.UI.Controls.BCErrorMessages

    '''<summary>
    '''lvRequestDossiers-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents lvRequestDossiers As Global.Exact.Web.UI.Controls.ListView

    '''<summary>
    '''colID-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents colID As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colDescription-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents colDescription As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colSignersCount-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents colSignersCount As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colSignees-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents colSignees As Global.Exact.Web.UI.Controls.ListViewColumn

    '''<summary>
    '''colDeleye-besturingselement.
    '''</summary>
    '''<remarks>
    '''Automatisch gegenereerd veld.
    '''Wijzig de veldverklaring van de besturingselementen.
    '''van het bestand Design vanuit het bestand code-achter.
    '''</remarks>
    Protected WithEvents colDeleye As Global.Exact.Web.UI.Controls.ListViewColumn
End Class
