<%@ Page Inherits="QuavaVan.QuavaVanVerification" EnableViewState="false" %>
<!DOCTYPE html>
<html>
<head><title>Easy Verify - Verification</title>
<script type="text/javascript">
  // Puts "@<prop>" of the chosen property at the end of a field's text.
  function InsertProp(combo, field) {
    var c = document.getElementById(combo), f = document.getElementById(field);
    if (c && f && c.value && c.value != '0') { f.value += '@' + c.value; }
  }
  // Opens the property picker of the rule's page for a parameter field.
  function ShowInsert(field) {
    window.open('QuavaVanInsertProp.aspx?PageID=' + encodeURIComponent(document.getElementById('PageID').value) +
      '&Action=' + encodeURIComponent(document.getElementById('Action').value) + '&Field=' + encodeURIComponent(field), 'QuavaVanInsertProp', 'width=600,height=600');
  }
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="MakeCopy" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnSaveNew" runat="server" Caption="Save + New" Action="SaveNew" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnCopy" runat="server" Caption="Copy" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="QuavaVanVerifications" ErrorMessages="errMsg" />
  <ex:CardRow ID="cr1" runat="server">
    <ex:CardColumn ID="cr1cc1" runat="server">
      <ex:CardSection ID="csGeneral" runat="server" Caption="General">
        <ex:CardField ID="cfCategoryID" runat="server" Caption="Category">
          <ex:ComboBox ID="CategoryID" runat="server" ListValues="select ID, Description from GarlaTorCategories order by Description" />
        </ex:CardField>
        <ex:CardField ID="cfDescription" runat="server" Caption="Description">
          <ex:InputField ID="Description" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfRemarks" runat="server" Caption="Remarks">
          <ex:MemoField ID="Remarks" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfPage" runat="server" Caption="Page">
          <ex:ComboBox ID="PageID" runat="server" AllowEmpty="false" />
        </ex:CardField>
        <ex:CardField ID="cfConnection" runat="server" Caption="Connection">
          <ex:ComboBox ID="Connection" runat="server" AllowEmpty="false" ListValues="select 'Synergy', 'Synergy' union all select concat('Globe', bedrnr), concat('Globe', bedrnr) from bedryf where Active = 1 and BackOfficeEnabled = 1" />
        </ex:CardField>
        <ex:CardField ID="cfCriteria" runat="server" Caption="Criteria">
          <ex:MemoField ID="Criteria" runat="server" />
          <ex:ComboBox ID="cmbPropsCriteria" runat="server" />
          <ex:Button ID="btnPropsCriteria" runat="server" Caption="Add" Script="InsertProp('cmbPropsCriteria', 'Criteria')" />
        </ex:CardField>
        <ex:CardField ID="cfAction" runat="server" Caption="Action">
          <ex:ComboBox ID="Action" runat="server" AllowEmpty="false" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr2" runat="server">
    <ex:CardColumn ID="cr2cc1" runat="server">
      <ex:CardSection ID="csOptions1" runat="server" Caption="Options">
        <ex:CardField ID="cfActive" runat="server" Caption="Active">
          <ex:CheckBox ID="Active" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfMessageTiming" runat="server" Caption="Display options">
          <ex:ComboBox ID="MessageTiming" runat="server" AllowEmpty="false">
            <ex:ListItem Value="D" Caption="Display" />
            <ex:ListItem Value="S" Caption="On save" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfMessageFormat" runat="server" Caption="Format">
          <ex:ComboBox ID="MessageFormat" runat="server" AllowEmpty="false">
            <ex:ListItem Value="T" Caption="Text" />
            <ex:ListItem Value="H" Caption="Html" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfMessageType" runat="server" Caption="Type">
          <ex:ComboBox ID="MessageType" runat="server" AllowEmpty="false">
            <ex:ListItem Value="I" Caption="Information" />
            <ex:ListItem Value="E" Caption="Error" />
            <ex:ListItem Value="P" Caption="Pop-up" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfSortOrder" runat="server" Caption="Sort order">
          <ex:InputField ID="SortOrder" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr3" runat="server">
    <ex:CardColumn ID="cr3cc1" runat="server">
      <ex:CardSection ID="csValidation" runat="server" Caption="Verification">
        <ex:CardField ID="cfMessage" runat="server" Caption="Message">
          <ex:MemoField ID="Message" runat="server" />
          <ex:ComboBox ID="cmbPropsMessage" runat="server" />
          <ex:Button ID="btnPropsMessage" runat="server" Caption="Add" Script="InsertProp('cmbPropsMessage', 'Message')" />
        </ex:CardField>
        <ex:CardField ID="cfN8nConnection" runat="server" Caption="n8n connection">
          <ex:ComboBox ID="N8nConnection" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfN8nPath" runat="server" Caption="Pad">
          <ex:InputField ID="N8nPath" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfN8nBody" runat="server" Caption="JSON">
          <ex:MemoField ID="N8nBody" runat="server" />
          <ex:ComboBox ID="cmbPropsN8n" runat="server" />
          <ex:Button ID="btnPropsN8n" runat="server" Caption="Add" Script="InsertProp('cmbPropsN8n', 'N8nBody')" />
        </ex:CardField>
        <ex:CardField ID="cfActionDetails" runat="server" Caption="Action">
          <ex:ComboBox ID="ActionDetails" runat="server" />
          <div style="display: none"><ex:MemoField ID="ActionData" runat="server" /></div>
        </ex:CardField>
        <ex:CardField ID="cfExecuteTable" runat="server" Caption="Tabel uitvoeren">
          <ex:ComboBox ID="ExecuteTables" runat="server" />
          <ex:ComboBox ID="ExecuteTables2" runat="server" />
          <ex:ComboBox ID="ExecuteTables3" runat="server" />
          <ex:ComboBox ID="ExecuteTables4" runat="server" />
          <ex:ComboBox ID="ExecuteTables5" runat="server" />
          <div style="display: none"><ex:MemoField ID="ExecuteTable" runat="server" /></div>
        </ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csParameters" runat="server" Caption="Parameters" Visible="false" />
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
