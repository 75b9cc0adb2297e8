<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Devices" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Devices</title></head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1>Devices</h1>
  <p><asp:Label ID="lblMessage" runat="server" /></p>
  <asp:Repeater ID="repDevices" runat="server">
    <HeaderTemplate><table><tr><th>Manufacturer</th><th>Model</th><th>Serial number</th><th>Address</th><th>State</th></tr></HeaderTemplate>
    <ItemTemplate><tr><td><asp:Label ID="lblManufacturer" runat="server" /></td><td><asp:Label ID="lblModel" runat="server" /></td><td><asp:Label ID="lblSerial" runat="server" /></td><td><asp:Label ID="lblAddress" runat="server" /></td><td><asp:Label ID="lblState" runat="server" /></td></tr></ItemTemplate>
    <FooterTemplate></table></FooterTemplate>
  </asp:Repeater>
</form>
</body>
</html>
