<%@ Page Inherits="SelvoRio.AlreTorListParamsCallback" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Callback</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
<ex:CallBackList ID="cbx" runat="server" OnGetData="OnGetData" />
</form>
</body>
</html>
