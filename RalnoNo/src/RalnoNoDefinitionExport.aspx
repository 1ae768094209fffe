<%@ Page Inherits="RalnoNo.RalnoNoDefinitionExport" %>
<!DOCTYPE html>
<html>
<head><title>Easy WordMerge - Export definitions</title></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="DoExport" runat="server" Hidden="true" />
<ex:InputField ID="ExportID" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy WordMerge" CaptionSuffix=":Export definitions">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="Buttons" runat="server">
    <ex:Button ID="btnExport" runat="server" Caption="Export" OnClick="SysSet('DoExport','1');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="RalnoNoMenuMaint.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="errmsg" runat="server" />
  <ex:CardRow ID="crFilter" runat="server">
    <ex:CardColumn ID="ccFilter" runat="server">
      <ex:CardSection ID="csFilter" runat="server" Caption="Filter">
        <ex:CardField ID="cfFilter" runat="server" Caption="Status">
          <ex:CheckBoxList ID="Status" runat="server" ListValues="select DatabaseChar, Description, TermID from DDTests where TableName = 'RalnoNoDefs' and FieldName = 'Status' order by SeqNr" />
        </ex:CardField>
        <ex:CardField ID="cfGroup" runat="server" Caption="Definition group"><ex:CheckBoxList ID="Group" runat="server" /></ex:CardField>
        <ex:Button ID="btnRefresh" runat="server" Caption="Refresh" />
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="crDefinitions" runat="server">
    <ex:CardColumn ID="ccDefinitions" runat="server">
      <ex:CardListView ID="csDefinitions" runat="server" Caption="Definitions">
        <ex:ListView ID="ListDefinitions" runat="server" OnQuery="ListDefinitionsOnQuery" OnGetData="ListDefinitionsOnGetData">
          <ex:ListViewCheckBoxColumn ID="cCheck" runat="server" />
          <ex:ListViewColumn ID="colTitle" runat="server" Caption="Title" />
          <ex:ListViewColumn ID="colHID" runat="server" Caption="ID" />
          <ex:ListViewColumn ID="colStatus" runat="server" Caption="Status" />
        </ex:ListView>
      </ex:CardListView>
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
