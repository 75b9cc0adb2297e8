<%@ Control Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.AutoUpgradeConfig" %>
<asp:Panel ID="pnlWrapper" runat="server">
  <asp:CheckBox ID="chkAutomaticUpdateEnabled" runat="server" Text="Install updates automatically" />
  <asp:LinkButton ID="lnkApplySettings" runat="server" Text="Apply" />
</asp:Panel>
