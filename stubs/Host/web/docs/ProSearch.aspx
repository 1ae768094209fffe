<%@ Page Inherits="Host.ProSearch" %>
<!DOCTYPE html>
<html>
<head><title>Host - project search</title></head>
<body>
<form id="Baco" runat="server">
<ex:Header ID="hdr" runat="server" Caption="Projects" />
<ex:Search ID="Search" runat="server">
  <ex:CardField ID="cfProject" runat="server" Caption="Project"><ex:InputField ID="Project" runat="server" /></ex:CardField>
  <ex:CardField ID="cfDescription" runat="server" Caption="Description"><ex:ImageButtonList ID="DescriptionOperator" runat="server" /><ex:InputField ID="Description" runat="server" /></ex:CardField>
  <ex:CardField ID="cfFilterChildren" runat="server" Caption="Include sub-projects"><ex:CheckBox ID="FilterChildren" runat="server" /></ex:CardField>
  <ex:Button ID="btnSearch" runat="server" Caption="Search" />
  <ex:SearchButtons ID="sbButton" runat="server">
    <ex:Button ID="btnWordMerge" runat="server" Caption="Word merge" />
  </ex:SearchButtons>
  <ex:ListView ID="SearchResultsList" runat="server" OnGetData="SearchResultsList_OnGetData">
    <ex:SearchColumn ID="scProject" runat="server" Caption="Project" ColumnName="p.ProjectNr" />
    <ex:SearchColumn ID="scDesc" runat="server" Caption="Description" ColumnName="p.Description" />
  </ex:ListView>
</ex:Search>
</form>
</body>
</html>
