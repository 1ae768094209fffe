<%@ Page Inherits="BribeNo.BribeNoExport" %>
<!DOCTYPE html>
<html>
<head><title>Easy Script - Export</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoExport" runat="server" Hidden="true" />
<ex:InputField ID="ExportID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Script" CaptionSuffix=":Export">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnExport" runat="server" Caption="Export" Script="SysSet('DoExport','1');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="BribeNoSections.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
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
          <ex:ComboBox ID="FilterTabPage" runat="server"/>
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
      <ex:CardListView ID="clvData" runat="server" Caption="Sections">
        <ex:ListView ID="List" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
          <ex:ListViewCheckBoxColumn ID="cCheck" runat="server" />
          <ex:ListViewColumn ID="colCaption" runat="server" Caption="Title" />
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colType" runat="server" Caption="Type" />
          <ex:ListViewColumn ID="colParent" runat="server" Caption="Tab" />
          <ex:ListViewColumn ID="colPage" runat="server" Caption="Page" />
          <ex:ListViewColumn ID="colPageType" runat="server" Caption="Page type" />
          <ex:ListViewColumn ID="colEnabled" runat="server" Caption="Enabled" />
          <ex:ListViewColumn ID="Listviewcolumn1" runat="server" Caption="Created" />
          <ex:ListViewColumn ID="Listviewcolumn2" runat="server" Caption="Modified" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
