<%@ Page Inherits="SelmeRo.Synergy.SelmeRoDossierSend" %>
<!DOCTYPE html>
<html>
<head><title>SelmeRo - Send dossiers</title>
<script>function SendDossier(hid) { SysSet('SendHID', hid); SysSubmit(); }</script></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="SendHID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="SelmeRo" CaptionSuffix=":Send dossiers">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNew" runat="server" Caption="New" navigateURL="SelmeRoCreate.aspx" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:ListView ID="lvRequestDossiers" runat="server" Visible="false" GetDataMethod="RequestDossiers_OnGetData">
    <ex:ListViewColumn ID="colID" runat="server" Caption="ID" />
    <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
    <ex:ListViewColumn ID="colSignersCount" runat="server" Caption="Signers" />
    <ex:ListViewColumn ID="colDocuments" runat="server" Caption="Documents" />
    <ex:ListViewColumn ID="colAttachmentTerms" runat="server" Caption="Terms and conditions" />
    <ex:ListViewColumn ID="colAttachmentCount" runat="server" Caption="Attachments" />
    <ex:ListViewColumn ID="colSend" runat="server" Caption="Send" />
  </ex:ListView>
</ex:CardControl>
</form>
</body>
</html>
