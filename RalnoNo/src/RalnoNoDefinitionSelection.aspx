<%@ Page Inherits="RalnoNo.RalnoNoDefinitionSelection" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Selection field</title>
<script type="text/javascript">
function ShowHideSelectionValues(topic) { var f = document.getElementById('cfSelectionValues'); if (f) f.style.display = (topic == 'E' || topic == 'F' || topic == 'G') ? '' : 'none'; }
function SetLabel(caption, termID) { var l = document.getElementById('topiclabel'); if (l) l.innerHTML = caption; }
function ShowSelectionBrowser() { var w = document.getElementById('EncryptedBrowserWhere'); window.open('about:blank', '_blank').document.write('<pre>' + w.value + '</pre>'); }
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Save" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="Delete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefSelection" ErrorMessages="errMsg" />
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfDefinition" runat="server" Caption="Definition"><ex:InputField ID="DefIDTitle" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfCaption" runat="server" Caption="Caption"><ex:InputField ID="Caption" runat="server" /></ex:CardField>
        <ex:CardField ID="cfCaptionTermID" runat="server" Caption="Term ID"><ex:InputField ID="CaptionTermID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDisplayOrder" runat="server" Caption="Position"><ex:ComboBox ID="DisplayOrder" runat="server" /></ex:CardField>
        <ex:CardField ID="cfEnabled" runat="server" Caption="Enabled"><ex:CheckBox ID="Enabled" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csSelection" runat="server" Caption="Selection">
        <ex:CardField ID="cfTopic" runat="server" Caption="Topic">
          <ex:ComboBox ID="Topic" runat="server" onchange="ShowHideSelectionValues(this.value)" />
          <ex:Button ID="btnShowSelection" runat="server" Caption="Show selection" OnClick="SysSet('BrowserAction','1');SysSubmit()" />
          <ex:InputField ID="EncryptedBrowserWhere" runat="server" Hidden="true" />
          <ex:InputField ID="BrowserAction" runat="server" Hidden="true" />
        </ex:CardField>
        <ex:CardField ID="cfLinkToSelectionID" runat="server" Caption="Linked selection"><ex:ComboBox ID="LinkToSelectionID" runat="server" /></ex:CardField>
        <ex:CardField ID="cfSelectionCriteria" runat="server" Caption="Selection criteria"><ex:MemoField ID="SelectionCriteria" runat="server" /></ex:CardField>
        <ex:CardField ID="cfSelectionValues" runat="server" Caption="Selection values"><ex:MemoField ID="SelectionValues" runat="server" /></ex:CardField>
        <ex:CardField ID="cfTopicHelp" runat="server" Caption="Help">
          <div><span id="topiclabel"></span> <span id="topicbrowser"></span> <span id="topictable"></span> <span id="topicprefix"></span> <span id="topicexample"></span></div>
        </ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csColumn" runat="server" Caption="Column">
        <ex:CardField ID="cfColumnID" runat="server" Caption="Column"><ex:ComboBox ID="ColumnID" runat="server" onchange="document.getElementById('ColumnName').value = this.value" /></ex:CardField>
        <ex:CardField ID="cfColumnName" runat="server" Caption="Column name"><ex:InputField ID="ColumnName" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
