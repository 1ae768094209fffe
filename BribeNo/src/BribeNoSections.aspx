<%@ Page Inherits="BribeNo.BribeNoSections" %>
<!DOCTYPE html>
<html>
<head><title>Easy Script - Sections</title></head>
<body>
<form id="Baco" runat="server">
<script>
  function ChangeActiveState(id) { SysSet('ChangeState', id); SysSubmit(); }
</script>
<ex:InputField ID="ChangeState" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Script" CaptionSuffix=":Sections">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderButton ID="hbExcel" runat="server" />
    <ex:HeaderButton ID="hbPrint" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNew" runat="server" Caption="New" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crFilter" runat="server">
    <ex:CardColumn ID="ccFilter1" runat="server">
      <ex:CardSection ID="csFilter1" runat="server" Caption="Filter">
        <ex:CardField ID="cfFilterEnabled" runat="server" Caption="Enabled">
          <ex:ComboBox ID="FilterEnabled" runat="server">
            <ex:ListItem Value="1" Caption="Yes" />
            <ex:ListItem Value="0" Caption="No" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfFilterTitle" runat="server" Caption="Title">
          <ex:ImageButtonList ID="FilterTitleOperator" runat="server" ValidationDefault="1" />
          <ex:InputField ID="FilterTitle" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFilterModified" runat="server" Caption="Modified">
          <ex:DateRange ID="FilterModified" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="ccFilter2" runat="server">
      <ex:CardSection ID="csFilter2" runat="server">
        <ex:CardField ID="cfFilterSectionType" runat="server" Caption="Type">
          <ex:ComboBox ID="FilterSectionType" runat="server">
            <ex:ListItem Value="S" Caption="Section" />
            <ex:ListItem Value="T" Caption="Tab" />
            <ex:ListItem Value="J" Caption="Script" />
            <ex:ListItem Value="W" Caption="Widget" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfFilterTabPage" runat="server" Caption="Tab">
          <ex:ComboBox ID="FilterTabPage" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFilterPage" runat="server" Caption="Page">
          <ex:ComboBox ID="FilterPage" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFilterCategory" runat="server" Caption="Category">
          <ex:ComboBox ID="FilterCategory" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crData" runat="server">
    <ex:CardColumn ID="ccData" runat="server">
      <ex:CardListView ID="csDefinitions" runat="server" Caption="Sections">
        <ex:ListView ID="List" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
          <ex:ListViewColumn ID="colCaption" runat="server" Caption="Title" />
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colPage" runat="server" Caption="Page" />
          <ex:ListViewColumn ID="colCategory" runat="server" Caption="Category" />
          <ex:ListViewColumn ID="colType" runat="server" Caption="Type" />
          <ex:ListViewColumn ID="colParent" runat="server" Caption="Tab" />
          <ex:ListViewColumn ID="colCriteria" runat="server" Caption="Criteria" />
          <ex:ListViewColumn ID="colEnabled" runat="server" Caption="Enabled" />
          <ex:ListViewColumn ID="colFullRow" runat="server" Caption="Full row" />
          <ex:ListViewColumn ID="colModified" runat="server" Caption="Modified" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
