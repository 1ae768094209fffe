<%@ Page Inherits="QuavaVan.QuavaVanExport" %>
<!DOCTYPE html>
<html>
<head><title>Easy Verify - Export</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoExport" runat="server" Hidden="true" />
<ex:InputField ID="ExportID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Verify" CaptionSuffix=":Export">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnExport" runat="server" Caption="Export" Script="SysSet('DoExport', '1'); SysSubmit();" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="QuavaVanVerifications.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crFilter" runat="server">
    <ex:CardColumn ID="ccFilter1" runat="server">
      <ex:CardSection ID="csFilter1" runat="server" Caption="Filter">
        <ex:CardField ID="cfFilterEnabled" runat="server" Caption="Active">
          <ex:ComboBox ID="FilterEnabled" runat="server">
            <ex:ListItem Value="1" Caption="Yes" />
            <ex:ListItem Value="0" Caption="No" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfFilterCategory" runat="server" Caption="Category">
          <ex:ComboBox ID="FilterCategory" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFilterModified" runat="server" Caption="Modified">
          <ex:DateRange ID="FilterModified" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="ccFilter2" runat="server">
      <ex:CardSection ID="csFilter2" runat="server">
        <ex:CardField ID="cfFilterType" runat="server" Caption="Type">
          <ex:ComboBox ID="FilterType" runat="server">
            <ex:ListItem Value="E" Caption="Error" />
            <ex:ListItem Value="I" Caption="Information" />
            <ex:ListItem Value="P" Caption="Pop-up" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfFilterDisplayOptions" runat="server" Caption="Display options">
          <ex:ComboBox ID="FilterDisplayOptions" runat="server">
            <ex:ListItem Value="D" Caption="Display" />
            <ex:ListItem Value="S" Caption="On save" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfFilterPage" runat="server" Caption="Page">
          <ex:ComboBox ID="FilterPage" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfFilterAction" runat="server" Caption="Action">
          <ex:ComboBox ID="FilterAction" runat="server" ListValues="select DatabaseChar, Description, TermID from DDTests where TableName = 'QuavaVanVerifications' and FieldName = 'Action' order by SeqNr" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crData" runat="server">
    <ex:CardColumn ID="ccData" runat="server">
      <ex:CardListView ID="clvData" runat="server" Caption="Verifications">
        <ex:ListView ID="lst" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
          <ex:ListViewCheckBoxColumn ID="cCheck" runat="server" />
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
