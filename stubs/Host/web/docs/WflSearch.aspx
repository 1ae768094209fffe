<%@ Page Inherits="Host.WflSearch" %>
<!DOCTYPE html>
<html>
<head><title>Host - request search</title></head>
<body>
<form id="Baco" runat="server">
<ex:Header ID="hdrSrch" runat="server" Caption="Requests" />
<ex:Search ID="Search" runat="server">
  <ex:CardField ID="cfDescription" runat="server" Caption="Description"><ex:InputField ID="Description" runat="server" /></ex:CardField>
  <ex:Button ID="btnSearch" runat="server" Caption="Search" />
  <ex:SearchButtons ID="SearchBtn" runat="server">
    <ex:Button ID="btnWordMerge" runat="server" Caption="Word merge" />
  </ex:SearchButtons>
  <ex:ListView ID="List" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
    <ex:SearchColumn ID="colID" runat="server" Caption="ID" ColumnName="rq.ID" />
    <ex:SearchColumn ID="colDescription" runat="server" Caption="Description" ColumnName="rq.Description" />
    <ex:SearchColumn ID="colResource" runat="server" Caption="Resource" ColumnName="rq.EmpID,h.fullname" />
  </ex:ListView>
</ex:Search>
</form>
</body>
</html>
