<%@ Page Inherits="GarlaTor.GarlaTorSettings" %>
<!DOCTYPE html>
<html>
<head><title>Easy - Settings</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy" CaptionSuffix=":Settings">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnEdit" runat="server" Caption="Edit" Script="SysSet('Action','1');SysSubmit()" />
    <ex:Button ID="btnSave" runat="server" Caption="Save" Script="SysSet('Action','2');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="crConnection" runat="server">
    <ex:CardColumn ID="ccConnection" runat="server">
      <ex:CardSection ID="csConnection" runat="server" Caption="Connections">
        <ex:CardField ID="cf1" runat="server" Caption="Connection 1">
          <ex:InputField ID="ifConnName1" runat="server" />
          <ex:InputField ID="ifConnString1" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cf2" runat="server" Caption="Connection 2">
          <ex:InputField ID="ifConnName2" runat="server" />
          <ex:InputField ID="ifConnString2" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cf3" runat="server" Caption="Connection 3">
          <ex:InputField ID="ifConnName3" runat="server" />
          <ex:InputField ID="ifConnString3" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cf4" runat="server" Caption="Connection 4">
          <ex:InputField ID="ifConnName4" runat="server" />
          <ex:InputField ID="ifConnString4" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cf5" runat="server" Caption="Connection 5">
          <ex:InputField ID="ifConnName5" runat="server" />
          <ex:InputField ID="ifConnString5" runat="server" />
        </ex:CardField>
        <ex:CardField ID="Cardfield1" runat="server" Caption="Note">
          <ex:InputField ID="ifEncrypted" runat="server" Enabled="false" />
        </ex:CardField>
        <ex:CardField ID="Cardfield2" runat="server" Caption="Example">
          <ex:InputField ID="ifExample1" runat="server" Enabled="false" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crDelegation" runat="server">
    <ex:CardColumn ID="ccDelegation" runat="server">
      <ex:CardSection ID="csDelegation" runat="server" Caption="Delegation">
        <ex:CardField ID="cfDelegationEnabledPersonalCard" runat="server" Caption="Impersonate from the personal card">
          <ex:CheckBox ID="DelegationEnabledPersonalCard" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfDelegationEnabledSearchResults" runat="server" Caption="Impersonate from the search results">
          <ex:CheckBox ID="DelegationEnabledSearchResults" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
