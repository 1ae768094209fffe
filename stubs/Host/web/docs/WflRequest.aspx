<%@ Page Inherits="Host.WflRequest" %>
<!DOCTYPE html>
<html>
<head><title>Host - Request</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Request" />
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnEdit" runat="server" Caption="Edit" Action="Save" />
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnSubmit" runat="server" Caption="Submit" Action="Save" />
    <ex:Button ID="btnApprove" runat="server" Caption="Approve" Script="SysSet('Status','1');SysSet('BCAction','Save');SysSubmit()" />
    <ex:Button ID="btnRealize" runat="server" Caption="Realize" Script="SysSet('Status','4');SysSet('BCAction','Save');SysSubmit()" />
    <ex:Button ID="btnReject" runat="server" Caption="Reject" Script="SysSet('Status','2');SysSet('BCAction','Save');SysSubmit()" />
    <ex:Button ID="btnReopen" runat="server" Caption="Reopen" Script="SysSet('Status','0');SysSet('BCAction','Save');SysSubmit()" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnCopy" runat="server" Caption="Copy" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="Request" ErrorMessages="errMsg" ListPage="TopMenu.aspx" />
  <ex:InputField ID="RequestID" runat="server" Hidden="true" />
  <ex:InputField ID="Type" runat="server" Hidden="true" />
  <ex:InputField ID="Status" runat="server" Hidden="true" />
  <div class="ScrollableContent">
    <ex:CardSection ID="csFields" runat="server" />
    <ex:CardField ID="cfXmlData" runat="server" Caption="Table (XML)"><ex:MemoField ID="XmlData" runat="server" /></ex:CardField>
  </div>
  <table class="WorkflowBlock"><tr><td>Workflow</td></tr></table>
</ex:CardControl>
</form>
</body>
</html>
