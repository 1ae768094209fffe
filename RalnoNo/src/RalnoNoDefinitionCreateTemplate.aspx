<%@ Page Inherits="RalnoNo.RalnoNoDefinitionCreateTemplate" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Word template</title>
<script type="text/javascript">
function SelectBaseTemplate(id) {
  if (document.getElementById('CreateInSynergy').checked) { SysSet('BaseTemplateID', id); SysSubmit(); }
  else location.href = 'RalnoNoDefinitionCreateTemplate.aspx?Download=1&DefinitionID=' + encodeURIComponent(document.getElementById('DefinitionID').value) + '&BaseTemplateID=' + encodeURIComponent(id);
}
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DefinitionID" runat="server" Hidden="true" />
<ex:InputField ID="BaseTemplateID" runat="server" Hidden="true" />
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Generate Word template" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crOptions" runat="server">
    <ex:CardColumn ID="ccOptions" runat="server">
      <ex:CardSection ID="csOptions" runat="server">
        <ex:CardField ID="cfCreateInSynergy" runat="server" Caption="Create as document in Synergy and link to this definition"><ex:CheckBox ID="CreateInSynergy" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDocumentType" runat="server" Caption="Document type">
          <ex:ComboBox ID="DocumentType" runat="server" ListValues="select t.TypeID, t.Description from BacoDiscussionFixedTypes t inner join RalnoNoDocumentType d on d.LinkID = t.TypeID where d.ContainsTemplates = 1 order by t.Description" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server" Caption="Base templates" />
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
