<%@ Page Inherits="SelvoRio.AlreTorListTotals" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Totals</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="EasyListID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy List">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNewColumn" runat="server" Caption="New column" />
    <ex:Button ID="btnNewGroup" runat="server" Caption="New level" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" Script="history.back()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCErrorMessages ID="errWarnings" runat="server" Mode="Warning" />
  <ex:CardRow ID="crData" runat="server">
    <ex:CardColumn ID="ccData" runat="server">
      <ex:CardListView ID="csColumns" runat="server" Caption="Columns">
        <ex:ListView ID="ListColumns" runat="server" OnQuery="ListColumns_OnQuery" OnGetData="ListColumns_OnGetData">
          <ex:ListViewColumn ID="colColumn" runat="server" Caption="Column" />
          <ex:ListViewColumn ID="colAggregate" runat="server" Caption="Aggregate" />
          <ex:ListViewColumn ID="colIncludeNulls" runat="server" Caption="Count empty values" />
          <ex:ListViewColumn ID="colDecimals" runat="server" Caption="Decimals" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoColumns" runat="server" Mode="Information" />
      </ex:CardListView>
      <ex:CardListView ID="csGroups" runat="server" Caption="Levels">
        <ex:ListView ID="ListGroups" runat="server" OnQuery="ListGroups_OnQuery" OnGetData="ListGroups_OnGetData">
          <ex:ListViewColumn ID="colLevel" runat="server" Caption="Level" />
          <ex:ListViewColumn ID="colGroupColumn" runat="server" Caption="Group column" />
          <ex:ListViewColumn ID="colCaption" runat="server" Caption="Caption" />
          <ex:ListViewColumn ID="colShowCount" runat="server" Caption="Show count" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoGroups" runat="server" Mode="Information" />
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
