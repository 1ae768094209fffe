<%@ Page Inherits="SelvoRio.AlreTorList" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - List</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
<asp:PlaceHolder ID="phCSS" runat="server" />
<ex:InputField ID="ID" runat="server" Hidden="true" />
<ex:InputField ID="HID" runat="server" Hidden="true" />
<ex:InputField ID="Title" runat="server" Hidden="true" />
<ex:InputField ID="noheader" runat="server" Hidden="true" />
<ex:InputField ID="nocaption" runat="server" Hidden="true" />
<ex:InputField ID="noparam" runat="server" Hidden="true" />
<ex:InputField ID="notitle" runat="server" Hidden="true" />
<ex:InputField ID="js" runat="server" Hidden="true" />
<ex:InputField ID="inscript" runat="server" Hidden="true" />
<ex:InputField ID="jquery" runat="server" Hidden="true" />
<ex:InputField ID="json" runat="server" Hidden="true" />
<ex:InputField ID="Excel" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderButton ID="hbExcel" runat="server" Caption="Excel" />
    <ex:HeaderButton ID="hbPrint" runat="server" Caption="Print" OnClick="AlreTorListPrint();" />
    <ex:HeaderButton ID="hbDefinition" runat="server" Caption="Definition" />
    <ex:HeaderButton ID="hbFavorite" runat="server" Caption="Favorite" />
    <ex:HeaderButton ID="hbAddWidget" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
    <ex:Button ID="btnParameters" runat="server" Caption="Parameters" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="SelvoRio.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errLicense" runat="server" />
  <ex:CardRow ID="cr" runat="server" />
  <ex:ListView ID="List" runat="server" />
  <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
</ex:CardControl>
</form>
</body>
</html>
