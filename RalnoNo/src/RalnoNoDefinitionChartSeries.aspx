<%@ Page Inherits="RalnoNo.RalnoNoDefinitionChartSeries" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Chart series</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefChartSeries" ErrorMessages="errmsg" />
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfChart" runat="server" Caption="Chart"><ex:InputField ID="ChartIDName" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfColumnAlias" runat="server" Caption="Column"><ex:ComboBox ID="ColumnAlias" runat="server" /></ex:CardField>
        <ex:CardField ID="cfCaption" runat="server" Caption="Caption"><ex:InputField ID="SeriesCaption" runat="server" DataField="Caption" /></ex:CardField>
        <ex:CardField ID="cfDisplayOrder" runat="server" Caption="Order"><ex:InputField ID="DisplayOrder" runat="server" /></ex:CardField>
        <ex:CardField ID="cfColor" runat="server" Caption="Colour"><ex:InputField ID="Color" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
