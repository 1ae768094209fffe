<%@ Page Inherits="SelvoRio.AlreTorListBulk" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Bulk action</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
</form>
</body>
</html>
