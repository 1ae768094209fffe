<%@ Page Inherits="SelvoRio.AlreTorListTotalGroup" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Total level</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnSaveNew" runat="server" Caption="Save + New" Action="SaveNew" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCErrorMessages ID="errInfo" runat="server" Mode="Information" />
  <ex:BCDataSource ID="bc" runat="server" Entity="AlreTorListTotalGroups" ErrorMessages="errMsg" />
  <ex:InputField ID="EasyListID" runat="server" Hidden="true" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGroup" runat="server" Caption="Level">
        <ex:CardField ID="cfLevel" runat="server" Caption="Level"><ex:ComboBox ID="Level" runat="server" /></ex:CardField>
        <ex:CardField ID="cfColumnNr" runat="server" Caption="Group column"><ex:ComboBox ID="ColumnNr" runat="server" /></ex:CardField>
        <ex:CardField ID="cfCaption" runat="server" Caption="Caption"><ex:InputField ID="Caption" runat="server" /></ex:CardField>
        <ex:CardField ID="cfCaptionID" runat="server" Caption="Caption term ID"><ex:InputField ID="CaptionID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfShowCount" runat="server" Caption="Show count"><ex:CheckBox ID="ShowCount" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
