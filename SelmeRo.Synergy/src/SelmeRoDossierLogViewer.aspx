<%@ Page Inherits="SelmeRo.Synergy.SelmeRoDossierLogViewer" %>
<!DOCTYPE html>
<html>
<head><title>SelmeRo - Log</title></head>
<body>
<form id="Baco" runat="server">
<ex:Header ID="hdr" runat="server" Caption="SelmeRo" CaptionSuffix=":Log" />
<ex:BCErrorMessages ID="ErrorMsg" runat="server" />
<ex:Search ID="Criteria" runat="server">
  <ex:SearchButtons ID="searchbuttons" runat="server"><ex:Button ID="btnSearch" runat="server" Caption="Search" /></ex:SearchButtons>
  <ex:SearchFields ID="sfsCriteria" runat="server">
    <ex:SearchField ID="sfSent" runat="server" Caption="Sent">
      <ex:DateField ID="StartDateSent" runat="server" /><ex:TimeField ID="StartTimeSent" runat="server" /> -
      <ex:DateField ID="EndDateSent" runat="server" /><ex:TimeField ID="EndTimeSent" runat="server" />
    </ex:SearchField>
    <ex:SearchField ID="sfResult" runat="server" Caption="Result">
      <ex:ComboBox ID="Result" runat="server">
        <ex:ListItem Value="1" Caption="Completed" />
        <ex:ListItem Value="2" Caption="Rejected" />
        <ex:ListItem Value="3" Caption="Neither" />
      </ex:ComboBox>
    </ex:SearchField>
    <ex:SearchField ID="sfFinished" runat="server" Caption="Finished">
      <ex:DateField ID="StartDateFinished" runat="server" /><ex:TimeField ID="StartTimeFinished" runat="server" /> -
      <ex:DateField ID="EndDateFinished" runat="server" /><ex:TimeField ID="EndTimeFinished" runat="server" />
    </ex:SearchField>
    <ex:SearchField ID="sfRequestHID" runat="server" Caption="Request"><ex:InputField ID="RequestHID" runat="server" /></ex:SearchField>
    <ex:SearchField ID="sfDescription" runat="server" Caption="Description">
      <ex:ImageButtonList ID="DescriptionOptions" runat="server" ValidationDefault="1" /><ex:InputField ID="Description" runat="server" />
    </ex:SearchField>
    <ex:SearchField ID="sfDossierID" runat="server" Caption="Dossier"><ex:InputField ID="DossierID" runat="server" /></ex:SearchField>
  </ex:SearchFields>
</ex:Search>
<ex:ListView ID="lvLog" runat="server" GetDataMethod="Log_OnGetData">
  <ex:ListViewColumn ID="colID" runat="server" Caption="Request" />
  <ex:ListViewColumn ID="colDescription" runat="server" Caption="Description" />
  <ex:ListViewColumn ID="colSent" runat="server" Caption="Sent" />
  <ex:ListViewColumn ID="colFinished" runat="server" Caption="Finished" />
  <ex:ListViewColumn ID="colCompleted" runat="server" Caption="Completed" />
  <ex:ListViewColumn ID="colRejected" runat="server" Caption="Rejected" />
  <ex:ListViewColumn ID="colDossierID" runat="server" Caption="Dossier ID" />
  <ex:ListViewColumn ID="colDocumentCount" runat="server" Caption="Documents" />
  <ex:ListViewColumn ID="colAttachmentCount" runat="server" Caption="Attachments" />
  <ex:ListViewColumn ID="colSMSCount" runat="server" Caption="SMS" />
  <ex:ListViewColumn ID="colIDinCount" runat="server" Caption="iDIN" />
  <ex:ListViewColumn ID="colIDinCompleteCount" runat="server" Caption="iDIN complete" />
</ex:ListView>
</form>
</body>
</html>
