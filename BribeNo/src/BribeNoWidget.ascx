<%@ Control Inherits="BribeNo.BribeNoWidget" %>
<ex:WebPartProperties ID="Properties" runat="server">
  <ex:WebPartProperty ID="wpTitle" runat="server" Caption="Title">
    <ex:InputField ID="TitleField" runat="server" />
  </ex:WebPartProperty>
  <ex:WebPartProperty ID="wpEasyScript" runat="server" Caption="Easy Script">
    <ex:BrowseField ID="bEasyScript" runat="server" BrowserName="EasyScripts" />
  </ex:WebPartProperty>
</ex:WebPartProperties>
<ex:BCErrorMessages ID="errLicense" runat="server" />
<asp:PlaceHolder ID="phScript" runat="server" />
