<%@ Page Inherits="QuavaVan.QuavaVanInsertProp" %>
<!DOCTYPE html>
<html>
<head><title>Easy Verify - Property</title>
<script type="text/javascript">
  // A click on a property's row puts "@<prop>" into the opener's field that the query names.
  document.addEventListener('click', function (e) {
    var row = e.target.closest ? e.target.closest('tr[data-key]') : null;
    var field = new URLSearchParams(location.search).get('Field');
    if (!row || !window.opener || !field) return;
    var f = window.opener.document.getElementById(field);
    if (f) f.value += '@' + row.getAttribute('data-key');
    window.close();
  });
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="PageID" runat="server" Hidden="true" />
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Verify" CaptionSuffix=":Properties" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnClose" runat="server" Caption="Close" Script="window.close()" />
  </ex:ButtonBar>
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardListView ID="csColumns" runat="server" Caption="Properties">
        <ex:ListView ID="ListColumns" runat="server" OnQuery="ListColumnsOnQuery" OnGetData="ListColumnsOnGetData">
          <ex:ListViewColumn ID="colName" runat="server" Caption="Property" />
          <ex:ListViewColumn ID="colCaption" runat="server" Caption="Description" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
