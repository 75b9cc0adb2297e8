<%@ Page Language="C#" AutoEventWireup="false" Inherits="System.Web.UI.Page" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>MICAS Agent</title></head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1>MICAS Agent</h1>
  <ul>
    <li><a href="Dashboard.aspx">Dashboard</a></li>
    <li><a href="devices.aspx">Devices</a></li>
    <li><a href="devicediscovery.aspx">Device discovery</a></li>
    <li><a href="Computers.aspx">Computers</a> and <a href="Centro.aspx">Centro</a></li>
    <li><a href="AuthorityGroups.aspx">Authority groups</a> and <a href="LimitGroups.aspx">limit groups</a></li>
    <li><a href="Settings.aspx">Settings</a>, <a href="LocalizationManager.aspx">localization</a>, <a href="Troubleshooting.aspx">troubleshooting</a>, <a href="upgrade.aspx">upgrade</a></li>
  </ul>
</form>
</body>
</html>
