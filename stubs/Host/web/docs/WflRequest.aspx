<%@ Page Inherits="Host.WflRequest" %>
<!DOCTYPE html>
<html>
<head><title>Host - request</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Request" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="Request" ErrorMessages="errMsg" />
  <div class="ScrollableContent">
    <ex:CardField ID="cfEmpID" runat="server" Caption="Employee"><ex:InputField ID="EmpID" runat="server" /></ex:CardField>
    <ex:CardField ID="cfType" runat="server" Caption="Type"><ex:InputField ID="Type" runat="server" /></ex:CardField>
    <ex:CardField ID="cfDescription" runat="server" Caption="Description"><ex:InputField ID="Description" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_03" runat="server" Caption="Project code"><ex:InputField ID="FreeTextField_03" runat="server" /></ex:CardField>
    <ex:CardField ID="cfRequestComments" runat="server" Caption="Comments"><ex:MemoField ID="RequestComments" runat="server" /></ex:CardField>
    <ex:InputField ID="RequestID" runat="server" Hidden="true" />
    <ex:CardField ID="cfXmlData" runat="server" Caption="Table (XML)"><ex:MemoField ID="XmlData" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_01" runat="server" Caption="Free text 1"><ex:InputField ID="FreeTextField_01" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_02" runat="server" Caption="Free text 2"><ex:InputField ID="FreeTextField_02" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_04" runat="server" Caption="Free text 4"><ex:InputField ID="FreeTextField_04" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_05" runat="server" Caption="Free text 5"><ex:InputField ID="FreeTextField_05" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_06" runat="server" Caption="Free text 6"><ex:InputField ID="FreeTextField_06" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_07" runat="server" Caption="Free text 7"><ex:InputField ID="FreeTextField_07" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_08" runat="server" Caption="Free text 8"><ex:InputField ID="FreeTextField_08" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_09" runat="server" Caption="Free text 9"><ex:InputField ID="FreeTextField_09" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_10" runat="server" Caption="Free text 10"><ex:InputField ID="FreeTextField_10" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeTextField_11" runat="server" Caption="Free text 11"><ex:InputField ID="FreeTextField_11" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeBoolField_01" runat="server" Caption="Free yes/no 1"><ex:CheckBox ID="FreeBoolField_01" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeBoolField_02" runat="server" Caption="Free yes/no 2"><ex:CheckBox ID="FreeBoolField_02" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeBoolField_03" runat="server" Caption="Free yes/no 3"><ex:CheckBox ID="FreeBoolField_03" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeBoolField_04" runat="server" Caption="Free yes/no 4"><ex:CheckBox ID="FreeBoolField_04" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeBoolField_05" runat="server" Caption="Free yes/no 5"><ex:CheckBox ID="FreeBoolField_05" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeIntField_01" runat="server" Caption="Free number 1">
      <ex:ComboBox ID="FreeIntField_01" runat="server"><ex:ListItem Value="1" Caption="1" /><ex:ListItem Value="0" Caption="0" /></ex:ComboBox>
    </ex:CardField>
    <ex:CardField ID="cfFreeIntField_02" runat="server" Caption="Free number 2"><ex:InputField ID="FreeIntField_02" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeIntField_03" runat="server" Caption="Free number 3"><ex:InputField ID="FreeIntField_03" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeIntField_04" runat="server" Caption="Free number 4"><ex:InputField ID="FreeIntField_04" runat="server" /></ex:CardField>
    <ex:CardField ID="cfFreeIntField_05" runat="server" Caption="Free number 5"><ex:InputField ID="FreeIntField_05" runat="server" /></ex:CardField>
  </div>
  <table class="WorkflowBlock"><tr><td>Workflow</td></tr></table>
</ex:CardControl>
</form>
</body>
</html>
