<%@ Page Inherits="Host.SysDelegation" %>
<!DOCTYPE html>
<html>
<head><title>Host - delegation</title></head>
<body>
<form id="Baco" runat="server">
  <h1>Delegation</h1>
  <p><asp:Label ID="lblState" runat="server" /></p>
  <button type="button" onclick="SysSet('EndDelegation','1');SysSubmit()">End impersonation</button>
</form>
</body>
</html>
