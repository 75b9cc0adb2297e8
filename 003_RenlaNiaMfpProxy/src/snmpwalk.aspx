<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.SnmpWalk" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server" id="Head1">
  <title>SNMP Walk</title>
  <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1><asp:Label ID="lblSNMPWalkHeading" runat="server" Text="SNMP Walk" /></h1>
  <p><asp:LinkButton ID="lnkExport" runat="server" Text="Export" /></p>

  <fieldset>
    <legend id="ctlDeviceLegend" runat="server">Device</legend>
    <table>
      <tr>
        <td><asp:Label ID="lblAddressLabel" runat="server" Text="Address" /></td>
        <td>
          <asp:TextBox ID="txtAddress" runat="server" Columns="30" />
          <asp:Button ID="cmdStartScan" runat="server" Text="Start Scan" />
        </td>
      </tr>
      <tr>
        <td><asp:Label ID="lblSNMPCommunity" runat="server" Text="SNMP community" /></td>
        <td>
          <asp:TextBox ID="txtSNMPCommunity" runat="server" Columns="30" Text="public" Enabled="false" />
          <asp:CheckBox ID="chkChangeSNMPCommunity" runat="server" Text="Change" AutoPostBack="true" />
        </td>
      </tr>
      <tr>
        <td></td>
        <td><asp:CheckBox ID="chkSNMPV3" runat="server" Text="Use SNMP v3" AutoPostBack="true" /></td>
      </tr>
    </table>
    <asp:Panel ID="pnlSNMPV3" runat="server" Visible="false">
      <table>
        <tr>
          <td><asp:Label ID="lblUserName" runat="server" Text="User name" /></td>
          <td><asp:TextBox ID="txtUserName" runat="server" Columns="30" /></td>
        </tr>
        <tr>
          <td><asp:Label ID="lblAuthenticationKey" runat="server" Text="Authentication key" /></td>
          <td><asp:TextBox ID="txtAuthenticationKey" runat="server" Columns="30" /></td>
        </tr>
        <tr>
          <td><asp:Label ID="lblPrivacyKey" runat="server" Text="Privacy key" /></td>
          <td><asp:TextBox ID="txtPrivacyKey" runat="server" Columns="30" /></td>
        </tr>
        <tr>
          <td><asp:Label ID="lblContextName" runat="server" Text="Context name" /></td>
          <td><asp:TextBox ID="txtContextName" runat="server" Columns="30" /></td>
        </tr>
        <tr>
          <td></td>
          <td>
            <asp:LinkButton ID="lnkAuthenticate" runat="server" Text="Authenticate" />
            <asp:Label ID="lblIsValidAuthentication" runat="server" />
          </td>
        </tr>
      </table>
    </asp:Panel>
  </fieldset>

  <p>
    <asp:Label ID="lblNoResults" runat="server" Text="No results were returned." Visible="false" />
    <asp:Label ID="lblMessage" runat="server" />
  </p>

  <asp:Repeater ID="repResults" runat="server">
    <HeaderTemplate>
      <table class="List">
        <tr>
          <th><asp:Label ID="lblOIDHeader" runat="server" Text="OID" /></th>
          <th><asp:Label ID="lblValueHeader" runat="server" Text="Value" /></th>
          <th><asp:Label ID="lblSpecialUsageHeader" runat="server" Text="Used for" /></th>
        </tr>
    </HeaderTemplate>
    <ItemTemplate>
        <tr id="ctlRow" runat="server">
          <td><asp:Label ID="lblOID" runat="server" /></td>
          <td><asp:Label ID="lblValue" runat="server" /></td>
          <td><asp:Label ID="lblSpecialUsage" runat="server" /></td>
        </tr>
    </ItemTemplate>
    <FooterTemplate>
      </table>
    </FooterTemplate>
  </asp:Repeater>
</form>
</body>
</html>
