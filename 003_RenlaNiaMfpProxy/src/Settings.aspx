<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Settings" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="AutoUpgradeConfig" Src="~/AutoUpgradeConfig.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server" id="Head1">
  <title>Settings</title>
  <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <p><asp:Label ID="lblMessage" runat="server" /></p>
  <h1><asp:Label ID="lblSystemSettingsHeading" runat="server" Text="System Settings" /></h1>

  <fieldset>
    <legend id="ctlWebProxyLegend" runat="server">Web Proxy</legend>
    <p>
      <asp:CheckBox ID="chkUseWebProxy" runat="server" AutoPostBack="true" />
      <asp:Label ID="lblWebProxy" runat="server" Text="Use a web proxy to connect to the internet" />
    </p>
    <asp:Panel ID="pnlWebProxy" runat="server" Visible="false">
      <table>
        <tr>
          <td><asp:Label ID="lblWebProxyAddress" runat="server" Text="Proxy address" /></td>
          <td><asp:TextBox ID="txtWebProxyAddress" runat="server" Columns="40" /></td>
        </tr>
        <tr>
          <td><asp:Label ID="lblWebProxyUsername" runat="server" Text="User name" /></td>
          <td><asp:TextBox ID="txtWebProxyUsername" runat="server" Columns="40" /></td>
        </tr>
        <tr>
          <td><asp:Label ID="lblWebProxyPassword" runat="server" Text="Password" /></td>
          <td><asp:TextBox ID="txtWebProxyPassword" runat="server" Columns="40" TextMode="Password" /></td>
        </tr>
      </table>
    </asp:Panel>
    <p><asp:LinkButton ID="lnkSaveWebProxy" runat="server" Text="Save" /></p>
  </fieldset>

  <fieldset>
    <legend>Automatic Updates</legend>
    <uc:AutoUpgradeConfig ID="ctlAutoUpgradeConfig" runat="server" />
  </fieldset>
</form>
</body>
</html>
