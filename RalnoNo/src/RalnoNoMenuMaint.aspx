<%@ Page Inherits="RalnoNo.RalnoNoMenuMaint" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Definitions</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy WordMerge" CaptionSuffix=":Definitions">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnNew" runat="server" Caption="New" navigateURL="RalnoNoDefinition.aspx?BCAction=0" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crFilter" runat="server">
    <ex:CardColumn ID="ccFilter" runat="server">
      <ex:CardSection ID="csFilter" runat="server" Caption="Filter">
        <ex:CardField ID="cfFilter" runat="server" Caption="Status">
          <ex:CheckBoxList ID="Status" runat="server" ListValues="select DatabaseChar, Description, TermID from DDTests where TableName = 'RalnoNoDefs' and FieldName = 'Status' order by SeqNr" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="ccFilter2" runat="server">
      <ex:CardSection ID="csFilter2" runat="server">
        <ex:CardField ID="cfGroup" runat="server" Caption="Definition group">
          <ex:CheckBoxList ID="Group" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
  </ex:CardRow>
  <ex:CardRow ID="crDefinitions" runat="server">
    <ex:CardColumn ID="ccDefinitions" runat="server">
      <ex:CardListView ID="csDefinitions" runat="server" Caption="Definitions">
        <ex:ListView ID="ListDefinitions" runat="server" OnQuery="ListDefinitionsOnQuery" OnGetData="ListDefinitionsOnGetData">
          <ex:ListViewColumn ID="colTitle" runat="server" Caption="Title" />
          <ex:ListViewColumn ID="colHID" runat="server" Caption="ID" />
          <ex:ListViewColumn ID="colStatus" runat="server" Caption="Status" />
          <ex:ListViewColumn ID="colLastRun" runat="server" Caption="Last run" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errDefMsg" runat="server" />
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
