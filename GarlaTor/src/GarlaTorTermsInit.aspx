<%@ Page Inherits="GarlaTor.GarlaTorTermsInit" %>
<!DOCTYPE html>
<html>
<head><title>Easy - Terms init</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy" CaptionSuffix=":Initialize terms">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnInit" runat="server" Caption="Initialize" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="crLanguages" runat="server">
    <ex:CardColumn ID="ccLanguages" runat="server">
      <ex:CardSection ID="csLanguages" runat="server" Caption="Languages">
        <ex:CardField ID="cfLanguages" runat="server" Caption="Languages">
          <ex:CheckBoxList ID="Languages" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
