<%@ Page Inherits="RalnoNo.RalnoNoTemplateDocumentNew" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - New template document</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:Header ID="hdr" runat="server" Caption="New template document">
  <ex:HeaderButton ID="hbFavorite" runat="server" />
</ex:Header>
<ex:ButtonBar ID="btnBar" runat="server">
  <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="RalnoNoTemplateDocumentList.aspx" />
</ex:ButtonBar>
<ex:BCErrorMessages ID="errmsg" runat="server" />
<ex:Search ID="docSearch" runat="server">
  <ex:SearchFields ID="docSearchs" runat="server">
    <ex:SearchField ID="srfCategory" runat="server" />
  </ex:SearchFields>
</ex:Search>
<ex:RadioButtonList ID="rdOption" runat="server">
  <ex:ListItem Value="0" Caption="Category" />
  <ex:ListItem Value="1" Caption="List" />
</ex:RadioButtonList>
<h3>Recently created</h3>
<ex:OutlineView ID="OutlineRecentlyCreated" runat="server" OnGetData="OnGetRecentDocumentType" />
<h3>Document types</h3>
<ex:OutlineView ID="Outline" runat="server" OnPreRender="OnPreRendeOutline" OnGetData="OnGetOutlineData" />
<ex:TreeView ID="treeview" runat="server" OnQuery="TreeViewQuery" />
<ex:BCErrorMessages ID="BcErr" runat="server" />
</form>
</body>
</html>
