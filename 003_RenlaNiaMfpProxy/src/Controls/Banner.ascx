<%@ Control Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Banner" %>
<div class="banner">
  <a href="default.aspx">Home</a> |
  <a href="Dashboard.aspx">Dashboard</a> |
  <a href="devices.aspx">Devices</a> |
  <a href="Computers.aspx">Computers</a> |
  <a href="Centro.aspx">Centro</a> |
  <a href="AuthorityGroups.aspx">Authority groups</a> |
  <a href="LimitGroups.aspx">Limit groups</a> |
  <a href="Settings.aspx">Settings</a> |
  <a href="LocalizationManager.aspx">Localization</a> |
  <a href="Troubleshooting.aspx">Troubleshooting</a> |
  <a href="upgrade.aspx">Upgrade</a> |
  <a href="login.aspx">Log in</a>
</div>
