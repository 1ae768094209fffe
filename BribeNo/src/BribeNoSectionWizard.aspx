<%@ Page Inherits="BribeNo.BribeNoSectionWizard" %>
<!DOCTYPE html>
<html>
<head><title>Easy Script - Wizard</title></head>
<body>
<form id="Baco" runat="server">
<script>
  function AddPrimaryKeyProperty(inputName, placeholder) { document.getElementById(inputName).value += placeholder; }
  function IconChanged(select, imgID) { document.getElementById(imgID).src = select.value ? 'images/' + select.value : 'images/Blank.png'; }
</script>
<ex:InputField ID="PageID" runat="server" Hidden="true" />
<ex:InputField ID="MyPageMode" runat="server" Hidden="true" />
<ex:InputField ID="Generate" runat="server" Hidden="true" />
<ex:InputField ID="DeleteLineID" runat="server" Hidden="true" />
<ex:InputField ID="AddLine" runat="server" Hidden="true" />
<ex:InputField ID="CurrentElementID" runat="server" Hidden="true" />
<ex:InputField ID="IsRequest" runat="server" Hidden="true" />
<ex:InputField ID="IsSearch" runat="server" Hidden="true" />
<ex:InputField ID="IsRequestType" runat="server" Hidden="true" />
<ex:InputField ID="IsWorkspace" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" />
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnOk" runat="server" Caption="OK" Script="SysSet('Generate','1');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" Script="SysCloseModalPopup()" />
    <ex:Button ID="btnAdd" runat="server" Caption="Add" Script="SysSet('AddLine','1');SysSubmit()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="crPropertyBrowser" runat="server">
    <ex:CardColumn ID="ccPropertyBrowser" runat="server">
      <ex:CardSection ID="csPropertyBrowser" runat="server">
        <ex:CardField ID="cfPropertyBrowser" runat="server" Caption="Property">
          <ex:BrowseField ID="PropertyBrowser" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crEasyList" runat="server">
    <ex:CardColumn ID="ccEasyList" runat="server">
      <ex:CardSection ID="alreTorList" runat="server" Caption="Easy List">
        <ex:CardField ID="cfEasyList" runat="server" Caption="Easy List">
          <ex:BrowseField ID="bfEasyList" runat="server" BrowserName="EasyLists" />
        </ex:CardField>
        <ex:CardField ID="alreTorListType" runat="server" Caption="Type">
          <ex:ComboBox ID="EasyListType" runat="server" ValidationDefault="2">
            <ex:ListItem Value="1" Caption="iframe" />
            <ex:ListItem Value="2" Caption="div" />
          </ex:ComboBox>
        </ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="Cardsection1" runat="server" Caption="Options">
        <ex:CardField ID="cfEasyListOptionNoHeader" runat="server" Caption="No header">
          <ex:CheckBox ID="EasyListOptionNoHeader" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfEasyListOptionNoTitle" runat="server" Caption="No title">
          <ex:CheckBox ID="EasyListOptionNoTitle" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfEasyListOptionNoParam" runat="server" Caption="No parameters">
          <ex:CheckBox ID="EasyListOptionNoParam" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfEasyListOptionJson" runat="server" Caption="JSON">
          <ex:CheckBox ID="EasyListOptionJson" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfEasyListOptionLazy" runat="server" Caption="Lazy load">
          <ex:CheckBox ID="EasyListOptionLazy" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crButtons" runat="server">
    <ex:CardColumn ID="ccButtons" runat="server">
      <ex:CardSection ID="csButtonsSettings" runat="server">
        <ex:CardField ID="cfButtonsAlignment" runat="server" Caption="Alignment">
          <ex:ComboBox ID="ButtonsAlignment" runat="server" ValidationDefault="1">
            <ex:ListItem Value="1" Caption="Left" />
            <ex:ListItem Value="2" Caption="Right" />
          </ex:ComboBox>
        </ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csButtons" runat="server" Caption="Buttons">
        <ex:ListView ID="lstButtons" runat="server">
          <ex:ListViewColumn ID="colButtonsTitle" runat="server" Caption="Title" />
          <ex:ListViewColumn ID="colButtonsURL" runat="server" Caption="URL" />
          <ex:ListViewColumn ID="colButtonsJavaScript" runat="server" Caption="JavaScript" />
          <ex:ListViewColumn ID="colButtonsActionDelete" runat="server" />
        </ex:ListView>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crMonitor" runat="server">
    <ex:CardColumn ID="ccMonitor" runat="server">
      <ex:CardSection ID="csMonitor" runat="server" Caption="Monitor">
        <p>A monitor with two sample items is added.</p>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crMonitorItems" runat="server">
    <ex:CardColumn ID="ccMonitorItems" runat="server">
      <ex:CardSection ID="csMonitorItems" runat="server" Caption="Monitor items">
        <ex:ListView ID="lstMonitorItems" runat="server">
          <ex:ListViewColumn ID="colMonitorItemsTitle" runat="server" Caption="Title" />
          <ex:ListViewColumn ID="colMonitorItemsURL" runat="server" Caption="URL" />
          <ex:ListViewColumn ID="colMonitorItemsPopup" runat="server" Caption="Popup" />
          <ex:ListViewColumn ID="colMonitorItemsIcon" runat="server" Caption="Icon" />
          <ex:ListViewColumn ID="colMonitorItemsActionDelete" runat="server" />
        </ex:ListView>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crMonitorReplace" runat="server">
    <ex:CardColumn ID="ccMonitorReplace" runat="server">
      <ex:CardSection ID="csMonitorReplace" runat="server" Caption="Monitor items">
        <ex:ListView ID="lstMonitorReplace" runat="server">
          <ex:ListViewColumn ID="colMonitorReplaceID" runat="server" Caption="ID" />
          <ex:ListViewColumn ID="colMonitorReplaceURL" runat="server" Caption="URL" />
          <ex:ListViewColumn ID="colMonitorReplaceTitle" runat="server" Caption="Title" />
          <ex:ListViewColumn ID="colMonitorReplaceActionDelete" runat="server" />
        </ex:ListView>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
