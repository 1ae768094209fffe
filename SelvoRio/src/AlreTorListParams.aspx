<%@ Page Inherits="SelvoRio.AlreTorListParams" %>
<!DOCTYPE html>
<html>
<head><title>Easy List - Parameters</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /><script src="AlreTorList.js"></script></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="ID" runat="server" Hidden="true" />
<ex:InputField ID="HID" runat="server" Hidden="true" />
<ex:InputField ID="Title" runat="server" Hidden="true" />
<ex:InputField ID="noheader" runat="server" Hidden="true" />
<ex:InputField ID="js" runat="server" Hidden="true" />
<ex:InputField ID="inscript" runat="server" Hidden="true" />
<ex:InputField ID="jquery" runat="server" Hidden="true" />
<ex:InputField ID="ParamsJson" runat="server" Hidden="true" />
<ex:InputField ID="ParamAction" runat="server" Hidden="true" />
<ex:InputField ID="InWidget" runat="server" Hidden="true" />
<ex:InputField ID="IsModal" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnShow" runat="server" Caption="Show" Script="SysSet('ParamAction','1');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" Script="history.back()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errLicense" runat="server" />
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server" />
</ex:CardControl>
</form>
</body>
</html>
