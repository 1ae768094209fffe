<%@ Page Inherits="SelvoRio.AlreTorListAction" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Bulk action</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="ParamNames" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnSaveNew" runat="server" Caption="Save + New" Action="SaveNew" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" Script="history.back()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="AlreTorListActions" ErrorMessages="errMsg" />
  <ex:InputField ID="EasyListID" runat="server" Hidden="true" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csButton" runat="server" Caption="Button">
        <ex:CardField ID="cfCaption" runat="server" Caption="Caption"><ex:InputField ID="Caption" runat="server" /></ex:CardField>
        <ex:CardField ID="cfCaptionID" runat="server" Caption="Caption term ID"><ex:InputField ID="CaptionID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfCaptionSuffix" runat="server" Caption="Caption suffix"><ex:InputField ID="CaptionSuffix" runat="server" /></ex:CardField>
        <ex:CardField ID="cfCaptionSuffixID" runat="server" Caption="Caption suffix term ID"><ex:InputField ID="CaptionSuffixID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfSortOrder" runat="server" Caption="Sort order"><ex:InputField ID="SortOrder" runat="server" /></ex:CardField>
        <ex:CardField ID="cfEnabled" runat="server" Caption="Enabled"><ex:CheckBox ID="Enabled" runat="server" /></ex:CardField>
        <ex:CardField ID="cfRoleIDs" runat="server" Caption="Roles"><ex:BrowseField ID="RoleIDs" runat="server" BrowserName="Roles" /></ex:CardField>
        <ex:CardField ID="cfConfirmText" runat="server" Caption="Confirm text"><ex:InputField ID="ConfirmText" runat="server" /></ex:CardField>
        <ex:CardField ID="cfConfirmTermID" runat="server" Caption="Confirm term ID"><ex:InputField ID="ConfirmTermID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfResultMessage" runat="server" Caption="Result message"><ex:InputField ID="ResultMessage" runat="server" /></ex:CardField>
        <ex:CardField ID="cfShowErrors" runat="server" Caption="Show errors"><ex:CheckBox ID="ShowErrors" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csExecute" runat="server" Caption="Execute">
        <ex:CardField ID="cfStoredProcedure" runat="server" Caption="Stored procedure"><ex:ComboBox ID="StoredProcedure" runat="server" AutoPostBack="true" /></ex:CardField>
        <ex:CardField ID="cfExecuteTable1" runat="server" Caption="Execute table 1"><ex:ComboBox ID="ExecuteTable1" runat="server" /></ex:CardField>
        <ex:CardField ID="cfExecuteTable2" runat="server" Caption="Execute table 2"><ex:ComboBox ID="ExecuteTable2" runat="server" /></ex:CardField>
        <ex:CardField ID="cfExecuteTable3" runat="server" Caption="Execute table 3"><ex:ComboBox ID="ExecuteTable3" runat="server" /></ex:CardField>
        <ex:CardField ID="cfExecuteTable4" runat="server" Caption="Execute table 4"><ex:ComboBox ID="ExecuteTable4" runat="server" /></ex:CardField>
        <ex:CardField ID="cfExecuteTable5" runat="server" Caption="Execute table 5"><ex:ComboBox ID="ExecuteTable5" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csParameters" runat="server" Caption="Parameters" />
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
