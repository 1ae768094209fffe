<%@ Page Inherits="RalnoNo.RalnoNoMenu" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="GroupID" runat="server" Hidden="true" />
<ex:InputField ID="DefinitionID" runat="server" Hidden="true" />
<ex:Header ID="hdr" runat="server" Caption="Easy WordMerge">
  <ex:HeaderButton ID="hbFavorite" runat="server" />
</ex:Header>
<ex:ButtonBar ID="Buttons" runat="server">
  <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
</ex:ButtonBar>
<ex:BCErrorMessages ID="errmsg" runat="server" />
<ex:MenuPage ID="MenuPage" runat="server" />
</form>
</body>
</html>
