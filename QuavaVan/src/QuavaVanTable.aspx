<%@ Page Inherits="QuavaVan.QuavaVanTable" %>
<!DOCTYPE html>
<html>
<head><title>Easy Verify - Table</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Create" Script="SysSet('Action', '1'); SysSubmit();" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csRepository" runat="server" Caption="Table">
        <ex:CardField ID="cfComponent" runat="server" Caption="Business component">
          <ex:ComboBox ID="ComponentName" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfTable" runat="server" Caption="Table">
          <ex:InputField ID="Table" runat="server" ReadOnly="true" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
