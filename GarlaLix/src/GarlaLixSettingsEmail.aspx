<%@ Page Inherits="GarlaLix.GarlaLixSettingsEmail" %>
<!DOCTYPE html>
<html>
<head><title>Easy Office365 - E-mail settings</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Office365">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnEdit" runat="server" Caption="Edit" Script="SysSet('Action','1');SysSubmit()" />
    <ex:Button ID="btnSave" runat="server" Caption="Save" Script="SysSet('Action','2');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc2" runat="server">
      <ex:CardSection ID="csGeneral2" runat="server" Caption="General">
        <ex:CardField ID="cfDisableEmail" runat="server" Caption="Synchronise e-mail">
          <ex:CheckBox ID="DisableEmail" runat="server" />
        </ex:CardField>
        <ex:CardField ID="csLogInfoEmail" runat="server" Caption="Log" CaptionSuffix=":Information">
          <ex:CheckBox ID="LogInfoEmail" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfEmailDebugLog" runat="server" Caption="Log" CaptionSuffix=":Debug">
          <ex:CheckBox ID="EmailDebugLog" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfUsersEmail" runat="server" Caption="Users">
          <ex:ComboBox ID="UsersEmail" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr2" runat="server">
    <ex:CardColumn ID="cc22" runat="server">
      <ex:CardSection ID="csExchangeConnectionEmail" runat="server" Caption="Microsoft Graph">
        <ex:CardField ID="cfTenantIdEmail" runat="server" Caption="Tenant ID">
          <ex:InputField ID="ExchangeConnectionTenantIdEmail" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfClientIdEmail" runat="server" Caption="Client ID">
          <ex:InputField ID="ExchangeConnectionClientIdEmail" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfClientSecretEmail" runat="server" Caption="Client secret">
          <ex:InputField ID="ExchangeConnectionClientSecretEmail" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfEmailDomainEmail" runat="server" Caption="E-mail domain">
          <ex:InputField ID="EmailDomainEmail" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr3" runat="server">
    <ex:CardColumn ID="cc31" runat="server">
      <ex:CardSection ID="csGeneral" runat="server" Caption="Folders">
        <ex:CardField ID="cfFolder" runat="server" Caption="Root folder" CaptionSuffix=":Incoming">
          <ex:InputField ID="ifRootFolder" runat="server" Enabled="false" />
          <ex:InputField ID="Folder" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfOutgoingEmailEnabled" runat="server" Caption="Outgoing e-mail">
          <ex:CheckBox ID="OutgoingEmailEnabled" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFolderOutgoing" runat="server" Caption="Root folder" CaptionSuffix=":Outgoing">
          <ex:InputField ID="ifRootFolderOutgoing" runat="server" Enabled="false" />
          <ex:InputField ID="FolderOutgoing" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr4" runat="server">
    <ex:CardColumn ID="cc41" runat="server">
      <ex:CardListView ID="csConfiguration" runat="server" Caption="Folder rules">
        <ex:Button ID="btnConfig" runat="server" Caption="New" navigateURL="GarlaLixSettingsEmailConfig.aspx?BCAction=0" />
        <ex:ListView ID="lstConfiguration" runat="server" OnQuery="lstConfiguration_OnQuery" OnGetData="lstConfiguration_OnGetData">
          <ex:ListViewColumn ID="colConfigDescription" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colConfigFolder" runat="server" Caption="Folder" />
          <ex:ListViewColumn ID="colConfigMarkAsRead" runat="server" Caption="Mark as read" />
          <ex:ListViewColumn ID="colConfigDocType" runat="server" Caption="Document type" />
          <ex:ListViewColumn ID="colConfigAllowDuplicateDocuments" runat="server" Caption="Duplicate documents" />
          <ex:ListViewColumn ID="colConfigUseReplies" runat="server" Caption="Replies together" />
          <ex:ListViewColumn ID="colConfigRequestType" runat="server" Caption="Request type" />
          <ex:ListViewColumn ID="colConfigAllowDuplicateRequests" runat="server" Caption="Duplicate requests" />
          <ex:ListViewColumn ID="colConfigUpdateDocumentInRequest" runat="server" Caption="Update document in request" />
          <ex:ListViewColumn ID="colConfigCreateRequest" runat="server" Caption="Create request" />
          <ex:ListViewColumn ID="colActive" runat="server" Caption="Active" />
        </ex:ListView>
      </ex:CardListView>
      <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
