<%@ Page Inherits="Host.DocView" %>
<!DOCTYPE html>
<html>
<head><title>Host - document</title></head>
<body>
<form id="Baco" runat="server">
  <h1>Document <asp:Label ID="lblSubject" runat="server" /></h1>
  <asp:PlaceHolder ID="phAttachments" runat="server" />
</form>
</body>
</html>
