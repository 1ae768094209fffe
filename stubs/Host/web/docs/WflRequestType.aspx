<%@ Page Inherits="Host.WflRequestType" %>
<!DOCTYPE html>
<html>
<head><title>Host - request type</title></head>
<body>
<form id="Baco" runat="server">
  <h1>Request type</h1>
  <ex:InputField ID="RequestTypeID" runat="server" Hidden="true" />
  <ex:CardListView ID="clvFields" runat="server" Caption="Fields">
    <ex:ListView ID="FieldList" runat="server" OnGetData="FieldList_OnGetData">
      <ex:ListViewColumn ID="colPosition" runat="server" Caption="Position" />
      <ex:ListViewColumn ID="colFieldID" runat="server" Caption="Field" />
      <ex:ListViewColumn ID="colDefault" runat="server" Caption="Default" />
    </ex:ListView>
  </ex:CardListView>
</form>
</body>
</html>
