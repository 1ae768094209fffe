<%@ Page Inherits="SelmeRo.Synergy.SelmeRoDossierError" %>
<!DOCTYPE html>
<html>
<head><title>SelmeRo - Failed sends</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="SendHID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="SelmeRo" CaptionSuffix=":Failed sends">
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
    <ex:ListViewColumn ID="colError" runat="server" Caption="Error" />
    <ex:ListViewColumn ID="colEmployee" runat="server" Caption="Employee" />
  </ex:ListView>
</ex:CardControl>
</form>
</body>
</html>
