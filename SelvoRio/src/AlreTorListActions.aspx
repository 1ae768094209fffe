<%@ Page Inherits="SelvoRio.AlreTorListActions" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Bulk actions</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="EasyListID" runat="server" Hidden="true" />
<ex:InputField ID="ChangeState" runat="server" Hidden="true" />
<ex:InputField ID="MoveDirection" runat="server" Hidden="true" />
<ex:InputField ID="MoveID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy List">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNew" runat="server" Caption="New" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" Script="history.back()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCErrorMessages ID="errEasyVerify" runat="server" Mode="Information" />
  <ex:CardRow ID="crData" runat="server">
    <ex:CardColumn ID="ccData" runat="server">
      <ex:CardListView ID="csActions" runat="server" Caption="Bulk actions">
        <ex:ListView ID="List" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
          <ex:ListViewColumn ID="colCaption" runat="server" Caption="Caption" />
          <ex:ListViewColumn ID="colProcedure" runat="server" Caption="Stored procedure" />
          <ex:ListViewColumn ID="colTables" runat="server" Caption="Execute tables" />
          <ex:ListViewColumn ID="colParams" runat="server" Caption="Parameters" />
          <ex:ListViewColumn ID="colEnabled" runat="server" Caption="Enabled" />
          <ex:ListViewColumn ID="colUp" runat="server" />
          <ex:ListViewColumn ID="colDown" runat="server" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
