<%@ Page Inherits="RalnoNo.RalnoNoDefinitionEnvVars" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Person and manager fields</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:InputField ID="DefID" runat="server" Hidden="true" />
<ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefEnvVars" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Person and manager fields">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crEnvVars" runat="server">
    <ex:CardColumn ID="ccEnvVars" runat="server">
      <ex:CardListView ID="csEnvVars" runat="server">
        <ex:ListView ID="ListEnvVars" runat="server" OnQuery="ListEnvVarsOnQuery" OnGetData="ListEnvVarsOnGetData">
          <ex:ListViewColumn ID="colLevel" runat="server" Caption="Level" />
          <ex:ListViewColumn ID="colColumnName" runat="server" Caption="Column" />
          <ex:ListViewColumn ID="colDisplayName" runat="server" Caption="Name" />
          <ex:ListViewCheckBoxColumn ID="cCheck" runat="server" Caption="In use" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
