<%@ Page Inherits="RalnoNo.RalnoNoDefinitionOutputFormat" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Output format</title>
<script type="text/javascript">
function ShowInsert(field) { OpenModalWindow('RalnoNoDefinitionInsertTag.aspx?DefinitionID=' + encodeURIComponent(document.getElementById('DefID').value) + '&Field=' + field, 400, 500); }
</script>
</head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:InputField ID="DefID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Edit" />
    <ex:Button ID="btnDelete" runat="server" Caption="Delete" Action="ReallyDelete" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefFormats" ErrorMessages="ErrorMsg" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfDefinition" runat="server" Caption="Definition"><ex:InputField ID="DefIDTitle" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfFormat" runat="server" Caption="Format"><ex:ComboBox ID="Format" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDefault" runat="server" Caption="Default"><ex:CheckBox ID="IsDefault" runat="server" /></ex:CardField>
        <ex:CardField ID="cfWarning" runat="server"><ex:Literal ID="Warning" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crDocument" runat="server">
    <ex:CardColumn ID="ccDocument" runat="server">
      <ex:CardSection ID="csDocument" runat="server" Caption="Save document">
        <ex:CardField ID="cfSaveDocument" runat="server" Caption="Save document"><ex:CheckBox ID="SaveDocument" runat="server" /></ex:CardField>
        <ex:CardField ID="cfDocumentSubject" runat="server" Caption="Subject">
          <ex:InputField ID="DocumentSubject" runat="server" />
          <ex:Image ID="imgDocumentSubject" runat="server" ImageSource="insert.png" ToolTip="Insert field code" OnClick="ShowInsert('DocumentSubject')" />
        </ex:CardField>
        <ex:CardField ID="cfDocumentName" runat="server" Caption="File name">
          <ex:InputField ID="DocumentName" runat="server" />
          <ex:Image ID="imgDocumentName" runat="server" ImageSource="insert.png" ToolTip="Insert field code" OnClick="ShowInsert('DocumentName')" />
        </ex:CardField>
        <ex:CardField ID="cfDocumentType" runat="server" Caption="Document type"><ex:ComboBox ID="DocumentType" runat="server" /></ex:CardField>
        <ex:CardField ID="cfVersion" runat="server" Caption="Version" Visible="false"><ex:InputField ID="Version" runat="server" /></ex:CardField>
      </ex:CardSection>
      <ex:CardSection ID="csDocumentColumns" runat="server" Caption="Document fields">
        <ex:CardField ID="cfAssociate" runat="server" Caption="Account"><ex:ComboBox ID="Associate" runat="server" /></ex:CardField>
        <ex:CardField ID="cfContact" runat="server" Caption="Contact"><ex:ComboBox ID="Contact" runat="server" /></ex:CardField>
        <ex:CardField ID="cfProjectNr" runat="server" Caption="Project"><ex:ComboBox ID="ProjectNr" runat="server" /></ex:CardField>
        <ex:CardField ID="cfAssortment" runat="server" Caption="Assortment"><ex:ComboBox ID="Assortment" runat="server" /></ex:CardField>
        <ex:CardField ID="cfItemCode" runat="server" Caption="Item"><ex:ComboBox ID="ItemCode" runat="server" /></ex:CardField>
        <ex:CardField ID="cfOpportunity" runat="server" Caption="Opportunity"><ex:ComboBox ID="Opportunity" runat="server" /></ex:CardField>
        <ex:CardField ID="cfSecurityLevel" runat="server" Caption="Security level"><ex:ComboBox ID="SecurityLevel" runat="server" /></ex:CardField>
        <ex:CardField ID="cfResource" runat="server" Caption="Resource"><ex:ComboBox ID="Resource" runat="server" /></ex:CardField>
        <ex:CardField ID="cfTagDocument" runat="server" Caption="Tags"><ex:TaggingControl ID="tagDocument" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
    <ex:CardColumn ID="ccRights" runat="server" Visible="false">
      <ex:CardSection ID="csRights" runat="server" Caption="Rights">
        <ex:CardField ID="cfRights" runat="server" Caption="Owner type">
          <ex:ComboBox ID="OwnerType" runat="server" onchange="SysSubmit()">
            <ex:ListItem Value="0" Caption="Owner" /><ex:ListItem Value="3" Caption="Role" /><ex:ListItem Value="4" Caption="Cost center" /><ex:ListItem Value="6" Caption="Cost center group" />
          </ex:ComboBox>
        </ex:CardField>
        <ex:CardField ID="cfOwner" runat="server" Caption="Owner" Visible="false"><ex:BrowseField ID="Owner" runat="server" BrowserName="Employee" /></ex:CardField>
        <ex:CardField ID="cfRole" runat="server" Caption="Role" Visible="false"><ex:BrowseField ID="Role" runat="server" BrowserName="Roles" /></ex:CardField>
        <ex:CardField ID="cfCostCenter" runat="server" Caption="Cost center" Visible="false"><ex:BrowseField ID="CostCenter" runat="server" BrowserName="CostCenters" /></ex:CardField>
        <ex:CardField ID="cfCostCenterGroup" runat="server" Caption="Cost center group" Visible="false"><ex:ComboBox ID="CostCenterGroup" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
