<%@ Page Inherits="RalnoNo.RalnoNoDefinitionListSelection" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - List parameter</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnSaveNew" runat="server" Caption="Save + New" Action="SaveNew" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefListSelection" ErrorMessages="errmsg" />
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfList" runat="server" Caption="List"><ex:InputField ID="ListIDName" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfDefColumnID" runat="server" Caption="Definition column"><ex:ComboBox ID="DefColumnID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfListColumnID" runat="server" Caption="List column"><ex:ComboBox ID="ListColumnID" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
