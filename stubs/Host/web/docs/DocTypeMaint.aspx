<%@ Page Inherits="Host.DocTypeMaint" %>
<!DOCTYPE html>
<html>
<head><title>Host - document type</title></head>
<body>
<form id="Baco" runat="server">
<ex:Header ID="hdr" runat="server" Caption="Document type" />
<ex:ButtonBar ID="Buttons" runat="server">
  <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
</ex:ButtonBar>
<ex:BCDataSource ID="bc" runat="server" Entity="BacoDiscussionFixedTypes" ErrorMessages="errMsg" />
<ex:BCErrorMessages ID="errMsg" runat="server" />
<ex:InputField ID="DocTypeID" runat="server" DataField="TypeID" Enabled="false" />
<ex:InputField ID="Description" runat="server" />
<ex:TabPage ID="TabMore" runat="server" Caption="More">
  <table id="Table4" runat="server"><tr><td>Active</td><td><ex:CheckBox ID="Active" runat="server" /></td></tr></table>
</ex:TabPage>
</form>
</body>
</html>
