<%@ Page Inherits="RalnoNo.RalnoNoGenerate" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Generate</title>
<script type="text/javascript">
function GenerateDocuments() { SysSet('UIAction', 3); SysSubmit(1); }
function GenerateDocumentsPreview() { SysSet('UIAction', 2); SysSubmit(1); }
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DefinitionID" runat="server" Hidden="true" />
<ex:InputField ID="iid" runat="server" Hidden="true" />
<ex:InputField ID="mc" runat="server" Hidden="true" />
<ex:InputField ID="ival" runat="server" Hidden="true" />
<ex:InputField ID="idesc" runat="server" Hidden="true" />
<ex:InputField ID="UIAction" runat="server" Hidden="true" />
<ex:InputField ID="PreviousUIAction" runat="server" Hidden="true" />
<ex:InputField ID="HideGenerateSection" runat="server" Hidden="true" />
<ex:InputField ID="Source" runat="server" Hidden="true" />
<ex:InputField ID="ReferenceURL" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy WordMerge">
    <ex:HeaderButton ID="hbDefinition" runat="server" ToolTip="Definition" />
    <ex:HeaderButton ID="hbFavorite" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnPrevious" runat="server" Caption="Previous" />
    <ex:Button ID="btnNext" runat="server" Caption="Next" />
    <ex:Button ID="btnPreview" runat="server" Caption="Preview" />
    <ex:Button ID="btnGenerate" runat="server" Caption="Generate" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="location.href='RalnoNoMenu.aspx'" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crDefinition" runat="server">
    <ex:CardColumn ID="ccDefinition" runat="server">
      <ex:CardSection ID="csDefinition" runat="server">
        <ex:CardField ID="cfDefinition" runat="server" Caption="Definition"><ex:InputField ID="DefinitionTitle" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfDefinitionDescription" runat="server" Caption="Description"><ex:Literal ID="DefinitionDescription" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDefinitionInTest" runat="server"><ex:Literal ID="DefinitionInTest" runat="server" Caption="This definition is in test: documents are not saved and actions do not run." /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crTemplateDocument" runat="server">
    <ex:CardColumn ID="ccTemplateDocument" runat="server">
      <ex:CardSection ID="csTemplateDocument" runat="server" />
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crSelectionFields" runat="server">
    <ex:CardColumn ID="ccSelectionFields" runat="server">
      <ex:CardSection ID="csSelectionFields" runat="server" Caption="Selection" />
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crIntegrationFields" runat="server">
    <ex:CardColumn ID="ccIntegrationFields" runat="server">
      <ex:CardSection ID="csIntegrationFields" runat="server" />
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crOutputFormats" runat="server">
    <ex:CardColumn ID="ccOutputFormats" runat="server">
      <ex:CardSection ID="csOutputFormats" runat="server" />
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crConfirmation" runat="server">
    <ex:CardColumn ID="ccConfirmation" runat="server">
      <ex:CardSection ID="csConfirmation" runat="server" Caption="Confirmation">
        <ex:CardField ID="cfEditWord" runat="server" Caption="Open in Word"><ex:CheckBox ID="cbEditWord" runat="server" /></ex:CardField>
        <ex:CardField ID="cfOpenSingle" runat="server" Caption="Open a single document"><ex:CheckBox ID="cbOpenSingle" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crGenerate" runat="server">
    <ex:CardColumn ID="ccGenerate" runat="server">
      <ex:CardSection ID="csGenerate" runat="server">
        <asp:Literal ID="litGenerating" runat="server" />
        <ex:BCErrorMessages ID="infoMsg" runat="server" />
        <ex:BCErrorMessages ID="errNotifications" runat="server" />
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
