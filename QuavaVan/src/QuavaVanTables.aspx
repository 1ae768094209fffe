<%@ Page Inherits="QuavaVan.QuavaVanTables" %>
<!DOCTYPE html>
<html>
<head><title>Easy Verify - Tables</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Verify" CaptionSuffix=":Tables" />
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNew" runat="server" Caption="New" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="QuavaVanVerifications.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crData" runat="server">
    <ex:CardColumn ID="ccData" runat="server">
      <ex:CardListView ID="csTables" runat="server" Caption="Tables">
        <ex:ListView ID="lst" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
          <ex:ListViewColumn ID="colTable" runat="server" Caption="Table" />
        </ex:ListView>
      </ex:CardListView>
      <ex:BCErrorMessages ID="errNoDataFound" runat="server" />
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
