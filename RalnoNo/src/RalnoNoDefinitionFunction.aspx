<%@ Page Inherits="RalnoNo.RalnoNoDefinitionFunction" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Definition security</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefSecFuncs" ErrorMessages="errMsg" />
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfDefinition" runat="server" Caption="Definition"><ex:InputField ID="DefIDTitle" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfFunction" runat="server" Caption="Function"><ex:BrowseField ID="FunctionID" runat="server" BrowserName="FunctionPoints" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
