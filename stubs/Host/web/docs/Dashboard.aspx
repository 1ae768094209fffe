<%@ Page Inherits="Host.Dashboard" %>
<!DOCTYPE html>
<html>
<head><title>Host - dashboard</title></head>
<body>
<form id="Baco" runat="server">
  <h1>Dashboard</h1>
  <asp:PlaceHolder ID="phWebParts" runat="server" />
  <p>Add a web part: <asp:PlaceHolder ID="phAdd" runat="server" /> <button type="button" onclick="SysSubmit()">Add</button></p>
</form>
</body>
</html>
