<%@ Page Inherits="GarlaLix.GarlaLixLogEmailDebug" %>
<!DOCTYPE html>
<html>
<head><title>Easy Office365 - E-mail debug log</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="RequestID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Office365" CaptionSuffix=":E-mail debug log">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="GarlaLixSettingsEmail.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="ccFilter" runat="server">
    <ex:CardColumn ID="crFilter1" runat="server">
      <ex:CardSection ID="csFilter1" runat="server" Caption="Filter">
        <ex:CardField ID="cfFilterSysCreated" runat="server" Caption="Created">
          <ex:DateRange ID="FilterSysCreated" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFilterSubject" runat="server" Caption="Subject">
          <ex:InputField ID="FilterSubject" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="crFilter2" runat="server">
      <ex:CardSection ID="csFilter2" runat="server">
        <ex:CardField ID="cfFilterUser" runat="server" Caption="User">
          <ex:ComboBox ID="FilterUser" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFilterDirection" runat="server" Caption="Direction">
          <ex:ComboBox ID="FilterDirection" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardListView ID="csLog" runat="server" Caption="Log">
        <ex:ListView ID="lstLog" runat="server" OnQuery="lstLog_OnQuery" OnGetData="lstLog_OnGetData">
          <ex:ListViewColumn ID="colEmail" runat="server" Caption="E-mail" />
          <ex:ListViewColumn ID="colDirection" runat="server" Caption="Direction" />
          <ex:ListViewColumn ID="colSubject" runat="server" Caption="Subject" />
          <ex:ListViewColumn ID="colMessage" runat="server" Caption="Message" />
          <ex:ListViewColumn ID="colDocument" runat="server" Caption="Document" />
          <ex:ListViewColumn ID="colRequest" runat="server" Caption="Request" />
          <ex:ListViewColumn ID="colSysCreated" runat="server" Caption="Created" />
          <ex:ListViewColumn ID="colView" runat="server" Caption="View" />
        </ex:ListView>
      </ex:CardListView>
      <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
