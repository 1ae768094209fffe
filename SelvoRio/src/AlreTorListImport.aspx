<%@ Page Inherits="SelvoRio.AlreTorListImport" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Import</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server" enctype="multipart/form-data">
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy List" CaptionSuffix="-Import">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnDisplay" runat="server" Caption="Display" />
    <ex:Button ID="btnImport" runat="server" Caption="Import" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="SelvoRio.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crImport" runat="server">
    <ex:CardColumn ID="ccImport" runat="server">
      <ex:CardSection ID="csImport" runat="server" Caption="File">
        <ex:CardField ID="cfFile" runat="server" Caption="XML file"><input type="file" id="FileAttachment" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csApprove" runat="server" Caption="Approve">
        <ex:CardField ID="cfApprove" runat="server" Caption="Approve the imported lists"><ex:CheckBox ID="chkApprove" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardListView ID="clvConfirm" runat="server" Caption="Lists">
        <ex:ListView ID="lvConfirm" runat="server" OnGetData="lvConfirm_OnGetData">
          <ex:ListViewCheckBoxColumn ID="cCheck" runat="server" />
          <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colConnection" runat="server" Caption="Connection" />
          <ex:ListViewColumn ID="colNewConnection" runat="server" Caption="New connection" />
          <ex:ListViewColumn ID="colOverwrite" runat="server" Caption="Overwrite" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
