<%@ Page Inherits="GarlaLix.GarlaLixHtml" %>
<!DOCTYPE html>
<html>
<head><title>Easy Office365 - Outlook body</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="RequestID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Office365">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnClose" runat="server" Caption="Close" Script="SysCloseModalPopup()" />
  </ex:ButtonBar>
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csHtml" runat="server">
        <ex:CardField ID="cfHtml" runat="server">
          <asp:PlaceHolder ID="phHtml" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
