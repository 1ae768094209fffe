<%@ Page Inherits="QuavaVan.QuavaVanImport" %>
<!DOCTYPE html>
<html>
<head><title>Easy Verify - Import</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server" enctype="multipart/form-data">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Verify" CaptionSuffix=":Import">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnDisplay" runat="server" Caption="Display" />
    <ex:Button ID="btnImport" runat="server" Caption="Import" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="QuavaVanVerifications.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crImport" runat="server">
    <ex:CardColumn ID="ccImport" runat="server">
      <ex:CardSection ID="csImport" runat="server" Caption="Import">
        <ex:CardField ID="cfFile" runat="server" Caption="File">
          <input type="file" id="FileAttachment" runat="server" />
        </ex:CardField>
      </ex:CardSection>
      <ex:CardListView ID="clvConfirm" runat="server" Caption="Verifications">
        <ex:ListView ID="lvConfirm" runat="server" OnGetData="lvConfirm_OnGetData">
          <ex:ListViewCheckBoxColumn ID="cCheck" runat="server" />
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colAction" runat="server" Caption="Action" />
          <ex:ListViewColumn ID="colType" runat="server" Caption="Type" />
          <ex:ListViewColumn ID="colTiming" runat="server" Caption="Display options" />
          <ex:ListViewColumn ID="colExists" runat="server" Caption="Overwrite" />
          <ex:ListViewColumn ID="colConnection" runat="server" Caption="Connection" />
          <ex:ListViewColumn ID="colUseConnection" runat="server" Caption="Use connection" />
          <ex:ListViewColumn ID="colUseN8n" runat="server" Caption="n8n connection" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
