<%@ Control Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.DashboardControls.AlertsPanel" %>
<%@ Register TagPrefix="rn" Namespace="RenlaNia.MfpProxy.WebControls" Assembly="RenlaNia.MfpProxy" %>
<script type="text/javascript">
  // Opens the alert history dialog and posts back to pnlHistory with the device's ID, which
  // pnlHistory_Load reads from __EVENTARGUMENT.
  function <%= ClientID %>_OpenHistoryDialog(guid) {
    jQuery('#<%= pnlAlertHistory.ClientID %>').modalDialog().open();
    __doPostBack('<%= pnlHistory.ClientID %>', guid);
  }
  // Opens the firmware dialog; the link's own postback then fills it (lnkUpdateFirmware_Click).
  function <%= ClientID %>_OpenUpdateFirmwareDialog() {
    jQuery('#<%= pnlUpdateFirmware.ClientID %>').modalDialog().open();
  }
</script>
<asp:UpdatePanel ID="pnlAlerts" runat="server" UpdateMode="Conditional">
  <ContentTemplate>
    <asp:HiddenField ID="ctlIsLoaded" runat="server" Value="false" />
    <asp:UpdateProgress ID="ctlProgress" runat="server" AssociatedUpdatePanelID="pnlAlerts">
      <ProgressTemplate>Loading...</ProgressTemplate>
    </asp:UpdateProgress>
    <table>
      <tr>
        <th><asp:LinkButton ID="lnkSortByManufacturer" runat="server" Text="Manufacturer" CommandArgument="manufacturer" OnClick="lnkSort_Click" /></th>
        <th><asp:LinkButton ID="lnkSortByModel" runat="server" Text="Product/Model" CommandArgument="model" OnClick="lnkSort_Click" /></th>
        <th><asp:LinkButton ID="lnkSortBySerial" runat="server" Text="Serial Number" CommandArgument="serial" OnClick="lnkSort_Click" /></th>
        <th><asp:LinkButton ID="lnkSortByLocation" runat="server" Text="Location" CommandArgument="location" OnClick="lnkSort_Click" /></th>
        <th><asp:Literal ID="ctlAlertsHeading" runat="server" Text="Alerts" /></th>
      </tr>
      <asp:Repeater ID="repDevices" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:Literal ID="lblManufacturer" runat="server" /></td>
            <td><asp:Literal ID="lblModel" runat="server" /></td>
            <td><asp:Literal ID="lblSerial" runat="server" /></td>
            <td><asp:Literal ID="lblLocation" runat="server" /></td>
            <td>
              <asp:Repeater ID="repAlerts" runat="server">
                <ItemTemplate>
                  <div><asp:Literal ID="lblDateTime" runat="server" /> <asp:Literal ID="lblDescription" runat="server" /></div>
                </ItemTemplate>
              </asp:Repeater>
              <asp:HyperLink ID="lnkViewHistory" runat="server" NavigateUrl="javascript:void(0);" Text="View history" />
              <asp:LinkButton ID="lnkUpdateFirmware" runat="server" Text="Update firmware" Visible="false" OnClick="lnkUpdateFirmware_Click" />
              <asp:Label ID="lblFirmwareMessage" runat="server" Visible="false" />
            </td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <rn:PagerControl ID="ctlPager" runat="server" />
  </ContentTemplate>
</asp:UpdatePanel>

