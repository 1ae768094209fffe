<%@ Page Inherits="RalnoNo.RalnoNoDefinitionColumn" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Column</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoClose" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server">
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnSave" runat="server" Caption="Save" Action="Edit" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" OnClick="window.close()" />
  </ex:ButtonBar>
  <ex:BCDataSource ID="bc" runat="server" Entity="RalnoNoDefColumns" ErrorMessages="errMsg" />
  <ex:BCErrorMessages ID="errMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server">
        <ex:CardField ID="cfDefinition" runat="server" Caption="Definition"><ex:InputField ID="DefIDTitle" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfColumnName" runat="server" Caption="Column"><ex:InputField ID="ColumnName" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfAlias" runat="server" Caption="Alias"><ex:InputField ID="Alias" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfDataType" runat="server" Caption="Data type"><ex:InputField ID="DataType" runat="server" Enabled="false" /></ex:CardField>
        <ex:CardField ID="cfFormattingOptions" runat="server" Caption="Formatting"><ex:ComboBox ID="FormattingOptions" runat="server" /></ex:CardField>
        <ex:CardField ID="cfPreventDoubleSpacing" runat="server" Caption="Prevent double spacing"><ex:CheckBox ID="PreventDoubleSpacing" runat="server" /></ex:CardField>
        <ex:CardField ID="cfBinaryType" runat="server" Caption="Type">
          <ex:ComboBox ID="BinaryType" runat="server" />
          <ex:InputField ID="BinaryAction" runat="server" Hidden="true" />
        </ex:CardField>
        <ex:CardField ID="cfIntegerType" runat="server" Caption="Integer type"><ex:ComboBox ID="IntegerType" runat="server" /></ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
<script type="text/javascript">if (document.getElementById('DoClose').value == '1') { if (window.opener) window.opener.location.reload(); window.close(); }</script>
</body>
</html>
