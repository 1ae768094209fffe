<%@ Page Inherits="RalnoNo.RalnoNoSynergyIntegrationGenerate" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Generate</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="iid" runat="server" Hidden="true" />
<ex:InputField ID="mc" runat="server" Hidden="true" />
<ex:InputField ID="ival" runat="server" Hidden="true" />
<ex:InputField ID="idesc" runat="server" Hidden="true" />
<ex:InputField ID="ReferenceURL" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy WordMerge" />
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="history.back()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crIntegrationFields" runat="server">
    <ex:CardColumn ID="ccIntegrationFields" runat="server">
      <ex:CardSection ID="csIntegrationFields" runat="server">
        <ex:CardField ID="cfIntegrationValue" runat="server" Caption="Record"><ex:Literal ID="IntegrationValue" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server" />
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
