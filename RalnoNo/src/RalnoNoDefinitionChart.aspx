<%@ Page Inherits="RalnoNo.RalnoNoDefinitionChart" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Chart</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Add" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="if (window.opener) window.opener.location.reload(); window.close()" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefCharts" ErrorMessages="errmsg" />
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crGeneral" runat="server">
    <ex:CardColumn ID="ccGeneral" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfDefinition" runat="server" Caption="Definition"><ex:InputField ID="DefIDTitle" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfName" runat="server" Caption="Name"><ex:InputField ID="ChartName" runat="server" DataField="Name" /></ex:CardField>
        <ex:CardField ID="cfDescription" runat="server" Caption="Description"><ex:MemoField ID="Description" runat="server" /></ex:CardField>
        <ex:CardField ID="cfList" runat="server" Caption="List"><ex:ComboBox ID="ListID" runat="server" onchange="SysSubmit()" /></ex:CardField>
        <ex:CardField ID="cfChartType" runat="server" Caption="Chart type"><ex:ComboBox ID="ChartType" runat="server" /></ex:CardField>
        <ex:CardField ID="cfLabelColumn" runat="server" Caption="Label column"><ex:ComboBox ID="LabelColumn" runat="server" /></ex:CardField>
        <ex:CardField ID="cfColorColumn" runat="server" Caption="Colour column"><ex:ComboBox ID="ColorColumn" runat="server" /></ex:CardField>
        <ex:CardField ID="cfMaxRows" runat="server" Caption="Maximum rows"><ex:InputField ID="MaxRows" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="ccLayout" runat="server">
      <ex:CardSection ID="csLayout" runat="server" Caption="Layout">
        <ex:CardField ID="cfTitle" runat="server" Caption="Title"><ex:InputField ID="ChartTitle" runat="server" DataField="Title" /></ex:CardField>
        <ex:CardField ID="cfShowLegend" runat="server" Caption="Show legend"><ex:CheckBox ID="ShowLegend" runat="server" /></ex:CardField>
        <ex:CardField ID="cfLegendPosition" runat="server" Caption="Legend position"><ex:ComboBox ID="LegendPosition" runat="server" /></ex:CardField>
        <ex:CardField ID="cfShowDataLabels" runat="server" Caption="Show data labels"><ex:CheckBox ID="ShowDataLabels" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDataLabelFormat" runat="server" Caption="Data label format"><ex:InputField ID="DataLabelFormat" runat="server" /></ex:CardField>
        <ex:CardField ID="cfCategoryAxisTitle" runat="server" Caption="Category axis title"><ex:InputField ID="CategoryAxisTitle" runat="server" /></ex:CardField>
        <ex:CardField ID="cfValueAxisTitle" runat="server" Caption="Value axis title"><ex:InputField ID="ValueAxisTitle" runat="server" /></ex:CardField>
        <ex:CardField ID="cfWidth" runat="server" Caption="Width"><ex:InputField ID="ChartWidth" runat="server" DataField="Width" /></ex:CardField>
        <ex:CardField ID="cfHeight" runat="server" Caption="Height"><ex:InputField ID="ChartHeight" runat="server" DataField="Height" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crSeries" runat="server">
    <ex:CardColumn ID="ccSeries" runat="server">
      <ex:CardListView ID="csSeries" runat="server" Caption="Series">
        <ex:ListView ID="ListSeries" runat="server" OnQuery="ListSeriesOnQuery" OnGetData="ListSeriesOnGetData">
          <ex:ListViewColumn ID="colOrder" runat="server" Caption="Order" />
          <ex:ListViewColumn ID="colColumn" runat="server" Caption="Column" />
          <ex:ListViewColumn ID="colCaption" runat="server" Caption="Caption" />
          <ex:ListViewColumn ID="colColor" runat="server" Caption="Colour" />
          <ex:Button ID="btnSeriesAdd" runat="server" Caption="Add" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
