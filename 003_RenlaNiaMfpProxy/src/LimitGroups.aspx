<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.LimitGroups" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server" id="Head1">
  <title>Limit Groups</title>
  <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
<form id="form1" runat="server">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1><asp:Label ID="lblLimitGroupsHeading" runat="server" Text="Limit Groups" /></h1>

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
            <td><asp:Label ID="lblLimitGroupName" runat="server" /></td>
            <td><asp:LinkButton ID="lnkEditGroup" runat="server" Text="Edit" OnClick="lnkEditGroup_Click" /></td>
            <td><asp:LinkButton ID="lnkDeleteGroup" runat="server" Text="Delete" OnClick="lnkDeleteGroup_Click" /></td>
          </tr>
      </ItemTemplate>
      <FooterTemplate>
        </table>
      </FooterTemplate>
    </asp:Repeater>
    <p><asp:Button ID="cmdNewLimitGroup" runat="server" Text="New Limit Group" /></p>
  </asp:Panel>

  <asp:Panel ID="pnlLimitGroupPanel" runat="server" Visible="false">
    <asp:Panel ID="pnlEditDialog" runat="server" CssClass="Dialog">
      <asp:HiddenField ID="ctlID" runat="server" />
      <p>
        <asp:Label ID="lblName" runat="server" Text="Name" />
        <asp:TextBox ID="txtName" runat="server" MaxLength="100" />
      </p>
      <asp:Repeater ID="repLimitList" runat="server">
        <HeaderTemplate>
          <table class="List">
            <tr>
              <th><asp:Label ID="lblTypeHeader" runat="server" Text="Job Type" /></th>
              <th><asp:Label ID="lblColorHeader" runat="server" Text="Color" /></th>
              <th><asp:Label ID="lblValueHeader" runat="server" Text="Page Limit" /></th>
            </tr>
        </HeaderTemplate>
        <ItemTemplate>
            <tr id="ctlRow" runat="server">
              <td><asp:Label ID="lblType" runat="server" /></td>
              <td><asp:Label ID="lblColor" runat="server" /></td>
              <td>
                <asp:HiddenField ID="ctlKey" runat="server" />
                <asp:TextBox ID="txtValue" runat="server" Columns="8" />
                <asp:RequiredFieldValidator ID="reqValue" runat="server" ControlToValidate="txtValue" Display="Dynamic" CssClass="Error" Text="*" />
                <asp:CompareValidator ID="cmpValue" runat="server" ControlToValidate="txtValue" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="Error" Text="*" />
              </td>
            </tr>
        </ItemTemplate>
        <FooterTemplate>
          </table>
        </FooterTemplate>
      </asp:Repeater>
      <p>
        <asp:LinkButton ID="lnkSaveGroup" runat="server" Text="Save" />
        <asp:LinkButton ID="lnkCancelGroup" runat="server" Text="Cancel" CausesValidation="false" />
      </p>
    </asp:Panel>
  </asp:Panel>
</form>
</body>
</html>
