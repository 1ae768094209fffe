<%@ Page Inherits="RalnoNo.RalnoNoGroups" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Definition groups</title></head>
<body>
<form id="Baco" runat="server">
<ex:Header ID="hdr" runat="server">
  <ex:HeaderButton ID="hbFavorite" runat="server" />
  <ex:HeaderButton ID="hbExcel" runat="server" />
  <ex:HeaderButton ID="hbPrint" runat="server" />
</ex:Header>
<ex:ButtonBar ID="btnBar" runat="server">
  <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
  <ex:Button ID="btnNew" runat="server" Caption="New" navigateURL="RalnoNoGroup.aspx?BCAction=0" />
  <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
  <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
</ex:ButtonBar>
<ex:BCErrorMessages ID="errMsg" runat="server" />
<ex:BCDataList ID="bc" runat="server" Entity="RalnoNoGroups" />
<ex:ListView ID="List" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
  <ex:ListViewCheckBoxColumn ID="cCheck" runat="server" />
  <ex:ListViewColumn ID="colDisplayOrder" runat="server" Caption="Order" />
  <ex:ListViewColumn ID="colTitle" runat="server" Caption="Title" />
  <ex:ListViewColumn ID="colHID" runat="server" Caption="ID" />
</ex:ListView>
<ex:BCErrorMessages ID="errNoDataFound" runat="server" />
</form>
</body>
</html>
