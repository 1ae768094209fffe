<%@ Page Inherits="Host.Dashboard" %>
<!DOCTYPE html>
<html>
<head><title>Host - dashboard</title></head>
<body>
<form id="Baco" runat="server">
  <h1>Dashboard</h1>
  <asp:PlaceHolder ID="phWebParts" runat="server" />
</form>
</body>
</html>
