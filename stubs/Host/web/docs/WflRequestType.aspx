<%@ Page Inherits="Host.WflRequestType" %>
<!DOCTYPE html>
<html>
<head><title>Host - request type</title></head>
<body>
<form id="Baco" runat="server">
  <ex:BCDataSource ID="bc" runat="server" Entity="RequestType" ErrorMessages="ErrorMsg" />
  <h1>Request type</h1>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:InputField ID="RequestTypeID" runat="server" Hidden="true" />
  <ex:TabPage ID="tabGeneral" runat="server" Caption="General">
    <table id="tblGeneral" runat="server">
      <tr><td>Description</td><td><ex:InputField ID="Description" runat="server" /></td></tr>
      <tr><td>Main type</td><td><ex:InputField ID="MainType" runat="server" /></td></tr>
      <tr><td>Use in calendar</td><td><ex:CheckBox ID="UseInCalendar" runat="server" /></td></tr>
    </table>
  </ex:TabPage>
  <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
  <ex:CardListView ID="clvFields" runat="server" Caption="Fields">
    <ex:ListView ID="FieldList" runat="server" OnGetData="FieldList_OnGetData">
      <ex:ListViewColumn ID="colPosition" runat="server" Caption="Position" />
      <ex:ListViewColumn ID="colFieldID" runat="server" Caption="Field" />
      <ex:ListViewColumn ID="colDefault" runat="server" Caption="Default" />
    </ex:ListView>
  </ex:CardListView>
</form>
</body>
</html>
