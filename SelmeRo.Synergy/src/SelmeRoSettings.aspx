<%@ Page Inherits="SelmeRo.Synergy.SelmeRoSettings" %>
<!DOCTYPE html>
<html>
<head><title>SelmeRo - Settings</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:InputField ID="LastAction" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="SelmeRo" CaptionSuffix=":Settings">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnEdit" runat="server" Caption="Edit" Script="SysSet('Action','1');SysSubmit()" />
    <ex:Button ID="btnSave" runat="server" Caption="Save" Script="SysSet('Action','2');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="crRow1" runat="server">
    <ex:CardColumn ID="ccCol11" runat="server">
      <ex:CardSection ID="csRequest" runat="server" Caption="Request types">
        <ex:CardField ID="cfRequestTypesDossier" runat="server" Caption="Dossier"><ex:ComboBox ID="RequestTypesDossier" runat="server" /></ex:CardField>
        <ex:CardField ID="cfRequestTypeSigner" runat="server" Caption="Signer"><ex:ComboBox ID="RequestTypeSigner" runat="server" /></ex:CardField>
        <ex:CardField ID="cfRequestTypeError" runat="server" Caption="Error"><ex:ComboBox ID="RequestTypeError" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crRow2" runat="server">
    <ex:CardColumn ID="cCol21" runat="server">
      <ex:CardListView ID="csSecurity" runat="server" Caption="Connections">
        <ex:ListView ID="lvConnections" runat="server">
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Name" />
          <ex:ListViewColumn ID="colClientID" runat="server" Caption="Client ID" />
          <ex:ListViewColumn ID="colSecret" runat="server" Caption="Secret" />
          <ex:ListViewColumn ID="colDelete" runat="server" Caption="Delete" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crRow3" runat="server">
    <ex:CardColumn ID="cCol31" runat="server">
      <ex:CardSection ID="csProxy" runat="server" Caption="Proxy">
        <ex:CardField ID="cfUseProxy" runat="server" Caption="Use a proxy"><ex:CheckBox ID="ifUseProxy" runat="server" /></ex:CardField>
        <ex:CardField ID="cfProxyAddress" runat="server" Caption="Address"><ex:InputField ID="ifProxyAddress" runat="server" /></ex:CardField>
        <ex:CardField ID="cfProxyCurrentUser" runat="server" Caption="Current user"><ex:CheckBox ID="ifProxyCurrentUser" runat="server" /></ex:CardField>
        <ex:CardField ID="cfProxyUserName" runat="server" Caption="User name"><ex:InputField ID="ifProxyUserName" runat="server" /></ex:CardField>
        <ex:CardField ID="cfProxyUserPassword" runat="server" Caption="Password"><ex:InputField ID="ifProxyUserPassword" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
