<%@ Page Inherits="GarlaTor.GarlaTorCategories" %>
<!DOCTYPE html>
<html>
<head><title>Easy - Categories</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy" CaptionSuffix="-Categories" />
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNew" runat="server" Caption="New" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crData" runat="server">
    <ex:CardColumn ID="ccData" runat="server">
      <ex:CardListView ID="csCategories" runat="server" Caption="Categories">
        <ex:ListView ID="lst" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
