<%@ Page Inherits="Host.WflRequestField" %>
<!DOCTYPE html>
<html>
<head><title>Host - request field</title></head>
<body>
<form id="Baco" runat="server">
  <h1>Request field</h1>
  <ex:ButtonBar ID="btnBar" runat="server"><ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" /></ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="RequestField" ErrorMessages="errMsg" />
  <ex:CardField ID="cfPosition" runat="server" Caption="Position"><ex:InputField ID="Position" runat="server" /></ex:CardField>
  <ex:CardField ID="cfDefaultString" runat="server" Caption="Default"><ex:MemoField ID="DefaultString" runat="server" /></ex:CardField>
</form>
</body>
</html>
