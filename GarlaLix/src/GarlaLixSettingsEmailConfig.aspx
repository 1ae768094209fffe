<%@ Page Inherits="GarlaLix.GarlaLixSettingsEmailConfig" %>
<!DOCTYPE html>
<html>
<head><title>Easy Office365 - Folder rule</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:BCDataSource ID="bc" runat="server" Entity="GarlaLixEmailSettings" ErrorMessages="ErrorMsg" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Office365" CaptionSuffix=":Folder rule">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnSaveNew" runat="server" Caption="Save + new" Action="SaveNew" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="cr1" runat="server">
    <ex:CardColumn ID="cc11" runat="server">
      <ex:CardSection ID="csGeneral" runat="server" Caption="General">
        <ex:CardField ID="cfDescription" runat="server" Caption="Description">
          <ex:InputField ID="Description" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFolder" runat="server" Caption="Folder">
          <ex:InputField ID="Folder" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfActive" runat="server" Caption="Active">
          <ex:CheckBox ID="Active" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfMarkAsRead" runat="server" Caption="Mark as read">
          <ex:CheckBox ID="MarkAsRead" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr2" runat="server">
    <ex:CardColumn ID="cc21" runat="server">
      <ex:CardSection ID="csSaveAs" runat="server" Caption="Save as">
        <ex:CardField ID="cfDocumentType" runat="server" Caption="Document type">
          <ex:ComboBox ID="DocumentType" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfRequestType" runat="server" Caption="Request type">
          <ex:ComboBox ID="RequestType" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crDocument" runat="server">
    <ex:CardColumn ID="ccDocument" runat="server">
      <ex:CardSection ID="csDocument" runat="server" Caption="Document">
        <ex:CardField ID="cfAllowDuplicateDocuments" runat="server" Caption="Allow duplicates">
          <ex:CheckBox ID="AllowDuplicateDocuments" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfKeepRepliesTogether" runat="server" Caption="Keep replies together">
          <ex:CheckBox ID="KeepRepliesTogether" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crRequest" runat="server">
    <ex:CardColumn ID="ccRequest" runat="server">
      <ex:CardSection ID="csRequest" runat="server" Caption="Request">
        <ex:CardField ID="cfAllowDuplicateRequests" runat="server" Caption="Allow duplicates">
          <ex:CheckBox ID="AllowDuplicateRequests" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfUpdateDocumentInRequest" runat="server" Caption="Update the document in the request">
          <ex:CheckBox ID="UpdateDocumentInRequest" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfCreateRequestMoment" runat="server" Caption="Create request">
          <ex:ComboBox ID="CreateRequestMoment" runat="server">
            <ex:ListItem Value="I" Caption="Incoming" />
            <ex:ListItem Value="O" Caption="Outgoing" />
            <ex:ListItem Value="B" Caption="Incoming and Outgoing" />
          </ex:ComboBox>
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
