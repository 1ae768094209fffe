<%@ Page Inherits="RalnoNo.RalnoNoGroup" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Definition group</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="ActionSave" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="RalnoNoGroups.aspx" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoGroups" ListPage="RalnoNoGroups.aspx" ErrorMessages="errmsg" />
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfTitle" runat="server" Caption="Title"><ex:InputField ID="GroupTitle" runat="server" DataField="Title" /></ex:CardField>
        <ex:CardField ID="cfTitleTermID" runat="server" Caption="Term ID"><ex:InputField ID="TitleTermID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDescription" runat="server" Caption="Description"><ex:MemoField ID="Description" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDisplayOrder" runat="server" Caption="Position"><ex:ComboBox ID="DisplayOrder" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crDefs" runat="server">
    <ex:CardColumn ID="ccDefs" runat="server">
      <ex:CardSection ID="csDefs" runat="server" Caption="Definitions">
        <ex:ListView ID="listDefs" runat="server" OnQuery="ListDefs_OnQuery" OnGetData="ListDefs_onGetData">
          <ex:ListViewColumn ID="colOrder" runat="server" Caption="Order" />
          <ex:ListViewColumn ID="colTitle" runat="server" Caption="Title" />
          <ex:Button ID="btnAddDef" runat="server" Caption="Definitions" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoDataFound" runat="server" />
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
