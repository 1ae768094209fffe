<%@ Page Inherits="RalnoNo.RalnoNoSettings" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Settings</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy WordMerge" CaptionSuffix=":Settings">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
    <ex:Button ID="btnEdit" runat="server" Caption="Edit" OnClick="SysSet('Action','1');SysSubmit()" />
    <ex:Button ID="btnSave" runat="server" Caption="Save" OnClick="SysSet('Action','2');SysSubmit()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="crGeneralSettings" runat="server">
    <ex:CardColumn ID="csGeneralSettings1" runat="server">
      <ex:CardSection ID="csSecurity" runat="server" Caption="Security">
        <ex:CardField ID="cfRoleMaintenance" runat="server" Caption="Role to maintain definitions"><ex:ComboBox ID="RoleMaintenance" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csDocumentTypes" runat="server" Caption="Document types">
        <ex:CardField ID="cfDocumentTypes" runat="server" Caption="Templates"><ex:BrowseField ID="DocumentTypes" runat="server" BrowserName="DocumentTypes" /></ex:CardField>
        <ex:CardField ID="cfBaseTemplateDocumentTypes" runat="server" Caption="Base templates"><ex:BrowseField ID="BaseTemplateDocumentTypes" runat="server" BrowserName="DocumentTypes" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="csGeneralSettings2" runat="server">
      <ex:CardSection ID="Cardsection1" runat="server" Caption="Standard Word merge">
        <ex:CardField ID="Cardfield1" runat="server" Caption="Hide the standard Word merge buttons"><ex:CheckBox ID="cbDisableStandardWordMerge" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crSettings" runat="server">
    <ex:CardColumn ID="ccSettings" runat="server">
      <ex:CardSection ID="csPostGeneration" runat="server" Caption="After generating">
        <ex:CardField ID="cfShowEditLink" runat="server" Caption="Open in Word"><ex:CheckBox ID="cbShowEditLink" runat="server" /></ex:CardField>
        <ex:CardField ID="cfOpenSingle" runat="server" Caption="Open a single document"><ex:CheckBox ID="cbOpenSingle" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="ccSkipSettings" runat="server">
      <ex:CardSection ID="csSkipSettings" runat="server" Caption="Defaults of new definitions">
        <ex:CardField ID="cfSkipPreview" runat="server" Caption="Skip preview"><ex:CheckBox ID="cbSkipPreview" runat="server" /></ex:CardField>
        <ex:CardField ID="cfSkipResult" runat="server" Caption="Skip result"><ex:CheckBox ID="cbSkipResult" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crMerge" runat="server">
    <ex:CardColumn ID="ccMerge1" runat="server">
      <ex:CardSection ID="csDTAP" runat="server" Caption="Merge">
        <ex:CardField ID="cfRemoveUnusedFields" runat="server" Caption="Remove unused fields"><ex:CheckBox ID="cbRemoveUnusedFields" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="ccMerge2" runat="server">
      <ex:CardSection ID="csMerge" runat="server">
        <ex:CardField ID="cfUseNonMergefields" runat="server" Caption="Use non-merge fields"><ex:CheckBox ID="cbUseNonMergefields" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
