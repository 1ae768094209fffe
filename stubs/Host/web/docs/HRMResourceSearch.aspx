<%@ Page Inherits="Exact.Web.UI.Page.Base" %>
<!DOCTYPE html>
<html>
<head><title>Host - people search</title></head>
<body>
<form id="Baco" runat="server">
  <h1>People</h1>
  <ex:SearchListView ID="List" runat="server" Sql="select res_id, fullname from humres order by res_id" />
</form>
</body>
</html>
