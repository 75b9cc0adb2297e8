<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.DeviceDiscovery" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Device discovery</title></head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1>Device discovery</h1>
  <p><asp:Label ID="lblProgress" runat="server" /></p>
  <asp:Repeater ID="repFound" runat="server">
    <HeaderTemplate><table><tr><th>Address</th><th>Device</th></tr></HeaderTemplate>
    <ItemTemplate><tr><td><asp:Label ID="lblAddress" runat="server" /></td><td><asp:Label ID="lblComment" runat="server" /></td></tr></ItemTemplate>
    <FooterTemplate></table></FooterTemplate>
  </asp:Repeater>
</form>
</body>
</html>
