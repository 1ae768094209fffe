<%@ Control Inherits="SelvoRio.AlreTorListWidget" %>
<%@ Register TagPrefix="ex" Namespace="Exact.Web.UI.Controls.WebParts" Assembly="Exact" %>
<ex:WebPartProperties ID="Properties" runat="server">
  <ex:WebPartProperty ID="wpTitle" runat="server" Caption="Title"><ex:InputField ID="TitleField" runat="server" /></ex:WebPartProperty>
  <ex:WebPartProperty ID="wpEasyList" runat="server" Caption="Easy List"><ex:BrowseField ID="bfEasyList" runat="server" BrowserName="EasyLists" /></ex:WebPartProperty>
  <ex:WebPartProperty ID="wpParameters" runat="server" Caption="Parameters"><ex:BrowseField ID="Parameters" runat="server" /></ex:WebPartProperty>
  <ex:WebPartProperty ID="wpParametersJson" runat="server" Caption="Parameter values"><ex:InputField ID="ParametersJson" runat="server" /></ex:WebPartProperty>
  <ex:WebPartProperty ID="wpIconField" runat="server" Caption="Icon">
    <ex:ComboBox ID="IconField" runat="server">
      <ex:ListItem Value="list.svg" Caption="List" />
      <ex:ListItem Value="table.svg" Caption="Table" />
    </ex:ComboBox>
  </ex:WebPartProperty>
  <ex:WebPartProperty ID="wpShowColumnHeaders" runat="server" Caption="Column headers">
    <ex:ComboBox ID="ShowColumnHeaders" runat="server">
      <ex:ListItem Value="Y" Caption="Yes" />
      <ex:ListItem Value="N" Caption="No" />
    </ex:ComboBox>
  </ex:WebPartProperty>
</ex:WebPartProperties>
<asp:PlaceHolder ID="phCSS" runat="server" />
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:InputField ID="SelectedFavorite" runat="server" Hidden="true" />
<ex:BCErrorMessages ID="errLicense" runat="server" />
<ex:ListView ID="ResultList" runat="server" />
<ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
