<%@ Page Inherits="RalnoNo.RalnoNoTemplateDocumentList" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Template documents</title></head>
<body>
<form id="Baco" runat="server">
<ex:Header ID="hdr" runat="server" Caption="Template documents">
  <ex:HeaderButton ID="hbFavorite" runat="server" />
</ex:Header>
<ex:ButtonBar ID="Buttons" runat="server">
  <ex:Button ID="btnNew" runat="server" Caption="New" navigateURL="RalnoNoTemplateDocumentNew.aspx" />
  <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
</ex:ButtonBar>
<ex:BCErrorMessages ID="errmsg" runat="server" />
<ex:CardRow ID="cr" runat="server">
  <ex:CardColumn ID="cc" runat="server" Caption="Template documents" />
</ex:CardRow>
</form>
</body>
</html>
