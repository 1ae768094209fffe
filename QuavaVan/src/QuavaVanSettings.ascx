<%@ Page Inherits="QuavaVan.QuavaVanSettings" %>
<!DOCTYPE html>
<html>
<head><title>Easy Verify - Settings</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Verify" CaptionSuffix=":Settings">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="QuavaVanVerifications.aspx" />
    <ex:Button ID="btnEdit" runat="server" Caption="Edit" Script="SysSet('Action', '1'); SysSubmit();" />
    <ex:Button ID="btnSave" runat="server" Caption="Save" Script="SysSet('Action', '2'); SysSubmit();" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server" Caption="General">
        <ex:CardField ID="cfDisable" runat="server" Caption="Active">
          <ex:CheckBox ID="Disable" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crOrbis" runat="server">
    <ex:CardColumn ID="ccOrbis" runat="server">
      <ex:CardSection ID="csOrbis" runat="server" Caption="BPA Platform (Orbis)">
        <ex:CardField ID="cfOrbisEnabled" runat="server" Caption="Enabled">
          <ex:CheckBox ID="OrbisEnabled" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfOrbisServer" runat="server" Caption="Server">
          <ex:InputField ID="OrbisServer" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfOrbisUser" runat="server" Caption="User">
          <ex:InputField ID="OrbisUser" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfOrbisPass" runat="server" Caption="Password">
          <ex:InputField ID="OrbisPass" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crN8n" runat="server">
    <ex:CardColumn ID="ccN8n" runat="server">
      <ex:CardSection ID="csN8n" runat="server" Caption="n8n">
        <ex:CardField ID="cfN8nEnabled" runat="server" Caption="Enabled">
          <ex:CheckBox ID="N8nEnabled" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfN8nTimeout" runat="server" Caption="Timeout (seconds)">
          <ex:InputField ID="N8nTimeout" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfN8nConn1" runat="server" Caption="Connection 1">
          <ex:InputField ID="N8nName1" runat="server" />
          <ex:InputField ID="N8nUrl1" runat="server" />
          <ex:InputField ID="N8nHeaderName1" runat="server" />
          <ex:InputField ID="N8nHeaderValue1" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfN8nConn2" runat="server" Caption="Connection 2">
          <ex:InputField ID="N8nName2" runat="server" />
          <ex:InputField ID="N8nUrl2" runat="server" />
          <ex:InputField ID="N8nHeaderName2" runat="server" />
          <ex:InputField ID="N8nHeaderValue2" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfN8nConn3" runat="server" Caption="Connection 3">
          <ex:InputField ID="N8nName3" runat="server" />
          <ex:InputField ID="N8nUrl3" runat="server" />
          <ex:InputField ID="N8nHeaderName3" runat="server" />
          <ex:InputField ID="N8nHeaderValue3" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfN8nConn4" runat="server" Caption="Connection 4">
          <ex:InputField ID="N8nName4" runat="server" />
          <ex:InputField ID="N8nUrl4" runat="server" />
          <ex:InputField ID="N8nHeaderName4" runat="server" />
          <ex:InputField ID="N8nHeaderValue4" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfN8nConn5" runat="server" Caption="Connection 5">
          <ex:InputField ID="N8nName5" runat="server" />
          <ex:InputField ID="N8nUrl5" runat="server" />
          <ex:InputField ID="N8nHeaderName5" runat="server" />
          <ex:InputField ID="N8nHeaderValue5" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfN8nFields" runat="server" Caption="Fields">
          <ex:InputField ID="N8nFields" runat="server" ReadOnly="true" />
        </ex:CardField>
        <ex:CardField ID="cfN8nHelp" runat="server" Caption="Help">
          <ex:InputField ID="N8nHelp" runat="server" ReadOnly="true" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crSQL" runat="server">
    <ex:CardColumn ID="ccSQL" runat="server">
      <ex:CardSection ID="csSQL" runat="server" Caption="SQL functions">
        <ex:CardField ID="cfSQL" runat="server" Caption="Script">
          <ex:MemoField ID="ifSQL" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
