<%@ Page Inherits="Host.WflRequest" %>
<!DOCTYPE html>
<html>
<head><title>Host - request</title></head>
<body>
<form id="Baco" runat="server">
  <ex:BCDataSource ID="bc" runat="server" Entity="Request" ErrorMessages="ErrorMsg" />
  <h1>Request</h1>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <table>
    <tr><td>Type</td><td><ex:InputField ID="Type" runat="server" /></td></tr>
    <tr><td>Employee</td><td><ex:InputField ID="EmployeeID" runat="server" /></td></tr>
    <tr><td>Description</td><td><ex:InputField ID="Description" runat="server" /></td></tr>
    <tr><td>Start</td><td><ex:InputField ID="StartDate" runat="server" /></td></tr>
    <tr><td>End</td><td><ex:InputField ID="EndDate" runat="server" /></td></tr>
    <tr><td>Status</td><td><ex:InputField ID="Status" runat="server" /></td></tr>
    <tr><td>Location</td><td><ex:InputField ID="FreeTextField_01" runat="server" /></td></tr>
    <tr><td>Contact</td><td><ex:InputField ID="CustomerContactID" runat="server" /></td></tr>
    <tr><td>Comments</td><td><ex:MemoField ID="RequestComments" runat="server" /></td></tr>
  </table>
  <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
  <table class="WorkflowBlock"><tr><td>Workflow</td></tr></table>
</form>
</body>
</html>
