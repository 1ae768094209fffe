<%@ Page Inherits="SelmeRo.Synergy.SelmeRoRequestType" %>
<!DOCTYPE html>
<html>
<head><title>SelmeRo - Request types</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="SelmeRo" CaptionSuffix=":Request types">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnGenerate" runat="server" Caption="Generate" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="crRow1" runat="server">
    <ex:CardColumn ID="ccCol11" runat="server">
      <ex:CardSection ID="csSettings" runat="server" Caption="Settings">
        <ex:CardField ID="cfRequestRole" runat="server" Caption="Role"><ex:ComboBox ID="RequestRole" runat="server" /></ex:CardField>
        <ex:CardField ID="cfRequestCategory" runat="server" Caption="Category"><ex:ComboBox ID="RequestCategory" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
