<%@ Page Inherits="GarlaTor.GarlaTorLicense" %>
<!DOCTYPE html>
<html>
<head><title>Easy - License</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server" enctype="multipart/form-data">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy" CaptionSuffix=":License">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errLicense" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csCurrent" runat="server" Caption="Current license">
        <ex:CardField ID="cfAccountCode" runat="server" Caption="Account code"><ex:InputField ID="AccountCode" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfLicenseCode" runat="server" Caption="License code"><ex:InputField ID="LicenseCode" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfLicenseName" runat="server" Caption="Name"><ex:InputField ID="LicenseName" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfRequestLicense" runat="server" Caption="Request"><ex:InputField ID="RequestLicense" runat="server" Enabled="false" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crModules" runat="server">
    <ex:CardColumn ID="ccModules" runat="server">
      <ex:CardListView ID="csModules" runat="server" Caption="Modules">
        <ex:ListView ID="lvModules" runat="server" OnGetData="ModulesOnGetData">
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Module" />
          <ex:ListViewColumn ID="colStartDate" runat="server" Caption="Start date" />
          <ex:ListViewColumn ID="colEndDate" runat="server" Caption="End date" />
          <ex:ListViewColumn ID="colActive" runat="server" Caption="Active" />
          <ex:ListViewColumn ID="colSpacer" runat="server" Caption="Installed version" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoModules" runat="server" />
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crUpdate" runat="server">
    <ex:CardColumn ID="ccUpdate" runat="server">
      <ex:CardSection ID="csUpdate" runat="server" Caption="Update license">
        <ex:CardField ID="cfLicFile" runat="server" Caption="License file">
          <input type="file" id="NewLicFile" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
