<%@ Page Inherits="GarlaTor.GarlaTorMessage" %>
<!DOCTYPE html>
<html>
<head><title>Easy Menu - Message</title></head>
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
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="GarlaTorMessages.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="GarlaTorMessages" ErrorMessages="errMsg" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csMessage" runat="server" Caption="Message">
        <ex:CardField ID="cfDescription" runat="server" Caption="Description">
          <ex:InputField ID="Description" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfActive" runat="server" Caption="Active">
          <ex:CheckBox ID="Active" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfMessage" runat="server" Caption="Message">
          <ex:MemoField ID="Message" runat="server" />
          <asp:PlaceHolder ID="MessageExample" runat="server" />
          <asp:PlaceHolder ID="MessageExampleText" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfStartDate" runat="server" Caption="Start date">
          <ex:DateField ID="StartDate" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfEndDate" runat="server" Caption="End date">
          <ex:DateField ID="EndDate" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
