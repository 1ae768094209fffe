<%@ Page Inherits="RalnoNo.RalnoNoSynergyIntegrationDef" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Integration definition</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="bca_Insert" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoIntegrationPageDefs" ErrorMessages="errMsg" />
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crDef" runat="server">
    <ex:CardColumn ID="ccDef" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfIntegrationID" runat="server" Caption="Integration">
          <ex:Literal ID="IntegrationIDTitle" runat="server" />
          <ex:InputField ID="IntegrationID" runat="server" Hidden="true" />
        </ex:CardField>
        <ex:CardField ID="cfDefID" runat="server" Caption="Definition"><ex:ComboBox ID="DefID" runat="server" onchange="SysSubmit()" /></ex:CardField>
        <ex:CardField ID="cfColumnID" runat="server" Caption="Key column"><ex:ComboBox ID="ColumnID" runat="server" onchange="document.getElementById('DefColumnName').value = this.value" /></ex:CardField>
        <ex:CardField ID="cfDefColumnName" runat="server" Caption="Column name"><ex:InputField ID="DefColumnName" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDefColumnType" runat="server" Caption="Column type" Visible="false"><ex:ComboBox ID="DefColumnType" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
