<%@ Control Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.DashboardControls.MetersPanel" %>
<%@ Register TagPrefix="rn" Namespace="RenlaNia.MfpProxy.WebControls" Assembly="RenlaNia.MfpProxy" %>
<asp:UpdatePanel ID="pnlUpdateDevices" runat="server" UpdateMode="Conditional">
  <ContentTemplate>
    <asp:UpdateProgress ID="ctlProgress" runat="server" AssociatedUpdatePanelID="pnlUpdateDevices">
      <ProgressTemplate>Loading...</ProgressTemplate>
    </asp:UpdateProgress>
    <asp:Panel ID="pnlDateRange" runat="server">
      <asp:Label ID="lblDateRange" runat="server" Text="Date range" />
      <asp:TextBox ID="txtStartDate" runat="server" Columns="12" />
      <asp:Label ID="lblDateRangeTo" runat="server" Text="to" />
      <asp:TextBox ID="txtFinishDate" runat="server" Columns="12" />
      <asp:LinkButton ID="lnkSearch" runat="server" Text="Search" />
    </asp:Panel>
    <asp:Panel ID="pnlButtons" runat="server">
      <asp:HyperLink ID="lnkExport" runat="server" Text="Export" />
    </asp:Panel>
    <p><asp:Label ID="lblDatePrompt" runat="server" Visible="false" /></p>
    <asp:Repeater ID="repDevices" runat="server">
      <HeaderTemplate>
        <table>
          <tr>
            <th rowspan="2"><asp:LinkButton ID="lnkSortByManufacturer" runat="server" Text="Manufacturer" CommandArgument="manufacturer" OnClick="lnkSort_Click" /></th>
            <th rowspan="2"><asp:LinkButton ID="lnkSortByModel" runat="server" Text="Model" CommandArgument="model" OnClick="lnkSort_Click" /></th>
            <th rowspan="2"><asp:LinkButton ID="lnkSortBySerial" runat="server" Text="Serial Number" CommandArgument="serial" OnClick="lnkSort_Click" /></th>
            <th rowspan="2"><asp:LinkButton ID="lnkSortByLocation" runat="server" Text="Location" CommandArgument="location" OnClick="lnkSort_Click" /></th>
            <th rowspan="2">Address</th>
            <th colspan="4"><asp:Literal ID="lblBeginningHeader" runat="server" /></th>
            <th colspan="4"><asp:Literal ID="lblEndingHeader" runat="server" /></th>
            <th colspan="4"><asp:Literal ID="lblThisPeriodHeader" runat="server" /></th>
          </tr>
          <tr>
            <th><asp:LinkButton ID="lnkSortByStartMonoCount" runat="server" Text="Mono" CommandArgument="startmonocount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByStartColorCount" runat="server" Text="Color" CommandArgument="startcolorcount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByStartTotalCount" runat="server" Text="Total" CommandArgument="starttotalcount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByStartScanCount" runat="server" Text="Scans" CommandArgument="startscancount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByEndMonoCount" runat="server" Text="Mono" CommandArgument="endmonocount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByEndColorCount" runat="server" Text="Color" CommandArgument="endcolorcount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByEndTotalCount" runat="server" Text="Total" CommandArgument="endtotalcount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByEndScanCount" runat="server" Text="Scans" CommandArgument="endscancount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByPeriodMonoCount" runat="server" Text="Mono" CommandArgument="periodmonocount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByPeriodColorCount" runat="server" Text="Color" CommandArgument="periodcolorcount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByPeriodTotalCount" runat="server" Text="Total" CommandArgument="periodtotalcount" OnClick="lnkSort_Click" /></th>
            <th><asp:LinkButton ID="lnkSortByPeriodScanCount" runat="server" Text="Scans" CommandArgument="periodscancount" OnClick="lnkSort_Click" /></th>
          </tr>
      </HeaderTemplate>
      <ItemTemplate>
          <tr>
            <td><asp:Literal ID="lblManufacturer" runat="server" /></td>
            <td><asp:Literal ID="lblModel" runat="server" /></td>
            <td><asp:Literal ID="lblSerial" runat="server" /></td>
            <td><asp:Literal ID="lblLocation" runat="server" /></td>
            <td><asp:HyperLink ID="lnkNetworkAddress" runat="server" /></td>
            <td><asp:Literal ID="lblStartMonochromeCount" runat="server" /></td>
            <td><asp:Literal ID="lblStartColorCount" runat="server" /></td>
            <td><asp:Literal ID="lblStartBothCount" runat="server" /></td>
            <td><asp:Literal ID="lblStartScanCount" runat="server" /></td>
            <td><asp:Literal ID="lblEndMonochromeCount" runat="server" /></td>
            <td><asp:Literal ID="lblEndColorCount" runat="server" /></td>
            <td><asp:Literal ID="lblEndBothCount" runat="server" /></td>
            <td><asp:Literal ID="lblEndScanCount" runat="server" /></td>
            <td><asp:Literal ID="lblPeriodMonochromeCount" runat="server" /></td>
            <td><asp:Literal ID="lblPeriodColorCount" runat="server" /></td>
            <td><asp:Literal ID="lblPeriodBothCount" runat="server" /></td>
            <td><asp:Literal ID="lblPeriodScanCount" runat="server" /></td>
          </tr>
      </ItemTemplate>
      <FooterTemplate>
        </table>
      </FooterTemplate>
    </asp:Repeater>
    <rn:PagerControl ID="ctlPager" runat="server" />
  </ContentTemplate>
</asp:UpdatePanel>
