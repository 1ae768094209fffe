<%@ Page Inherits="RalnoNo.RalnoNoDefinitionQueryToClipboard" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Query</title></head>
<body>
<form id="Baco" runat="server">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Query" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csQuery" runat="server">
        <ex:CardField ID="cfQuery" runat="server" Caption="Query"><ex:MemoField ID="Query" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">var q = document.getElementById('Query'); q.focus(); q.select();</script>
</body>
</html>
