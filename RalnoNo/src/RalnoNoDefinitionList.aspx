<%@ Page Inherits="RalnoNo.RalnoNoDefinitionList" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - List</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="if (window.opener) window.opener.location.reload(); window.close()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefLists" ErrorMessages="errMsg" />
  <ex:CardRow ID="crDef" runat="server">
    <ex:CardColumn ID="ccDef" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfName" runat="server" Caption="Name"><ex:InputField ID="Name" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDescription" runat="server" Caption="Description"><ex:MemoField ID="Description" runat="server" /></ex:CardField>
        <ex:CardField ID="cfUseNoData" runat="server" Caption="Use no-data region"><ex:CheckBox ID="UseNoData" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csQuery" runat="server" Caption="Query">
        <ex:CardField ID="cfConnection" runat="server" Caption="Connection"><ex:ComboBox ID="Connection" runat="server"><ex:ListItem Value="Synergy" Caption="Synergy" /></ex:ComboBox></ex:CardField>
        <ex:CardField ID="cfSQLQuerySelect" runat="server" Caption="Select"><ex:MemoField ID="SQLQuerySelect" runat="server" /></ex:CardField>
        <ex:CardField ID="cfSQLQueryFrom" runat="server" Caption="From"><ex:MemoField ID="SQLQueryFrom" runat="server" /></ex:CardField>
        <ex:CardField ID="cfSQLQueryWhere" runat="server" Caption="Where"><ex:MemoField ID="SQLQueryWhere" runat="server" /></ex:CardField>
        <ex:CardField ID="cfSQLQueryOrderBy" runat="server" Caption="Order by"><ex:MemoField ID="SQLQueryOrderBy" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crTab" runat="server">
    <ex:CardColumn ID="ccTab" runat="server">
      <ex:CardTabSection ID="csTab" runat="server">
        <ex:TabStrip ID="tabstp" runat="server">
          <ex:TabPage ID="tabColumns" runat="server" Caption="Columns">
            <ex:CardListView ID="csColumns" runat="server">
              <ex:ListView ID="ListColumns" runat="server" OnQuery="ListColumnsOnQuery" OnGetData="ListColumnsOnGetData">
                <ex:ListViewColumn ID="colAlias" runat="server" Caption="Alias" />
                <ex:ListViewColumn ID="colColumnName" runat="server" Caption="Column" />
                <ex:ListViewColumn ID="colDataType" runat="server" Caption="Data type" />
                <ex:ListViewColumn ID="colFormatting" runat="server" Caption="Formatting" />
                <ex:ListViewColumn ID="colBinaryType" runat="server" Caption="Type" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
          <ex:TabPage ID="tabSelection" runat="server" Caption="List parameters">
            <ex:CardListView ID="csSelection" runat="server">
              <ex:ListView ID="ListSelection" runat="server" OnQuery="ListSelectionOnQuery" OnGetData="ListSelectionOnGetData">
                <ex:ListViewColumn ID="colDefColumn" runat="server" Caption="Definition column" />
                <ex:ListViewColumn ID="colListColumn" runat="server" Caption="List column" />
                <ex:Button ID="btnSelectionAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
        </ex:TabStrip>
      </ex:CardTabSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
