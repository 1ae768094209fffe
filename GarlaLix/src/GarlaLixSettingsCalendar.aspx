<%@ Page Inherits="GarlaLix.GarlaLixSettingsCalendar" %>
<!DOCTYPE html>
<html>
<head><title>Easy Office365 - Calendar settings</title><link id="ExactCSS" runat="server" rel="stylesheet" href="sys.css" /></head>
<body>
<form id="Baco" runat="server">
<ex:InputField ID="Action" runat="server" Hidden="true" />
<ex:CardControl ID="Card" runat="server">
  <ex:Header ID="hdr" runat="server" Caption="Easy Office365">
    <ex:HeaderButton ID="hbFavorite" runat="server" />
    <ex:HeaderProperties ID="hdrProps" runat="server" />
  </ex:Header>
  <ex:ButtonBar ID="btnBar" runat="server">
    <ex:Button ID="btnEdit" runat="server" Caption="Edit" Script="SysSet('Action','1');SysSubmit()" />
    <ex:Button ID="btnSave" runat="server" Caption="Save" Script="SysSet('Action','2');SysSubmit()" />
    <ex:Button ID="btnClose" runat="server" Caption="Close" navigateURL="TopMenu.aspx" />
  </ex:ButtonBar>
  <ex:BCErrorMessages ID="ErrorMsg" runat="server" />
  <ex:CardRow ID="cr" runat="server">
    <ex:CardColumn ID="cc" runat="server">
      <ex:CardSection ID="csGeneral" runat="server" Caption="General">
        <ex:CardField ID="cfDisableCalendar" runat="server" Caption="Synchronise calendar">
          <ex:CheckBox ID="DisableCalendar" runat="server" />
        </ex:CardField>
        <ex:CardField ID="csLogInfoCalendar" runat="server" Caption="Log" CaptionSuffix=":Information">
          <ex:CheckBox ID="LogInfoCalendar" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfCalendarDebugLog" runat="server" Caption="Log" CaptionSuffix=":Debug">
          <ex:CheckBox ID="CalendarDebugLog" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfUsersCalendar" runat="server" Caption="Users">
          <ex:ComboBox ID="UsersCalendar" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfCalendarStartDate" runat="server" Caption="Start date">
          <ex:DateField ID="CalendarStartDate" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfCalendarDontChangeType" runat="server" Caption="Don't change the type">
          <ex:CheckBox ID="CalendarDontChangeType" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfCalendarInclRequestHID" runat="server" Caption="Include the request number">
          <ex:CheckBox ID="CalendarInclRequestHID" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr2" runat="server">
    <ex:CardColumn ID="cc21" runat="server">
      <ex:CardSection ID="csExchangeConnection" runat="server" Caption="Microsoft Graph">
        <ex:CardField ID="cfTenantId" runat="server" Caption="Tenant ID">
          <ex:InputField ID="ExchangeConnectionTenantId" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfClientId" runat="server" Caption="Client ID">
          <ex:InputField ID="ExchangeConnectionClientId" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfClientSecret" runat="server" Caption="Client secret">
          <ex:InputField ID="ExchangeConnectionClientSecret" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfEmailDomainCalendar" runat="server" Caption="E-mail domain">
          <ex:InputField ID="EmailDomainCalendar" runat="server" />
        </ex:CardField>
      </ex:CardSection>
    </ex:CardColumn>
  </ex:CardRow>
  <ex:CardRow ID="cr3" runat="server">
    <ex:CardColumn ID="cc3" runat="server">
      <ex:CardSection ID="csRequestType" runat="server" Caption="Request type">
        <ex:CardField ID="cfRequestTypeDefault" runat="server" Caption="Default">
          <ex:ComboBox ID="RequestTypeDefault" runat="server" />
        </ex:CardField>
        <ex:CardField ID="cfRequestChangeType" runat="server" Caption="Change type" CaptionSuffix=":Field">
          <ex:ComboBox ID="RequestChangeType" runat="server" />
        </ex:CardField>
      </ex:CardSection>
      <ex:CardListView ID="csRequestTypes" runat="server" Caption="Request types">
        <ex:ListView ID="lstTypes" runat="server" OnQuery="lstTypes_OnQuery" OnGetData="lstTypes_OnGetData">
          <ex:ListViewColumn ID="colTypesID" runat="server" Caption="ID" />
          <ex:ListViewColumn ID="colTypesDescription" runat="server" Caption="Description" />
          <ex:ListViewColumn ID="colTypeShowAs" runat="server" Caption="Show as" />
          <ex:ListViewColumn ID="colTypeUsePrio" runat="server" Caption="Priority" />
          <ex:ListViewColumn ID="colTypeInviteContactPerson" runat="server" Caption="Invite" />
          <ex:ListViewColumn ID="colTypeSynergyOutlook" runat="server" Caption="Leading" />
          <ex:ListViewColumn ID="colTypeColour" runat="server" Caption="Colour" />
        </ex:ListView>
      </ex:CardListView>
      <ex:BCErrorMessages ID="errNoDataFound" runat="server" Mode="Information" />
    </ex:CardColumn>
  </ex:CardRow>
</ex:CardControl>
</form>
</body>
</html>