<asp:Panel ID="pnlAlertHistory" runat="server" style="display:none">
  <p><asp:LinkButton ID="lnkCloseHistory" runat="server" Text="Close" /></p>
  <h3><asp:Literal ID="ctlAlertHistoryTitle" runat="server" Text="Alert history" /></h3>
  <asp:UpdatePanel ID="pnlHistory" runat="server" UpdateMode="Conditional">
    <ContentTemplate>
      <rn:PagerControl ID="ctlHistoryPager" runat="server" />
      <asp:GridView ID="grdSNMPAlertsHistory" runat="server" AutoGenerateColumns="false" EmptyDataText="No alerts.">
        <Columns>
          <asp:TemplateField HeaderText="Severity">
            <ItemTemplate><asp:PlaceHolder ID="ctlSeverityIcon" runat="server" /></ItemTemplate>
          </asp:TemplateField>
          <asp:BoundField DataField="DateAdded" HeaderText="Date" />
          <asp:TemplateField HeaderText="Alert">
            <ItemTemplate><asp:Literal ID="litAlertCode" runat="server" /></ItemTemplate>
          </asp:TemplateField>
          <asp:TemplateField HeaderText="Description">
            <ItemTemplate><asp:Literal ID="litDescription" runat="server" /></ItemTemplate>
          </asp:TemplateField>
          <asp:TemplateField HeaderText="Sub Unit Type">
            <ItemTemplate><asp:Literal ID="litSubUnitType" runat="server" /></ItemTemplate>
          </asp:TemplateField>
          <asp:TemplateField HeaderText="Sub Unit Name">
            <ItemTemplate><asp:Literal ID="litSubUnitName" runat="server" /></ItemTemplate>
          </asp:TemplateField>
        </Columns>
      </asp:GridView>
    </ContentTemplate>
  </asp:UpdatePanel>
</asp:Panel>

<asp:Panel ID="pnlUpdateFirmware" runat="server" style="display:none">
  <asp:UpdatePanel ID="updFirmware" runat="server" UpdateMode="Conditional">
    <ContentTemplate>
      <asp:UpdateProgress ID="UpdateProgress1" runat="server" AssociatedUpdatePanelID="updFirmware">
        <ProgressTemplate>Loading...</ProgressTemplate>
      </asp:UpdateProgress>
      <h3><asp:Literal ID="ctlFirmwareHeading" runat="server" Text="Firmware update" /></h3>
      <asp:HiddenField ID="ctlFirmwareID" runat="server" />
      <asp:HiddenField ID="ctlNewFirmwareVersion" runat="server" />
      <asp:HiddenField ID="ctlFirmwareFilename" runat="server" />
      <asp:HiddenField ID="ctlFirmwareRegistrationID" runat="server" />
      <table>
        <tr>
          <td><asp:Label ID="lblCurrentVersionLabel" runat="server" Text="Current version" /></td>
          <td><asp:Label ID="lblCurrentVersion" runat="server" /></td>
        </tr>
        <tr>
          <td><asp:Label ID="lblNewFirmwareVersionLabel" runat="server" Text="New version" /></td>
          <td><asp:Label ID="lblNewFirmwareVersion" runat="server" /></td>
        </tr>
      </table>
      <asp:Panel ID="pnlWarning" runat="server" Visible="false">
        <asp:Image ID="imgWarning" runat="server" ImageUrl="~/css/warning.png" AlternateText="Warning" />
        <asp:Literal ID="ctlWarningMessage" runat="server" Text="This device runs special firmware. Updating it replaces that firmware." />
      </asp:Panel>
      <asp:Panel ID="pnlFirmwareDetails" runat="server">
        <p><asp:Label ID="lblLastFirmwareMessage" runat="server" Visible="false" /></p>
        <div><asp:Literal ID="ctlFirmwareDescription" runat="server" /></div>
      </asp:Panel>
      <asp:Panel ID="pnlUpdateResult" runat="server" Visible="false">
        <p><asp:Label ID="lblUpdateResult" runat="server" /></p>
      </asp:Panel>
      <p>
        <asp:Label ID="lblScheduledDate" runat="server" Text="Schedule" />
        <asp:DropDownList ID="lstScheduledDate" runat="server" AutoPostBack="true" />
        <asp:DropDownList ID="lstScheduledTime" runat="server" Visible="false" />
      </p>
      <p>
        <asp:LinkButton ID="lnkStartFirmwareUpdate" runat="server" Text="Start update" />
        <asp:LinkButton ID="lnkCloseFirmwareUpdate" runat="server" Text="Cancel" />
      </p>
    </ContentTemplate>
  </asp:UpdatePanel>
</asp:Panel>
