<%@ Page Inherits="RalnoNo.RalnoNoDefinitionAction" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Action</title>
<script type="text/javascript">
function ShowInsert(field) { OpenModalWindow('RalnoNoDefinitionInsertTag.aspx?DefinitionID=' + encodeURIComponent(document.getElementById('DefinitionID').value) + '&Field=' + field, 400, 500); }
function RalnoNoRefresh() { SysSet('BCAction', 'Refresh'); SysSubmit(); }
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:InputField ID="DefinitionID" runat="server" Hidden="true" DataField="DefID" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="ReallyDelete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefActions" ErrorMessages="errMsg" />
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfDefinition" runat="server" Caption="Definition"><ex:InputField ID="DefIDTitle" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfTitle" runat="server" Caption="Title"><ex:InputField ID="ActionTitle" runat="server" DataField="Title" /></ex:CardField>
        <ex:CardField ID="cfDescription" runat="server" Caption="Description"><ex:MemoField ID="Description" runat="server" /></ex:CardField>
        <ex:CardField ID="cfActionOrder" runat="server" Caption="Order"><ex:ComboBox ID="ActionOrder" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csNET" runat="server" Caption=".NET">
        <ex:CardField ID="cfAssembly" runat="server" Caption="Assembly"><ex:ComboBox ID="Assembly" runat="server" onchange="RalnoNoRefresh()" /></ex:CardField>
        <ex:CardField ID="cfClassName" runat="server" Caption="Action">
          <ex:ComboBox ID="ClassName" runat="server" onchange="RalnoNoRefresh()" />
          <ex:InputField ID="ClassNameDescription" runat="server" Enabled="false" />
        </ex:CardField>
        <ex:CardField ID="cfMoment" runat="server" Caption="Moment"><ex:ComboBox ID="Moment" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csParams" runat="server" Caption="Parameters" />
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
