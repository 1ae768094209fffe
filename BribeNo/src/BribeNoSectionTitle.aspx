<%@ Page Inherits="BribeNo.BribeNoSectionTitle" %>
<!DOCTYPE html>
<html>
<head><title>Easy Script - Title</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="SaveTitles" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Script="SysSet('SaveTitles','1');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" Script="SysCloseModalPopup()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardSection ID="csTitles" runat="server" Caption="Title">
    <asp:PlaceHolder ID="phLanguages" runat="server" />
  </ex:CardSection>
</ex:CardControl>
</form>
</body>
</html>
