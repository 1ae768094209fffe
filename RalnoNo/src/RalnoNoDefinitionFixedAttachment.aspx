<%@ Page Inherits="RalnoNo.RalnoNoDefinitionFixedAttachment" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Fixed attachment</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="ApplyDirtyData" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="DeleteData" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefFixedAttachments" ErrorMessages="errMsg" />
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfDefinition" runat="server" Caption="Definition"><ex:InputField ID="DefIDTitle" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfDocumentID" runat="server" Caption="Document"><ex:BrowseField ID="DocumentID" runat="server" BrowserName="Documents" /></ex:CardField>
        <ex:CardField ID="cfAttachmentType" runat="server" Caption="Attachment type">
          <ex:ComboBox ID="AttachmentType" runat="server" ListValues="select DatabaseChar, Description, TermID from DDTests where TableName = 'RalnoNoDefFixedAttachments' and FieldName = 'AttachmentType' order by SeqNr" />
        </ex:CardField>
        <ex:CardField ID="cfAttachmentMergeType" runat="server" Caption="Merge type">
          <ex:ComboBox ID="AttachmentMergeType" runat="server" ListValues="select DatabaseChar, Description, TermID from DDTests where TableName = 'RalnoNoDefFixedAttachments' and FieldName = 'AttachmentMergeType' order by SeqNr" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
