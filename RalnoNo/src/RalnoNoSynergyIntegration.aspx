<%@ Page Inherits="RalnoNo.RalnoNoSynergyIntegration" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Synergy integration</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:InputField ID="DefIDDisabled" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="if (window.opener) window.opener.location.reload(); window.close()" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoIntegrationPages" ErrorMessages="errMsg" />
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crDef" runat="server">
    <ex:CardColumn ID="ccDef" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfPageID" runat="server" Caption="Page"><ex:ComboBox ID="PageID" runat="server" onchange="SysSubmit()" /></ex:CardField>
        <ex:CardField ID="cfCaption" runat="server" Caption="Label"><ex:InputField ID="Caption" runat="server" /></ex:CardField>
        <ex:CardField ID="cfCaptionTermID" runat="server" Caption="Term ID"><ex:InputField ID="CaptionTermID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDisplayOrder" runat="server" Caption="Position"><ex:ComboBox ID="DisplayOrder" runat="server" /></ex:CardField>
        <ex:CardField ID="cfButtonType" runat="server" Caption="Button type">
          <ex:ComboBox ID="ButtonType" runat="server" onchange="SysSubmit()" ListValues="select DatabaseChar, Description, TermID from DDTests where TableName = 'RalnoNoIntegrationPages' and FieldName = 'ButtonType' order by SeqNr" />
        </ex:CardField>
        <ex:CardField ID="cfShowAsButtons" runat="server" Caption="Show definitions as buttons"><ex:CheckBox ID="ShowAsButtons" runat="server" /></ex:CardField>
        <ex:CardField ID="cfActive" runat="server" Caption="Active"><ex:CheckBox ID="Active" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csQuery" runat="server" Caption="Show when">
        <ex:CardField ID="cfDisplayCriteria" runat="server" Caption="Criteria"><ex:MemoField ID="DisplayCriteria" runat="server" /></ex:CardField>
        <ex:CardField ID="cfMyWorkflow" runat="server" Caption="Only my workflow"><ex:CheckBox ID="MyWorkflow" runat="server" /></ex:CardField>
        <ex:CardField ID="cfSaveRequestFirst" runat="server" Caption="Save the request first"><ex:CheckBox ID="SaveRequestFirst" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csIntegration" runat="server" Caption="Definition">
        <ex:CardField ID="cfDefID" runat="server" Caption="Definition"><ex:ComboBox ID="DefID" runat="server" onchange="SysSubmit()" /></ex:CardField>
        <ex:CardField ID="cfColumnID" runat="server" Caption="Key column"><ex:ComboBox ID="ColumnID" runat="server" onchange="document.getElementById('DefColumnName').value = this.value" /></ex:CardField>
        <ex:CardField ID="cfDefColumnName" runat="server" Caption="Column name"><ex:InputField ID="DefColumnName" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDefColumnType" runat="server" Caption="Column type"><ex:ComboBox ID="DefColumnType" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardListView ID="csIntegrations" runat="server" Caption="Definitions">
        <ex:ListView ID="ListIntegrations" runat="server" OnQuery="ListIntegrationsOnQuery" OnGetData="ListIntegrationsOnGetData">
          <ex:ListViewColumn ID="colTitle" runat="server" Caption="Definition" />
          <ex:ListViewColumn ID="colStatus" runat="server" Caption="Status" />
          <ex:ListViewColumn ID="colColumn" runat="server" Caption="Key column" />
          <ex:Button ID="btnIntegrationsAdd" runat="server" Caption="Add" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
