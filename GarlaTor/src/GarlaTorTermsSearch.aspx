<%@ Page Inherits="GarlaTor.GarlaTorTermsSearch" %>
<!DOCTYPE html>
<html>
<head><title>Easy - Terms search</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy" CaptionSuffix=":Search terms">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnSearch" runat="server" Caption="Search" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="crFilter" runat="server">
    <ex:CardColumn ID="ccFilter" runat="server">
      <ex:CardSection ID="csFilter" runat="server" Caption="Filter">
        <ex:CardField ID="cfLanguages" runat="server" Caption="Language"><ex:RadioButtonList ID="Languages" runat="server" /></ex:CardField>
        <ex:CardField ID="cfID" runat="server" Caption="ID"><ex:InputField ID="SearchID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfTerm" runat="server" Caption="Term"><ex:InputField ID="SearchTerm" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crTerms" runat="server">
    <ex:CardColumn ID="ccTerms" runat="server">
      <ex:CardListView ID="clvTerms" runat="server" Caption="Terms">
        <ex:ListView ID="list" runat="server" OnGetData="OnGetData">
          <ex:ListViewColumn ID="colID" runat="server" Caption="ID" />
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colSource" runat="server" Caption="Source" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
