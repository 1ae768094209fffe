<%@ Page Inherits="RalnoNo.RalnoNoGroupDef" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Definitions of a group</title>
<script type="text/javascript">
function ChangeSortOrder(recordID, moveUp) { SysSet('DisplayOrderRecordID', recordID); SysSet('DisplayOrderMoveUp', moveUp); SysSubmit(); }
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="GroupID" runat="server" Hidden="true" />
<ex:InputField ID="DisplayOrderMoveUp" runat="server" Hidden="true" />
<ex:InputField ID="DisplayOrderRecordID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Definition group" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="if (window.opener) window.opener.location.reload(); window.close()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfGroupIDTitle" runat="server" Caption="Group"><ex:InputField ID="GroupIDTitle" runat="server" Enabled="false" /></ex:CardField>
      </ex:CardSection>
      <ex:CardListView ID="clvDefinitions" runat="server" Caption="Definitions">
        <ex:ListView ID="List" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
          <ex:ListViewCheckBoxColumn ID="cCheck" runat="server" />
          <ex:ListViewColumn ID="colOrder" runat="server" Caption="Order" />
          <ex:ListViewColumn ID="colUp" runat="server" />
          <ex:ListViewColumn ID="colDown" runat="server" />
          <ex:ListViewColumn ID="colTitle" runat="server" Caption="Title" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoDataFound" runat="server" />
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
