<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Computers" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server" id="Head1">
  <title>Computers</title>
  <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1><asp:Label ID="lblComputersHeading" runat="server" Text="Computers" /></h1>

  <asp:Repeater ID="repDevices" runat="server">
    <HeaderTemplate>
      <table class="List">
        <tr>
          <th><asp:LinkButton ID="lnkSortByName" runat="server" Text="Name" CommandArgument="name" OnClick="lnkSortByField_Click" /></th>
          <th><asp:LinkButton ID="lnkSortByAddress" runat="server" Text="Address" CommandArgument="address" OnClick="lnkSortByField_Click" /></th>
          <th><asp:LinkButton ID="lnkSortByOperatingSystem" runat="server" Text="Operating System" CommandArgument="operatingsystem" OnClick="lnkSortByField_Click" /></th>
          <th><asp:LinkButton ID="lnkSortByAgent" runat="server" Text="Agent" CommandArgument="agent" OnClick="lnkSortByField_Click" /></th>
          <th><asp:LinkButton ID="lnkSortByCentro" runat="server" Text="Centro" CommandArgument="centro" OnClick="lnkSortByField_Click" /></th>
        </tr>
    </HeaderTemplate>
    <ItemTemplate>
        <tr>
          <td><asp:Label ID="lblName" runat="server" /></td>
          <td><asp:Label ID="lblAddress" runat="server" /></td>
          <td><asp:Label ID="lblOperatingSystem" runat="server" /></td>
          <td><asp:Label ID="lblAgent" runat="server" /></td>
          <td><asp:Label ID="lblCentro" runat="server" /></td>
        </tr>
    </ItemTemplate>
    <FooterTemplate>
      </table>
    </FooterTemplate>
  </asp:Repeater>
</form>
</body>
</html>
