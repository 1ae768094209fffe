<%@ Page Inherits="RalnoNo.RalnoNoDefinitionImport" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Import definitions</title></head>
<body>
<form id="Baco" runat="server" enctype="multipart/form-data">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy WordMerge" CaptionSuffix=":Import definitions">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnDisplay" runat="server" Caption="Next" />
    <ex:Button ID="btnImport" runat="server" Caption="Import" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="RalnoNoMenuMaint.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crImport" runat="server">
    <ex:CardColumn ID="ccImport" runat="server">
      <ex:CardSection ID="csImport" runat="server" Caption="File">
        <ex:CardField ID="cfFile" runat="server" Caption="Definitions file (XML)"><input type="file" id="FileAttachment" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csTemplate" runat="server" Caption="Template documents">
        <ex:CardField ID="cfDocumentType" runat="server" Caption="Document type of new templates">
          <ex:ComboBox ID="DocumentType" runat="server" ListValues="select t.TypeID, t.Description from BacoDiscussionFixedTypes t inner join RalnoNoDocumentType d on d.LinkID = t.TypeID where d.ContainsTemplates = 1 order by t.Description" />
        </ex:CardField>
        <ex:CardField ID="cfWarning1" runat="server" Visible="false"><ex:InputField ID="Warning1" runat="server" Enabled="false" /></ex:CardField>
      </ex:CardSection>
      <ex:CardListView ID="clvConfirm" runat="server" Caption="Definitions to import">
        <ex:ListView ID="lvConfirm" runat="server" OnGetData="lvConfirm_OnGetData">
          <ex:ListViewCheckBoxColumn ID="cCheck" runat="server" />
          <ex:ListViewColumn ID="colTitle" runat="server" Caption="Definition" />
          <ex:ListViewColumn ID="colList" runat="server" Caption="List" />
          <ex:ListViewColumn ID="colConnection" runat="server" Caption="Connection" />
          <ex:ListViewColumn ID="colUseConnection" runat="server" Caption="Import with connection" />
          <ex:ListViewColumn ID="colExists" runat="server" Caption="Exists" />
          <ex:ListViewColumn ID="colExportDate" runat="server" Caption="Exported" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
