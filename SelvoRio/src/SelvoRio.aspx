<%@ Page Inherits="SelvoRio.SelvoRio" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Easy Lists</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Lists">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNew" runat="server" Caption="New" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crFilter" runat="server">
    <ex:CardColumn ID="ccFilter" runat="server">
      <ex:CardSection ID="csFilter" runat="server" Caption="Filter">
        <ex:CardField ID="cfFilter" runat="server" Caption="Status"><ex:CheckBoxList ID="Status" runat="server" /></ex:CardField>
        <ex:CardField ID="cfFilterDescription" runat="server" Caption="Description"><ex:ImageButtonList ID="DescriptionOperator" runat="server" /><ex:InputField ID="Description" runat="server" /></ex:CardField>
        <ex:CardField ID="cfFilterCategory" runat="server" Caption="Category"><ex:ComboBox ID="FilterCategory" runat="server" /></ex:CardField>
        <ex:CardField ID="cfFilterModified" runat="server" Caption="Modified"><ex:DateRange ID="Modified" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crDefinitions" runat="server">
    <ex:CardColumn ID="ccDefinitions" runat="server">
      <ex:CardListView ID="csDefinitions" runat="server" Caption="Easy Lists">
        <ex:ListView ID="ListDefinitions" runat="server" OnQuery="ListDefinitionsOnQuery" OnGetData="ListDefinitionsOnGetData">
          <ex:ListViewColumn ID="colTitle" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colID" runat="server" Caption="ID" />
          <ex:ListViewColumn ID="colCategory" runat="server" Caption="Category" />
          <ex:ListViewColumn ID="colStatus" runat="server" Caption="Status" />
          <ex:ListViewColumn ID="colCreated" runat="server" Caption="Created" />
          <ex:ListViewColumn ID="colModified" runat="server" Caption="Modified" />
          <ex:ListViewColumn ID="colView" runat="server" Caption="View" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
