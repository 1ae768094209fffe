<%@ Page Inherits="BribeNo.BribeNoSection" %>
<!DOCTYPE html>
<html>
<head><title>Easy Script - Section</title></head>
<body>
<form id="Baco" runat="server">
<script>
  function ChangeActive(id) { SysSet('ChangeActiveID', id); SysSubmit(); }
  function MoveUpDown(direction, id) { SysSet('MoveDirection', direction); SysSet('MoveID', id); SysSubmit(); }
  function showTranslate(url) { SysShowModalPopup(url, null, '60%', '60%', null); }
  function Translate() { SysSet('DoTranslate', '1'); SysSet('BCAction', 'Save'); SysSubmit(); }
  function AddPropertyCriteria() {
    var prop = document.getElementById('cmbPropsCriteria').value, criteria = document.getElementById('Criteria');
    if (prop) criteria.value += '@' + prop;
  }
  // Opens the snippet wizard for this page; the snippet it hands back is added to the script.
  function OpenWizard(mode) {
    var v = function (name) { return document.getElementsByName(name)[0].value; };
    var url = 'BribeNoSectionWizard.aspx?MyPageMode=' + mode + '&PageID=' + encodeURIComponent(v('PageID')) +
      '&IsRequest=' + v('IsRequest') + '&IsSearch=' + v('IsSearch') + '&IsWorkspace=' + v('IsWorkspace');
    SysShowModalPopup(url, null, '90%', '90%', function () {
      if (SysDialog.returnValue != null && SysDialog.returnValue != '') {
        var script = document.getElementById('Script');
        script.value = (script.value ? script.value + '\n' : '') + SysDialog.returnValue;
      }
    });
  }
