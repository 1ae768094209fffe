<%@ Page Inherits="GarlaLix.GarlaLixInitialSynch" %>
<!DOCTYPE html>
<html>
<head><title>Easy Office365 - Initial synchronisation</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Office365" CaptionSuffix=":Initial synchronisation" />
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnUpdate" runat="server" Caption="Bijwerken verzoeken" Script="SysSet('Action','1');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="GarlaLixSettingsCalendar.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" Mode="Information" />
</ex:CardControl>
</form>
</body>
</html>
