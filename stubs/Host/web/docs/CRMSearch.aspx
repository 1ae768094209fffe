<%@ Page Inherits="Host.CRMSearch" %>
<!DOCTYPE html>
<html>
<head><title>Host - account search</title></head>
<body>
<form id="Baco" runat="server">
<ex:Header ID="hdr" runat="server" Caption="Accounts" />
<ex:Search ID="Search" runat="server">
  <ex:CardField ID="cfName" runat="server" Caption="Name"><ex:InputField ID="Name" runat="server" /></ex:CardField>
  <ex:Button ID="btnSearch" runat="server" Caption="Search" />
  <ex:SearchButtons ID="SearchBtn" runat="server">
    <ex:Button ID="btnWordMerge" runat="server" Caption="Word merge" />
  </ex:SearchButtons>
  <ex:ListView ID="List" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
    <ex:SearchColumn ID="colCode" runat="server" Caption="Code" ColumnName="c.cmp_code" />
    <ex:SearchColumn ID="colName" runat="server" Caption="Name" ColumnName="c.cmp_name" />
    <ex:SearchColumn ID="colContact" runat="server" Caption="Contact" ColumnName="cn.fullname" />
  </ex:ListView>
</ex:Search>
</form>
</body>
</html>
