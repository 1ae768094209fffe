<%@ Page Inherits="RalnoNo.RalnoNoDefinitionInsertTag" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Insert field code</title>
<script type="text/javascript">
function RalnoNoInsertTag(e) {
  var cell = e.target || e.srcElement; if (!cell || cell.tagName != 'TD') return;
  var field = new URLSearchParams(location.search).get('Field'), tag = '[' + cell.parentNode.cells[0].innerText + ']';
  if (window.opener && field) { var f = window.opener.document.getElementById(field); if (f) f.value += tag; }
  window.close();
}
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DefinitionID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Insert field code" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardListView ID="csColumns" runat="server" onclick="RalnoNoInsertTag(event)">
        <ex:ListView ID="ListColumns" runat="server" OnQuery="ListColumnsOnQuery" OnGetData="ListColumnsOnGetData">
          <ex:ListViewColumn ID="colAlias" runat="server" Caption="Alias" />
          <ex:ListViewColumn ID="colColumnName" runat="server" Caption="Column" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
