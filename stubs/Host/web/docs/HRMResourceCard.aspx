<%@ Page Inherits="Host.HRMResourceCard" %>
<!DOCTYPE html>
<html>
<head><title>Host - HR resource card</title></head>
<body>
<form id="Baco" runat="server">
  <h1>Employee <asp:Label ID="lblName" runat="server" /></h1>
  <ex:ButtonBar ID="Buttonbar1" runat="server" />
  <div id="csPicture"></div>
  <asp:PlaceHolder ID="phCard" runat="server" />
</form>
</body>
</html>
