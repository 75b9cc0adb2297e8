<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Centro" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server" id="Head1">
  <title>Centro</title>
  <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1><asp:Label ID="lblCentroHeading" runat="server" Text="Centro Instances" /></h1>
  <p><asp:Label ID="lblMessage" runat="server" Visible="false" /></p>

  <asp:Repeater ID="repDevices" runat="server">
    <HeaderTemplate>
      <table class="List">
        <tr>
          <th><asp:Label ID="lblNameHeader" runat="server" Text="Name" /></th>
          <th><asp:Label ID="lblAddressHeader" runat="server" Text="Address" /></th>
          <th></th>
        </tr>
    </HeaderTemplate>
    <ItemTemplate>
        <tr>
          <td><asp:Label ID="lblName" runat="server" /></td>
          <td><asp:Label ID="lblAddress" runat="server" /></td>
          <td><asp:HyperLink ID="lnkCentro" runat="server" Text="Open Centro" /></td>
        </tr>
    </ItemTemplate>
    <FooterTemplate>
      </table>
    </FooterTemplate>
  </asp:Repeater>

  <p><asp:Button ID="cmdAdd" runat="server" Text="Add Centro Instance" /></p>

  <asp:Panel ID="pnlInputTable" runat="server" Visible="false" DefaultButton="cmdAddCentro">
    <p>
      IP address:
      <asp:TextBox ID="txtStartAddress1" runat="server" CssClass="IPAddress" MaxLength="3" />.<asp:TextBox ID="txtStartAddress2" runat="server" CssClass="IPAddress" MaxLength="3" />.<asp:TextBox ID="txtStartAddress3" runat="server" CssClass="IPAddress" MaxLength="3" />.<asp:TextBox ID="txtStartAddress4" runat="server" CssClass="IPAddress" MaxLength="3" />
      <asp:Button ID="cmdAddCentro" runat="server" Text="Add Centro Instance" />
    </p>
  </asp:Panel>
</form>
</body>
</html>
