<%@ Control Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.DashboardControls.OverviewPanel" %>
<asp:UpdatePanel ID="pnlUpdateOverview" runat="server" UpdateMode="Conditional">
  <ContentTemplate>
    <asp:UpdateProgress ID="ctlProgress" runat="server" AssociatedUpdatePanelID="pnlUpdateOverview">
      <ProgressTemplate>Loading...</ProgressTemplate>
    </asp:UpdateProgress>
    <p><asp:HyperLink ID="lnkExportSummary" runat="server" Text="Export summary" /></p>

    <fieldset>
      <legend id="ctlOverviewLegend" runat="server">Overview</legend>
      <table>
        <tr>
          <td><asp:Literal ID="ctlDevicesLabel" runat="server" Text="Devices reporting" /></td>
          <td><asp:Label ID="lblMachines" runat="server" /></td>
        </tr>
        <tr>
          <td><asp:Literal ID="ctlNewLabel" runat="server" Text="New devices" /></td>
          <td><asp:Label ID="lblNewDevices" runat="server" /></td>
        </tr>
        <tr>
          <td><asp:Literal ID="ctlNotReportingLabel" runat="server" Text="Not reporting" /></td>
          <td><asp:Label ID="lblNotReporting" runat="server" /></td>
        </tr>
        <tr>
          <td><asp:Literal ID="ctlNeverReportedLabel" runat="server" Text="Never reported" /></td>
          <td><asp:Label ID="lblNeverReported" runat="server" /></td>
        </tr>
      </table>
    </fieldset>

    <fieldset>
      <legend id="ctlTotalsLegend" runat="server">Totals</legend>
      <div id="divTotalCountTabs" runat="server">
        <ul>
          <li id="ctlAllLink" runat="server"><asp:HyperLink ID="lnkAll" runat="server" Text="All" /> <asp:Label ID="lblAll" runat="server" /></li>
          <li id="ctlMonoLink" runat="server"><asp:HyperLink ID="lnkMono" runat="server" Text="Mono" /> <asp:Label ID="lblMono" runat="server" /></li>
          <li id="ctlColorLink" runat="server"><asp:HyperLink ID="lnkColor" runat="server" Text="Color" /> <asp:Label ID="lblColor" runat="server" /></li>
        </ul>
        <asp:Panel ID="pnlMonochrome" runat="server">
          <asp:Image ID="imgMonochromeTotals" runat="server" AlternateText="Mono totals" />
          <table>
            <tr><td><asp:Literal ID="ctlMonoPrintLabel" runat="server" Text="Print" /></td><td><asp:Label ID="lblMonoPrint" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlMonoCopyLabel" runat="server" Text="Copy" /></td><td><asp:Label ID="lblMonoCopy" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlMonoScanLabel" runat="server" Text="Scan" /></td><td><asp:Label ID="lblMonoScan" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlMonoDocFileLabel" runat="server" Text="Document filing" /></td><td><asp:Label ID="lblMonoDocFile" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlMonoFaxReceivedLabel" runat="server" Text="Fax received" /></td><td><asp:Label ID="lblMonoFaxReceived" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlMonoOtherLabel" runat="server" Text="Other" /></td><td><asp:Label ID="lblMonoOther" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlMonoTotalLabel" runat="server" Text="Total" /></td><td><asp:Label ID="lblMonoTotal" runat="server" /></td></tr>
          </table>
        </asp:Panel>
        <asp:Panel ID="pnlColor" runat="server">
          <asp:Image ID="imgColorTotals" runat="server" AlternateText="Color totals" />
          <table>
            <tr><td><asp:Literal ID="ctlColorPrintLabel" runat="server" Text="Print" /></td><td><asp:Label ID="lblColorPrint" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlColorCopyLabel" runat="server" Text="Copy" /></td><td><asp:Label ID="lblColorCopy" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlColorScanLabel" runat="server" Text="Scan" /></td><td><asp:Label ID="lblColorScan" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlColorDocFileLabel" runat="server" Text="Document filing" /></td><td><asp:Label ID="lblColorDocFile" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlColorOtherLabel" runat="server" Text="Other" /></td><td><asp:Label ID="lblColorOther" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlColorTotalLabel" runat="server" Text="Total" /></td><td><asp:Label ID="lblColorTotal" runat="server" /></td></tr>
          </table>
        </asp:Panel>
        <asp:Panel ID="pnlAll" runat="server">
          <asp:Image ID="imgAllTotals" runat="server" AlternateText="All totals" />
          <table>
            <tr><td><asp:Literal ID="ctlAllPrintLabel" runat="server" Text="Print" /></td><td><asp:Label ID="lblAllPrint" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlAllCopyLabel" runat="server" Text="Copy" /></td><td><asp:Label ID="lblAllCopy" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlAllScanLabel" runat="server" Text="Scan" /></td><td><asp:Label ID="lblAllScan" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlAllDocFileLabel" runat="server" Text="Document filing" /></td><td><asp:Label ID="lblAllDocFile" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlAllFaxReceivedLabel" runat="server" Text="Fax received" /></td><td><asp:Label ID="lblAllFaxReceived" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlAllOtherLabel" runat="server" Text="Other" /></td><td><asp:Label ID="lblAllOther" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="ctlAllTotalLabel" runat="server" Text="Total" /></td><td><asp:Label ID="lblAllTotal" runat="server" /></td></tr>
          </table>
        </asp:Panel>
      </div>
    </fieldset>

    <fieldset>
      <legend id="ctlDevicesLegend" runat="server">Devices</legend>
      <asp:Image ID="imgDevicesGraph" runat="server" AlternateText="Devices" />
      <table>
        <tr>
          <td><asp:Literal ID="ctlSharpDevicesReportingLabel" runat="server" Text="Sharp" /></td>
          <td><asp:Literal ID="lblSharpDevicesReporting" runat="server" /></td>
          <td><asp:Literal ID="lblSharpDevicesReportingPercent" runat="server" /></td>
        </tr>
        <tr>
          <td><asp:Literal ID="ctlOEMDevicesReportingLabel" runat="server" Text="Other makes" /></td>
          <td><asp:Literal ID="lblNonSharpDevicesReporting" runat="server" /></td>
          <td><asp:Literal ID="lblNonSharpDevicesReportingPercent" runat="server" /></td>
        </tr>
        <tr>
          <td><asp:Literal ID="ctlTotalDevicesReportingLabel" runat="server" Text="Total" /></td>
          <td><asp:Literal ID="lblTotalDevicesReporting" runat="server" /></td>
          <td></td>
        </tr>
      </table>
    </fieldset>

    <fieldset>
      <legend id="ctlPagesLegend" runat="server">Pages</legend>
      <table>
        <tr>
          <th></th>
          <th><asp:Literal ID="ctlPagesGraphSharpHeading" runat="server" Text="Sharp" /><br /><asp:Image ID="imgSharpPages" runat="server" AlternateText="Sharp pages" /></th>
          <th><asp:Literal ID="ctlPagesGraphOEMHeading" runat="server" Text="Other makes" /><br /><asp:Image ID="imgOEMPages" runat="server" AlternateText="Other makes pages" /></th>
          <th><asp:Literal ID="ctlPagesGraphTotalHeading" runat="server" Text="Total" /><br /><asp:Image ID="imgTotalPages" runat="server" AlternateText="Total pages" /></th>
          <th></th>
        </tr>
        <tr>
          <td><asp:Literal ID="ctlPagesGraphMonoHeading" runat="server" Text="Mono" /></td>
          <td><asp:Literal ID="lblPagesMonoSharp" runat="server" /> <asp:Literal ID="lblPagesPercentMonoSharp" runat="server" /></td>
          <td><asp:Literal ID="lblPagesMonoOEM" runat="server" /> <asp:Literal ID="lblPagesPercentMonoOEM" runat="server" /></td>
          <td><asp:Literal ID="lblPagesTotalMono" runat="server" /> <asp:Literal ID="lblPagesPercentMonoTotal" runat="server" /></td>
          <td><asp:Literal ID="lblPagesMono" runat="server" Text="Mono" /></td>
        </tr>
        <tr>
          <td><asp:Literal ID="ctlPagesGraphColorHeading" runat="server" Text="Color" /></td>
          <td><asp:Literal ID="lblPagesColorSharp" runat="server" /> <asp:Literal ID="lblPagesPercentColorSharp" runat="server" /></td>
          <td><asp:Literal ID="lblPagesColorOEM" runat="server" /> <asp:Literal ID="lblPagesPercentColorOEM" runat="server" /></td>
          <td><asp:Literal ID="lblPagesTotalColor" runat="server" /> <asp:Literal ID="lblPagesPercentColorTotal" runat="server" /></td>
          <td><asp:Literal ID="lblPagesColor" runat="server" Text="Color" /></td>
        </tr>
        <tr>
          <td><asp:Literal ID="ctlPagesGraphBothHeading" runat="server" Text="Both" /></td>
          <td><asp:Literal ID="lblPagesBothSharp" runat="server" /></td>
          <td><asp:Literal ID="lblPagesBothOEM" runat="server" /></td>
          <td><asp:Literal ID="lblPagesTotalBoth" runat="server" /></td>
          <td></td>
        </tr>
      </table>
    </fieldset>
  </ContentTemplate>
</asp:UpdatePanel>
