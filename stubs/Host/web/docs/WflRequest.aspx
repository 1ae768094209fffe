<%@ Page Inherits="Host.WflRequest" %>
<!DOCTYPE html>
<html>
<head><title>Host - request</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Request" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="Request" ErrorMessages="errMsg" />
  <div class="ScrollableContent">
    <ex:CardField ID="cfEmpID" runat="server" Caption="Employee"><ex:InputField ID="EmpID" runat="server" /></ex:CardField>
    <ex:CardField ID="cfType" runat="server" Caption="Type"><ex:InputField ID="Type" runat="server" /></ex:CardField>
    <ex:CardField ID="cfDescription" runat="server" Caption="Description"><ex:InputField ID="Description" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_03" runat="server" Caption="Project code"><ex:InputField ID="FreeTextField_03" runat="server" /></ex:CardField>
    <ex:CardField ID="cfRequestComments" runat="server" Caption="Comments"><ex:MemoField ID="RequestComments" runat="server" /></ex:CardField>
  </div>
  <table class="WorkflowBlock"><tr><td>Workflow</td></tr></table>
</ex:CardControl>
</form>
</body>
</html>
