<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Troubleshooting" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server" id="Head1">
  <title>Troubleshooting</title>
  <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1><asp:Label ID="lblTroubleshootingHeading" runat="server" Text="Troubleshooting" /></h1>

  <fieldset>
    <legend id="ctlFunctionsLegend" runat="server">Functions</legend>
    <ul>
      <li><asp:HyperLink ID="lnkSNMPWalk" runat="server" NavigateUrl="snmpwalk.aspx" Text="SNMP Walk" /></li>
      <li id="ctlTestJumpcloud" runat="server"><asp:LinkButton ID="lnkTestJumpcloud" runat="server" Text="Test JumpCloud" /></li>
    </ul>
  </fieldset>
  <p><asp:Label ID="lblMessage" runat="server" /></p>
</form>
</body>
</html>
