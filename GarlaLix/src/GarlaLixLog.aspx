<%@ Page Inherits="GarlaLix.GarlaLixLog" %>
<!DOCTYPE html>
<html>
<head><title>Easy Office365 - Log</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="RequestID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Office365" CaptionSuffix=":Log">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardListView ID="csLog" runat="server" Caption="Log">
        <ex:ListView ID="lstLog" runat="server" OnQuery="lstLog_OnQuery" OnGetData="lstLog_OnGetData">
          <ex:ListViewColumn ID="colSysCreated" runat="server" Caption="Created" />
          <ex:ListViewColumn ID="colEmail" runat="server" Caption="E-mail" />
          <ex:ListViewColumn ID="colDirection" runat="server" Caption="Direction" />
          <ex:ListViewColumn ID="colAction" runat="server" Caption="Action" />
          <ex:ListViewColumn ID="colSuccess" runat="server" Caption="Success" />
          <ex:ListViewColumn ID="colView" runat="server" Caption="View" />
          <ex:ListViewColumn ID="colError" runat="server" Caption="Error" />
        </ex:ListView>
      </ex:CardListView>
      <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
