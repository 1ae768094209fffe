<%@ Page Inherits="Host.DocDocumentEdit" %>
<!DOCTYPE html>
<html>
<head><title>Host - new document</title></head>
<body>
<form id="Baco" runat="server" enctype="multipart/form-data">
<ex:Header ID="hdr" runat="server" Caption="New document" />
<ex:ButtonBar ID="Buttons" runat="server">
  <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
</ex:ButtonBar>
<ex:BCDataSource ID="bc" runat="server" Entity="BDDocument" ErrorMessages="errMsg" />
<ex:BCErrorMessages ID="errMsg" runat="server" />
<ex:CardField ID="cfType" runat="server" Caption="Type"><ex:ComboBox ID="Type" runat="server" ListValues="select TypeID, Description from BacoDiscussionFixedTypes where Active = 1 order by Description" /></ex:CardField>
<ex:CardField ID="cfSubject" runat="server" Caption="Subject"><ex:InputField ID="Subject" runat="server" /></ex:CardField>
<ex:CardField ID="cfStatus" runat="server" Caption="Status"><ex:ComboBox ID="Status" runat="server"><ex:ListItem Value="30" Caption="Approved" /></ex:ComboBox></ex:CardField>
<ex:CardField ID="cfFile" runat="server" Caption="File"><input type="file" id="File" runat="server" /></ex:CardField>
</form>
</body>
</html>
