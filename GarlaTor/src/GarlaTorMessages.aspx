<%@ Page Inherits="GarlaTor.GarlaTorMessages" %>
<!DOCTYPE html>
<html>
<head><title>Easy Menu - Messages</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Menu" CaptionSuffix=":Messages">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNew" runat="server" Caption="New" navigateURL="GarlaTorMessage.aspx?BCAction=0" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crFilter" runat="server">
    <ex:CardColumn ID="ccFilter" runat="server">
      <ex:CardSection ID="csFilter" runat="server" Caption="Filter">
        <ex:CardField ID="cfFilterActive" runat="server" Caption="Active">
          <ex:ComboBox ID="FilterActive" runat="server">
            <ex:ListItem Value="1" Caption="Yes" />
            <ex:ListItem Value="0" Caption="No" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfFilterDescription" runat="server" Caption="Description">
          <ex:ImageButtonList ID="DescriptionOperator" runat="server" ValidationDefault="1" />
          <ex:InputField ID="Description" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFilterModified" runat="server" Caption="Modified">
          <ex:DateRange ID="Modified" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crDefinitions" runat="server">
    <ex:CardColumn ID="ccDefinitions" runat="server">
      <ex:CardListView ID="csDefinitions" runat="server" Caption="Messages">
        <ex:ListView ID="ListDefinitions" runat="server" OnQuery="ListDefinitionsOnQuery" OnGetData="ListDefinitionsOnGetData">
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colMessage" runat="server" Caption="Message" />
          <ex:ListViewColumn ID="colActive" runat="server" Caption="Active" />
          <ex:ListViewColumn ID="colStartDate" runat="server" Caption="Start date" />
          <ex:ListViewColumn ID="colEndDate" runat="server" Caption="End date" />
          <ex:ListViewColumn ID="colCreated" runat="server" Caption="Created" />
          <ex:ListViewColumn ID="colModified" runat="server" Caption="Modified" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
