<%@ Page Inherits="Host.TopMenu" %>
<!DOCTYPE html>
<html>
<head><title>Host - top menu</title></head>
<body id="BodyTopMenu" runat="server">
<form id="Baco" runat="server">
  <div class="menuToolbar">
    <div class="menuToolbarColMessage"></div>
    <div class="menuToolbarColMenu"><asp:PlaceHolder ID="phMenu" runat="server" /></div>
    <div class="menuToolbarColAdmin"><asp:PlaceHolder ID="phAdminMenu" runat="server" /></div>
  </div>
  <p><a href="HRMResourceCard.aspx?ID=2">HR card of employee 2</a> <a href="HRMResourceSearch.aspx">People search</a> <a href="SysDelegation.aspx">Delegation</a></p>
</form>
</body>
</html>
