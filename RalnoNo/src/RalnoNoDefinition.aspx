<%@ Page Inherits="RalnoNo.RalnoNoDefinition" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Definition</title>
<script type="text/javascript">
function RalnoNoStatus(status) { SysSet('NewStatus', status); SysSet('BCAction', 'Authorize'); SysSubmit(); }
function RalnoNoQueryText() {
  var parts = ['SQLQuerySelect', 'SQLQueryFrom', 'SQLQueryWhere', 'SQLQueryOrderBy'], sql = '';
  for (var i = 0; i < parts.length; i++) { var v = document.getElementById(parts[i]).value; if (v) sql += v + '\n'; }
  return sql;
}
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="NewStatus" runat="server" Hidden="true" />
<ex:InputField ID="DoCopy" runat="server" Hidden="true" />
<ex:InputField ID="DoValidate" runat="server" Hidden="true" />
<ex:InputField ID="DoCreateSelect" runat="server" Hidden="true" />
<ex:InputField ID="currentTab" runat="server" Hidden="true" />
<ex:InputField ID="cacheid" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy WordMerge definition" CaptionID="421008">
    <ex:HeaderButton ID="hbWordTemplate" runat="server" ToolTip="Word template" Visible="false" />
    <ex:HeaderButton ID="hbWordMacro" runat="server" ToolTip="Word macro" Visible="false" />
    <ex:HeaderButton ID="hbExport" runat="server" ToolTip="Export" Visible="false" />
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Authorize" />
    <ex:Button ID="btnDevelopment" runat="server" Caption="Development" OnClick="RalnoNoStatus('D')" />
    <ex:Button ID="btnTest" runat="server" Caption="Test" OnClick="RalnoNoStatus('T')" />
    <ex:Button ID="btnRelease" runat="server" Caption="Release" OnClick="RalnoNoStatus('R')" />
    <ex:Button ID="btnArchived" runat="server" Caption="Archive" OnClick="RalnoNoStatus('A')" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnCopy" runat="server" Caption="Copy" OnClick="SysSet('DoCopy','1');SysSet('BCAction','Authorize');SysSubmit()" />
    <ex:Button ID="btnGenerate" runat="server" Caption="Generate" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="RalnoNoMenuMaint.aspx" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefs" ErrorMessages="validationMessages" />
  <ex:BCErrorMessages ID="validationMessages" runat="server" />
  <ex:CardRow ID="crDef" runat="server">
    <ex:CardColumn ID="ccDef" runat="server">
      <ex:CardSection ID="csGeneral" runat="server" Caption="General">
        <ex:CardField ID="cfTitle" runat="server" Caption="Title">
          <ex:InputField ID="DefinitionTitle" runat="server" DataField="Title" />
        </ex:CardField>
        <ex:CardField ID="cfStatus" runat="server" Caption="Status">
          <ex:ComboBox ID="Status" runat="server" Enabled="false" ListValues="select DatabaseChar, Description, TermID from DDTests where TableName = 'RalnoNoDefs' and FieldName = 'Status' order by SeqNr" />
        </ex:CardField>
        <ex:CardField ID="cfDescription" runat="server" Caption="Description">
          <ex:MemoField ID="Description" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfTemplateDocumentID" runat="server" Caption="Template document">
          <ex:BrowseField ID="TemplateDocumentID" runat="server" BrowserName="Documents" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crBehaviour" runat="server">
    <ex:CardColumn ID="ccBehaviour2" runat="server">
      <ex:CardSection ID="csBehaviour2" runat="server" Caption="Behaviour">
        <ex:CardField ID="cfNewPagePerRecord" runat="server" Caption="New page per record">
          <ex:CheckBox ID="NewPagePerRecord" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfBackgroundJob" runat="server" Caption="Run in background job">
          <ex:CheckBox ID="RunInBackgroundJob" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="ccBehaviour3" runat="server">
      <ex:CardSection ID="csBehaviour3" runat="server">
        <ex:CardField ID="cfSkipPreview" runat="server" Caption="Skip preview">
          <ex:CheckBox ID="SkipPreview" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfSkipResult" runat="server" Caption="Skip result">
          <ex:CheckBox ID="SkipResult" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crQuery" runat="server">
    <ex:CardColumn ID="ccQuery" runat="server">
      <ex:CardSection ID="csQuery" runat="server" Caption="Query">
        <ex:CardField ID="cfConnection" runat="server" Caption="Connection">
          <ex:ComboBox ID="Connection" runat="server"><ex:ListItem Value="Synergy" Caption="Synergy" /></ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfSQLQuerySelect" runat="server" Caption="Select">
          <ex:MemoField ID="SQLQuerySelect" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfSQLQueryFrom" runat="server" Caption="From">
          <ex:MemoField ID="SQLQueryFrom" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfSQLQueryWhere" runat="server" Caption="Where">
          <ex:MemoField ID="SQLQueryWhere" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfSQLQueryOrderBy" runat="server" Caption="Order by">
          <ex:MemoField ID="SQLQueryOrderBy" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfSQLQueryButtons" runat="server">
          <ex:Button ID="btnValidate" runat="server" Caption="Validate" OnClick="SysSet('DoValidate','1');SysSubmit()" />
          <ex:Button ID="btnCopyQuery" runat="server" Caption="Query to clipboard" OnClick="OpenModalWindow('RalnoNoDefinitionQueryToClipboard.aspx?sql=' + encodeURIComponent(RalnoNoQueryText()), 800, 400)" />
          <ex:Button ID="btnCreateSelect" runat="server" Caption="Create SELECT" OnClick="SysSet('DoCreateSelect','1');SysSubmit()" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crTab" runat="server">
    <ex:CardColumn ID="ccTab" runat="server">
      <ex:CardTabSection ID="csTab" runat="server">
        <ex:TabStrip ID="tab" runat="server">
          <ex:TabPage ID="tabColumns" runat="server" Caption="Columns">
            <ex:CardListView ID="csColumns" runat="server">
              <ex:ListView ID="ListColumns" runat="server" OnQuery="ListColumnsOnQuery" OnGetData="ListColumnsOnGetData">
                <ex:ListViewColumn ID="colAlias" runat="server" Caption="Alias" />
                <ex:ListViewColumn ID="colColumnName" runat="server" Caption="Column" />
                <ex:ListViewColumn ID="colDataType" runat="server" Caption="Data type" />
                <ex:ListViewColumn ID="colFormatting" runat="server" Caption="Formatting" />
                <ex:ListViewColumn ID="colBinaryType" runat="server" Caption="Type" />
              </ex:ListView>
              <ex:ListView ID="ListEmpData" runat="server" Caption="Employee" OnQuery="ListEmpDataOnQuery" OnGetData="ListEmpDataOnGetData">
                <ex:ListViewColumn ID="colEmpColumn" runat="server" Caption="Column" />
                <ex:ListViewColumn ID="colEmpName" runat="server" Caption="Name" />
                <ex:Button ID="btnEmpDataEdit" runat="server" Caption="Edit" />
              </ex:ListView>
              <ex:ListView ID="ListManagerData" runat="server" Caption="Manager" OnQuery="ListManagerDataOnQuery" OnGetData="ListManagerDataOnGetData">
                <ex:ListViewColumn ID="colMgrColumn" runat="server" Caption="Column" />
                <ex:ListViewColumn ID="colMgrName" runat="server" Caption="Name" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
          <ex:TabPage ID="tabLists" runat="server" Caption="Lists">
            <ex:CardListView ID="csLists" runat="server">
              <ex:ListView ID="ListLists" runat="server" OnQuery="ListListsOnQuery" OnGetData="ListListsOnGetData">
                <ex:ListViewColumn ID="colListName" runat="server" Caption="Name" />
                <ex:ListViewColumn ID="colListDescription" runat="server" Caption="Description" />
                <ex:ListViewColumn ID="colListConnection" runat="server" Caption="Connection" />
                <ex:ListViewColumn ID="colListParams" runat="server" Caption="Parameters" />
                <ex:Button ID="btnListAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
          <ex:TabPage ID="tabCharts" runat="server" Caption="Charts">
            <ex:CardListView ID="csCharts" runat="server">
              <ex:ListView ID="ListCharts" runat="server" OnQuery="ListChartsOnQuery" OnGetData="ListChartsOnGetData">
                <ex:ListViewColumn ID="colChartName" runat="server" Caption="Name" />
                <ex:ListViewColumn ID="colChartType" runat="server" Caption="Type" />
                <ex:ListViewColumn ID="colChartList" runat="server" Caption="List" />
                <ex:ListViewColumn ID="colChartDescription" runat="server" Caption="Description" />
                <ex:ListViewColumn ID="colChartSeries" runat="server" Caption="Series" />
                <ex:Button ID="btnChartAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
          <ex:TabPage ID="tabOutputFormats" runat="server" Caption="Output formats">
            <ex:CardListView ID="csOutputFormats" runat="server">
              <ex:ListView ID="ListOutputFormats" runat="server" OnQuery="ListOutputFormatsOnQuery" OnGetData="ListOutputFormatsOnGetData">
                <ex:ListViewColumn ID="colFormat" runat="server" Caption="Format" />
                <ex:ListViewColumn ID="colIsDefault" runat="server" Caption="Default" />
                <ex:ListViewColumn ID="colSaveDocument" runat="server" Caption="Save document" />
                <ex:Button ID="btnOutputFormatAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
          <ex:TabPage ID="tabFixedAttachments" runat="server" Caption="Fixed attachments">
            <ex:CardListView ID="csFixedAttachments" runat="server">
              <ex:ListView ID="ListFixedAttachments" runat="server" OnQuery="ListFixedAttachmentsOnQuery" OnGetData="ListFixedAttachmentsOnGetData">
                <ex:ListViewColumn ID="colAttHID" runat="server" Caption="Document" />
                <ex:ListViewColumn ID="colAttSubject" runat="server" Caption="Subject" />
                <ex:ListViewColumn ID="colAttType" runat="server" Caption="Type" />
                <ex:ListViewColumn ID="colAttMergeType" runat="server" Caption="Merge type" />
                <ex:Button ID="btnFixedAttachmentsAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
          <ex:TabPage ID="tabActions" runat="server" Caption="Actions">
            <ex:CardListView ID="csActions" runat="server">
              <ex:ListView ID="ListActions" runat="server" OnQuery="ListActionsOnQuery" OnGetData="ListActionsOnGetData">
                <ex:ListViewColumn ID="colActionOrder" runat="server" Caption="Order" />
                <ex:ListViewColumn ID="colActionTitle" runat="server" Caption="Title" />
                <ex:ListViewColumn ID="colActionMoment" runat="server" Caption="Moment" />
                <ex:Button ID="btnActionsAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
          <ex:TabPage ID="tabSecurity" runat="server" Caption="Security">
            <ex:CardListView ID="csSecurityRoles" runat="server" Caption="Roles">
              <ex:ListView ID="ListSecurityRoles" runat="server" OnQuery="ListSecurityRolesOnQuery" OnGetData="ListSecurityRolesOnGetData">
                <ex:ListViewColumn ID="colRoleID" runat="server" Caption="Role" />
                <ex:ListViewColumn ID="colRoleDescription" runat="server" Caption="Description" />
                <ex:Button ID="btnRoleAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
            <ex:CardListView ID="csSecurityFunctions" runat="server" Caption="Functions">
              <ex:ListView ID="ListSecurityFunctions" runat="server" OnQuery="ListSecurityFunctionsOnQuery" OnGetData="ListSecurityFunctionsOnGetData">
                <ex:ListViewColumn ID="colFunctionID" runat="server" Caption="Function" />
                <ex:ListViewColumn ID="colFunctionDescription" runat="server" Caption="Description" />
                <ex:Button ID="btnFunctionAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
          <ex:TabPage ID="tabSynergyIntegration" runat="server" Caption="Synergy integration">
            <ex:CardListView ID="csSynergyIntegration" runat="server">
              <ex:ListView ID="ListSynergyIntegration" runat="server" OnQuery="ListSynergyIntegrationOnQuery" OnGetData="ListSynergyIntegrationOnGetData">
                <ex:ListViewColumn ID="colPage" runat="server" Caption="Page" />
                <ex:ListViewColumn ID="colIntOrder" runat="server" Caption="Order" />
                <ex:ListViewColumn ID="colIntCaption" runat="server" Caption="Label" />
                <ex:ListViewColumn ID="colIntButtonType" runat="server" Caption="Button type" />
                <ex:ListViewColumn ID="colIntActive" runat="server" Caption="Active" />
                <ex:Button ID="btnSynergyIntegrationAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
          <ex:TabPage ID="tabSelection" runat="server" Caption="Selection">
            <ex:CardListView ID="csSelection" runat="server">
              <ex:ListView ID="ListSelection" runat="server" OnQuery="ListSelectionOnQuery" OnGetData="ListSelectionOnGetData">
                <ex:ListViewColumn ID="colSelOrder" runat="server" Caption="Order" />
                <ex:ListViewColumn ID="colSelCaption" runat="server" Caption="Caption" />
                <ex:ListViewColumn ID="colSelTopic" runat="server" Caption="Topic" />
                <ex:ListViewColumn ID="colSelColumn" runat="server" Caption="Column" />
                <ex:ListViewColumn ID="colSelEnabled" runat="server" Caption="Enabled" />
                <ex:Button ID="btnSelectionAdd" runat="server" Caption="Add" />
              </ex:ListView>
            </ex:CardListView>
          </ex:TabPage>
        </ex:TabStrip>
      </ex:CardTabSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
