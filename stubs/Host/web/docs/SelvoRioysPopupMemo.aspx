<%@ Page Inherits="Exact.Web.UI.Page.Base" %>
<%-- Stand-in for the host's memo popup: edits the text that the opener passes (SysDialog.args, in parts) and hands it back through returnValue; Mode=1 shows it read-only. --%>
<!DOCTYPE html>
<html>
<head><title>Host - memo</title></head>
<body>
<form id="Baco" runat="server">
  <textarea id="Memo" style="width:98%;height:80vh;font-family:monospace"></textarea>
  <div><button type="button" id="btnOK" onclick="window.parent.returnValue = SysGetElement('Memo').value; SysCloseModalPopup();">OK</button>
  <button type="button" onclick="SysCloseModalPopup();">Cancel</button></div>
</form>
<script>
  var memo = SysGetElement('Memo'), args = window.parent.SysDialog ? window.parent.SysDialog.args : null;
  memo.value = args ? args.join('') : '';
  if (/[?&]Mode=1/.test(location.search)) { memo.readOnly = true; $('#btnOK').hide(); }
</script>
</body>
</html>
