<%@ Page Inherits="RalnoNo.RalnoNoSynergyIntegrations" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Synergy integrations</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy WordMerge" CaptionSuffix=":Synergy integrations">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderButton ID="hbExcel" runat="server" />
    <ex:HeaderButton ID="hbPrint" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNew" runat="server" Caption="New" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crFilter" runat="server">
    <ex:CardColumn ID="ccFilter" runat="server">
      <ex:CardSection ID="csFilter" runat="server">
        <ex:CardField ID="cfPageID" runat="server" Caption="Page"><ex:ComboBox ID="PageID" runat="server" onchange="SysSubmit()" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server" />
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
