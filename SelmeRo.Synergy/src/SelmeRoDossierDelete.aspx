<%@ Page Inherits="SelmeRo.Synergy.SelmeRoDossierDelete" %>
<!DOCTYPE html>
<html>
<head><title>SelmeRo - Delete dossiers</title>
<script>function DeleteDossier(hid) { SysSet('DeleteHID', hid); SysSet('CancelFirst', confirm('Cancel the dossier at the service first, and tell its signers?') ? 1 : 0); SysSubmit(); }</script></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DeleteHID" runat="server" Hidden="true" />
<ex:InputField ID="CancelFirst" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="SelmeRo" CaptionSuffix=":Delete dossiers">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:ListView ID="lvRequestDossiers" runat="server" Visible="false" GetDataMethod="RequestDossiers_OnGetData">
    <ex:ListViewColumn ID="colID" runat="server" Caption="ID" />
    <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
    <ex:ListViewColumn ID="colSignersCount" runat="server" Caption="Signers" />
    <ex:ListViewColumn ID="colSignees" runat="server" Caption="Signees" />
    <ex:ListViewColumn ID="colDeleye" runat="server" Caption="Delete" />
  </ex:ListView>
</ex:CardControl>
</form>
</body>
</html>
