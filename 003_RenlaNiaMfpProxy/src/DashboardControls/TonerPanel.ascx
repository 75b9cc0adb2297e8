<%@ Control Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.DashboardControls.TonerPanel" %>
<%@ Register TagPrefix="rn" Namespace="RenlaNia.MfpProxy.WebControls" Assembly="RenlaNia.MfpProxy" %>
<script type="text/javascript">
  // Opens the order dialog; the link's own postback then fills it (lnkOrderToner_Click).
  function <%= ClientID %>_OpenOrderTonerDialog() {
    document.getElementById('<%= lblNoSelection.ClientID %>').style.display = 'none';
    jQuery('#<%= pnlOrderToner.ClientID %>').modalDialog().open();
  }
  // Called by lnkSend: at least one toner colour must be ticked, otherwise the message shows and
  // the postback is cancelled.
  function <%= ClientID %>_ValidateOrderTonerDialog() {
    var ids = ['<%= chkCyan.ClientID %>', '<%= chkMagenta.ClientID %>', '<%= chkYellow.ClientID %>', '<%= chkBlack.ClientID %>'];
    var message = document.getElementById('<%= lblNoSelection.ClientID %>');
    for (var i = 0; i < ids.length; i++) {
      var box = document.getElementById(ids[i]);
      if (box && box.checked) {
        message.style.display = 'none';
        return true;
      }
    }
    message.style.display = '';
    return false;
  }
</script>
<asp:UpdatePanel ID="pnlUpdateTonerLevels" runat="server" UpdateMode="Conditional">
  <ContentTemplate>
    <asp:UpdateProgress ID="ctlProgress" runat="server" AssociatedUpdatePanelID="pnlUpdateTonerLevels">
      <ProgressTemplate>Loading...</ProgressTemplate>
    </asp:UpdateProgress>
    <asp:Panel ID="pnlToners" runat="server">
      <p>
        <asp:Literal ID="ctlTonerLevelLabel" runat="server" Text="Toner level" />
        <asp:DropDownList ID="lstTonerLevel" runat="server" />
        <asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" ValidationGroup="TonerLevel" />
        <asp:RequiredFieldValidator ID="reqTonerLevel" runat="server" ControlToValidate="lstTonerLevel" InitialValue="" ErrorMessage="Select a toner level." Display="Dynamic" ValidationGroup="TonerLevel" />
        <asp:HyperLink ID="lnkExport" runat="server" Text="Export" />
      </p>
      <asp:Repeater ID="repTonerLevels" runat="server">
        <HeaderTemplate>
          <table>
            <tr>
              <th><asp:LinkButton ID="lnkSortByManufacturer" runat="server" Text="Manufacturer" CommandArgument="manufacturer" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortByModel" runat="server" Text="Model" CommandArgument="model" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortBySerial" runat="server" Text="Serial Number" CommandArgument="serial" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortByMachineID" runat="server" Text="Machine ID" CommandArgument="machineid" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortByLocation" runat="server" Text="Location" CommandArgument="location" OnClick="lnkSort_Click" /></th>
              <th>Address</th>
              <th>Last reported</th>
              <th><asp:LinkButton ID="lnkSortByTonerBlack" runat="server" Text="Black" CommandArgument="tonerblack" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortByTonerCyan" runat="server" Text="Cyan" CommandArgument="tonercyan" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortByTonerMagenta" runat="server" Text="Magenta" CommandArgument="tonermagenta" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortByTonerYellow" runat="server" Text="Yellow" CommandArgument="toneryellow" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortByMonoCount" runat="server" Text="Mono" CommandArgument="monocount" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortByColorCount" runat="server" Text="Color" CommandArgument="colorcount" OnClick="lnkSort_Click" /></th>
              <th><asp:LinkButton ID="lnkSortByTotalCount" runat="server" Text="Total" CommandArgument="totalcount" OnClick="lnkSort_Click" /></th>
              <th></th>
            </tr>
        </HeaderTemplate>
        <ItemTemplate>
            <tr>
              <td><asp:Literal ID="lblManufacturer" runat="server" /></td>
              <td><asp:Literal ID="lblModel" runat="server" /></td>
              <td><asp:Literal ID="lblSerial" runat="server" /></td>
              <td><asp:Literal ID="lblMachineID" runat="server" /></td>
              <td><asp:Literal ID="lblLocation" runat="server" /></td>
              <td><asp:HyperLink ID="lnkNetworkAddress" runat="server" /></td>
              <td><asp:Literal ID="lblLastReported" runat="server" /></td>
              <td><asp:Literal ID="lblBlack" runat="server" Text="-" /></td>
              <td><asp:Literal ID="lblCyan" runat="server" Text="-" /></td>
              <td><asp:Literal ID="lblMagenta" runat="server" Text="-" /></td>
              <td><asp:Literal ID="lblYellow" runat="server" Text="-" /></td>
              <td><asp:Literal ID="lblMonochrome" runat="server" /></td>
              <td><asp:Literal ID="lblColor" runat="server" /></td>
              <td><asp:Literal ID="lblTotal" runat="server" /></td>
              <td>
                <asp:LinkButton ID="lnkOrderToner" runat="server" Text="Order toner" OnClick="lnkOrderToner_Click" />
                <asp:Label ID="lblOrderDate" runat="server" Visible="false" />
              </td>
            </tr>
        </ItemTemplate>
        <FooterTemplate>
          </table>
        </FooterTemplate>
      </asp:Repeater>
      <rn:PagerControl ID="ctlPager" runat="server" />
    </asp:Panel>
  </ContentTemplate>
</asp:UpdatePanel>

<asp:Panel ID="pnlOrderToner" runat="server" style="display:none">
  <asp:UpdatePanel ID="updOrderOrder" runat="server" UpdateMode="Conditional">
    <ContentTemplate>
      <table>
        <tr>
          <td><asp:Label ID="lblModelLabel" runat="server" Text="Model" /></td>
          <td><asp:Label ID="lblModel" runat="server" /></td>
        </tr>
        <tr>
          <td><asp:Label ID="lblSerialNumberLabel" runat="server" Text="Serial number" /></td>
          <td><asp:Label ID="lblSerialNumber" runat="server" /><asp:HiddenField ID="ctlRegistrationID" runat="server" /></td>
        </tr>
        <tr>
          <td><asp:Label ID="lblMachineIDLabel" runat="server" Text="Machine ID" /></td>
          <td><asp:Label ID="lblMachineID" runat="server" /></td>
        </tr>
        <tr>
          <td><asp:Label ID="lblTonerTypeLabel" runat="server" Text="Toner" /></td>
          <td>
            <asp:CheckBox ID="chkCyan" runat="server" Text="Cyan" />
            <asp:CheckBox ID="chkMagenta" runat="server" Text="Magenta" />
            <asp:CheckBox ID="chkYellow" runat="server" Text="Yellow" />
            <asp:CheckBox ID="chkBlack" runat="server" Text="Black" />
          </td>
        </tr>
      </table>
      <p><asp:Label ID="lblNoSelection" runat="server" Text="Select at least one toner colour." style="display:none" /></p>
      <p>
        <asp:LinkButton ID="lnkSend" runat="server" Text="Send order" />
        <asp:LinkButton ID="lnkClose" runat="server" Text="Close" />
      </p>
    </ContentTemplate>
  </asp:UpdatePanel>
</asp:Panel>
