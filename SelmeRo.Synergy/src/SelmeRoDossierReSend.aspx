<%@ Page Inherits="SelmeRo.Synergy.SelmeRoDossierReSend" %>
<!DOCTYPE html>
<html>
<head><title>SelmeRo - Send reminders</title>
<script>function ReSendDossier(hid) { SysSet('ResendHID', hid); SysSubmit(); }</script></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="ResendHID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="SelmeRo" CaptionSuffix=":Send reminders">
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
    <ex:ListViewColumn ID="colStatus" runat="server" Caption="Status" />
    <ex:ListViewColumn ID="colStatusDate" runat="server" Caption="Status date" />
    <ex:ListViewColumn ID="colSignees" runat="server" Caption="Signees" />
    <ex:ListViewColumn ID="colUpdate" runat="server" Caption="" />
  </ex:ListView>
</ex:CardControl>
</form>
</body>
</html>