</script>
<ex:InputField ID="DoTranslate" runat="server" Hidden="true" />
<ex:InputField ID="FilterEnabled" runat="server" Hidden="true" />
<ex:InputField ID="FilterTitleOperator" runat="server" Hidden="true" />
<ex:InputField ID="FilterTitle" runat="server" Hidden="true" />
<ex:InputField ID="FilterSectionType" runat="server" Hidden="true" />
<ex:InputField ID="FilterTabPage" runat="server" Hidden="true" />
<ex:InputField ID="FilterPage" runat="server" Hidden="true" />
<ex:InputField ID="FilterModified_From" runat="server" Hidden="true" />
<ex:InputField ID="FilterModified_To" runat="server" Hidden="true" />
<ex:InputField ID="MoveDirection" runat="server" Hidden="true" />
<ex:InputField ID="MoveID" runat="server" Hidden="true" />
<ex:InputField ID="ChangeActiveID" runat="server" Hidden="true" />
<ex:InputField ID="IsRequest" runat="server" Hidden="true" />
<ex:InputField ID="IsSearch" runat="server" Hidden="true" />
<ex:InputField ID="IsWorkspace" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnSaveNew" runat="server" Caption="Save + New" Action="SaveNew" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="BribeNoSections" ErrorMessages="errMsg" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csPage" runat="server" Caption="Page">
        <ex:CardField ID="cfPage" runat="server" Caption="Page">
          <ex:ComboBox ID="PageID" runat="server" onchange="SysSubmit()" />
        </ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csTitle" runat="server" Caption="Section">
        <ex:CardField ID="cfTitle" runat="server" Caption="Title">
          <ex:InputField ID="Caption" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfCaptionID" runat="server" Caption="Term ID">
          <ex:InputField ID="CaptionID" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfTitleTranslated" runat="server" Caption="Translations">
          <ex:Image ID="imgTerm" runat="server" ImageSource="translate.svg" ToolTip="Translate" OnClick="Translate()" />
          <ex:Image ID="imgTranslated" runat="server" ImageSource="check.svg" ToolTip="Translated" Visible="false" />
        </ex:CardField>
        <ex:CardField ID="cfSectionType" runat="server" Caption="Type">
          <ex:ComboBox ID="SectionType" runat="server" onchange="SysSubmit()" />
        </ex:CardField>
        <ex:CardField ID="cfShowCaption" runat="server" Caption="Show caption">
          <ex:CheckBox ID="ShowCaption" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfEnabled" runat="server" Caption="Enabled">
          <ex:CheckBox ID="Enabled" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfDescription" runat="server" Caption="Description">
          <ex:MemoField ID="Description" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfRoleIDs" runat="server" Caption="Roles">
          <ex:BrowseField ID="RoleIDs" runat="server" BrowserName="Roles" />
        </ex:CardField>
        <ex:CardField ID="cfCategory" runat="server" Caption="Category">
          <ex:ComboBox ID="CategoryID" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfParentSectionID" runat="server" Caption="Tab">
          <ex:ComboBox ID="ParentSectionID" runat="server" onchange="SysSubmit()" />
        </ex:CardField>
        <ex:CardField ID="cfFullRow" runat="server" Caption="Full row">
          <ex:CheckBox ID="FullRow" runat="server" />
        </ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csScript" runat="server" Caption="Script">
        <ex:CardField ID="cfScript" runat="server" Caption="Script">
          <ex:MemoField ID="Script" runat="server" />
        </ex:CardField>
        <ex:Button ID="btnAddEasyList" runat="server" Caption="Add" CaptionSuffix=":Easy List" Script="OpenWizard(1)" />
        <ex:Button ID="btnAddButtons" runat="server" Caption="Add" CaptionSuffix=":Buttons" Script="OpenWizard(2)" />
        <ex:Button ID="btnAddButtonsToButtonBar" runat="server" Caption="Add" CaptionSuffix=":Buttons to button bar" Script="OpenWizard(5)" />
        <ex:Button ID="btnAddMonitor" runat="server" Caption="Add" CaptionSuffix=":Monitor" Script="OpenWizard(3)" />
        <ex:Button ID="btnAddMonitorItems" runat="server" Caption="Add" Script="OpenWizard(6)" />
        <ex:Button ID="btnAddMonitorReplace" runat="server" Caption="Add" Script="OpenWizard(4)" />
      </ex:CardSection>
      <ex:CardSection ID="csCriteria" runat="server" Caption="Criteria">
        <ex:CardField ID="cfConnection" runat="server" Caption="Connection">
          <ex:ComboBox ID="Connection" runat="server" ValidationDefault="Synergy">
            <ex:ListItem Value="Synergy" Caption="Synergy" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfIsSqlCriteria" runat="server" Caption="SQL criteria">
          <ex:CheckBox ID="IsSqlCriteria" runat="server" onclick="SysSubmit()" />
        </ex:CardField>
        <ex:CardField ID="cfCriteria" runat="server" Caption="Criteria">
          <ex:MemoField ID="Criteria" runat="server" />
          <ex:ComboBox ID="cmbPropsCriteria" runat="server" />
          <ex:Button ID="btnPropsCriteria" runat="server" Caption="Add" CaptionSuffix=":Property" Script="AddPropertyCriteria()" />
        </ex:CardField>
        <ex:CardField ID="cfTableName" runat="server" Caption="Table" Visible="false">
          <ex:InputField ID="PageTableName" runat="server" />
        </ex:CardField>
      </ex:CardSection>
      <ex:CardListView ID="csSections" runat="server" Caption="Sections">
        <ex:ListView ID="List" runat="server" OnQuery="List_OnQuery" OnGetData="List_OnGetData">
          <ex:ListViewColumn ID="colCaption" runat="server" Caption="Title" />
          <ex:ListViewColumn ID="colEnabled" runat="server" Caption="Enabled" />
          <ex:ListViewColumn ID="colUp" runat="server" />
          <ex:ListViewColumn ID="colDown" runat="server" />
        </ex:ListView>
        <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
