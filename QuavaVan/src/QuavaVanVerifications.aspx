<%@ Page Inherits="QuavaVan.QuavaVanVerifications" %>
<!DOCTYPE html>
<html>
<head><title>Easy Verify - Verifications</title>
<script type="text/javascript">
  // The admin's click on a rule's checkmark: the page switches that rule on or off.
  function ChangeActiveState(id) { SysSet('ChangeState', id); SysSubmit(); }
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="ChangeState" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Verify" CaptionSuffix=":Verifications">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderButton ID="hbExcel" runat="server" />
    <ex:HeaderButton ID="hbPrint" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnNew" runat="server" Caption="New" />
    <ex:Button ID="btnCategories" runat="server" Caption="Categories" navigateURL="QuavaVanCategories.aspx" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crFilter" runat="server">
    <ex:CardColumn ID="ccFilter1" runat="server">
      <ex:CardSection ID="csFilter1" runat="server" Caption="Filter">
        <ex:CardField ID="cfFilterCategory" runat="server" Caption="Category">
          <ex:ComboBox ID="FilterCategory" runat="server" />
        </ex:CardField>
        <ex:CardField ID="csFilterActive" runat="server" Caption="Active">
          <ex:ComboBox ID="FilterActive" runat="server">
            <ex:ListItem Value="1" Caption="Yes" />
            <ex:ListItem Value="0" Caption="No" />
          </ex:ComboBox>
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="ccFilter2" runat="server">
      <ex:CardSection ID="csFilter2" runat="server">
        <ex:CardField ID="cfFilterPage" runat="server" Caption="Page">
          <ex:ComboBox ID="FilterPage" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFilterAction" runat="server" Caption="Action">
          <ex:ComboBox ID="FilterAction" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crData" runat="server">
    <ex:CardColumn ID="ccData" runat="server">
      <ex:CardListView ID="csValidations" runat="server" Caption="Verifications">
        <ex:ListView ID="lst" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colPage" runat="server" Caption="Page" />
          <ex:ListViewColumn ID="colCategory" runat="server" Caption="Category" />
          <ex:ListViewColumn ID="colCriteria" runat="server" Caption="Criteria" />
          <ex:ListViewColumn ID="colAction" runat="server" Caption="Action" />
          <ex:ListViewColumn ID="colMessage" runat="server" Caption="Message" />
          <ex:ListViewColumn ID="colType" runat="server" Caption="Type" />
          <ex:ListViewColumn ID="colTiming" runat="server" Caption="Display options" />
          <ex:ListViewColumn ID="colFormat" runat="server" Caption="Format" />
          <ex:ListViewColumn ID="colEnabled" runat="server" Caption="Active" />
          <ex:ListViewColumn ID="colPriority" runat="server" Caption="Sort order" />
          <ex:ListViewColumn ID="colModified" runat="server" Caption="Modified" />
        </ex:ListView>
      </ex:CardListView>
      <ex:BCErrorMessages ID="errNoDataFound" runat="server" />
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
