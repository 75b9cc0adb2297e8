<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.AuthorityGroups" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server" id="Head1">
  <title>Authority Groups</title>
  <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1><asp:Label ID="lblAuthorityGroupsHeading" runat="server" Text="Authority Groups" /></h1>

  <asp:Panel ID="pnlList" runat="server">
    <asp:Repeater ID="repGroup" runat="server">
      <HeaderTemplate>
        <table class="List">
          <tr>
            <th><asp:Label ID="lblNameHeader" runat="server" Text="Name" /></th>
            <th></th>
            <th></th>
          </tr>
      </HeaderTemplate>
      <ItemTemplate>
          <tr id="ctlResultListItem" runat="server">
            <td><asp:Label ID="lblAuthorityGroupName" runat="server" /></td>
            <td><asp:LinkButton ID="lnkEditGroup" runat="server" Text="Edit" OnClick="lnkEditGroup_Click" /></td>
            <td><asp:LinkButton ID="lnkDeleteGroup" runat="server" Text="Delete" OnClick="lnkDeleteGroup_Click" /></td>
          </tr>
      </ItemTemplate>
      <FooterTemplate>
        </table>
      </FooterTemplate>
    </asp:Repeater>
    <p><asp:Button ID="cmdNewAuthorityGroup" runat="server" Text="New Authority Group" /></p>
  </asp:Panel>

  <asp:Panel ID="pnlAuthorityGroupPanel" runat="server" Visible="false">
    <asp:Panel ID="pnlEditDialog" runat="server" CssClass="Dialog">
      <asp:HiddenField ID="ctlID" runat="server" />
      <p>
        <asp:Label ID="lblName" runat="server" Text="Name" />
        <asp:TextBox ID="txtName" runat="server" MaxLength="100" />
      </p>
      <asp:Repeater ID="repACL" runat="server">
        <HeaderTemplate>
          <table class="List">
            <tr>
              <th><asp:Label ID="lblFeatureHeader" runat="server" Text="Feature" /></th>
              <th><asp:Label ID="lblPropertyHeader" runat="server" Text="Property" /></th>
              <th><asp:Label ID="lblSettingHeader" runat="server" Text="Setting" /></th>
              <th><asp:Label ID="lblSubFeatureHeader" runat="server" Text="Sub-feature" /></th>
              <th><asp:Label ID="lblDetailHeader" runat="server" Text="Detail" /></th>
              <th><asp:Label ID="lblIsAllowedHeader" runat="server" Text="Allowed" /></th>
            </tr>
        </HeaderTemplate>
        <ItemTemplate>
            <tr id="ctlRow" runat="server">
              <td><asp:Label ID="lblFeature" runat="server" /></td>
              <td><asp:Label ID="lblProperty" runat="server" /></td>
              <td><asp:Label ID="lblSetting" runat="server" /></td>
              <td><asp:Label ID="lblSubFeature" runat="server" /></td>
              <td><asp:Label ID="lblDetail" runat="server" /></td>
              <td><asp:HiddenField ID="ctlKey" runat="server" /><asp:CheckBox ID="chkIsAllowed" runat="server" /></td>
            </tr>
        </ItemTemplate>
        <FooterTemplate>
          </table>
        </FooterTemplate>
      </asp:Repeater>
      <p>
        <asp:LinkButton ID="lnkSaveGroup" runat="server" Text="Save" />
        <asp:LinkButton ID="lnkCancelGroup" runat="server" Text="Cancel" />
      </p>
    </asp:Panel>
  </asp:Panel>
</form>
</body>
</html>
