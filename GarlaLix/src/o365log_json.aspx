<%@ Page Inherits="GarlaLix.GarlaLixLogJson" %>
<!DOCTYPE html>
<html>
<head><title>Easy Office365 - JSON</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="RecordID" runat="server" Hidden="true" />
<ex:InputField ID="IsEmail" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Office365" CaptionSuffix=":JSON">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnClose" runat="server" Caption="Close" Script="SysCloseModalPopup()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csJsonSent" runat="server" Caption="Sent">
        <ex:CardField ID="cfJsonSent" runat="server" Caption="JSON">
          <ex:MemoField ID="JsonSent" runat="server" />
        </ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csJsonReceived" runat="server" Caption="Received">
        <ex:CardField ID="cfJsonReceived" runat="server" Caption="JSON">
          <ex:MemoField ID="JsonReceived" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
