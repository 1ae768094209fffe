<%@ Page Inherits="GarlaLix.GarlaLixRun" %>
<!DOCTYPE html>
<html>
<head><title>Easy Office365 - Run</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Office365" CaptionSuffix=":Run">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRun" runat="server" Caption="Run" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="GarlaLixSettingsCalendar.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" Mode="Information" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csRun" runat="server" Caption="Run">
        <ex:CardField ID="cfRunCalendarCategories" runat="server" Caption="Calendar" CaptionSuffix=":Categories">
          <ex:CheckBox ID="RunCalendarCategories" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfRunSendEvents" runat="server" Caption="Synchronise calendar">
          <ex:CheckBox ID="RunSendEvents" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfRunEmail" runat="server" Caption="Synchronise e-mail">
          <ex:CheckBox ID="RunEmail" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
