<%@ Page Inherits="SelvoRio.SelvoRioettings" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Settings</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy List" CaptionSuffix=":Settings">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnEdit" runat="server" Caption="Edit" Script="SysSet('Action','1');SysSubmit()" />
    <ex:Button ID="btnSave" runat="server" Caption="Save" Script="SysSet('Action','2');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csRequestType" runat="server" Caption="Easy List">
        <ex:CardField ID="cfRequestType" runat="server" Caption="Request type"><ex:BrowseField ID="RequestType" runat="server" BrowserName="RequestTypes" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
