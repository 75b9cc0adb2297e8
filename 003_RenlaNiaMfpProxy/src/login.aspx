<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Login" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Log in</title></head>
<body>
<form id="form1" runat="server">
  <h1>Log in</h1>
  <asp:Panel ID="pnlLogin" runat="server" DefaultButton="cmdLogin">
    <p>User name <asp:TextBox ID="txtUsername" runat="server" /></p>
    <p>Password <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></p>
    <asp:Button ID="cmdLogin" runat="server" Text="Log in" />
  </asp:Panel>
  <asp:Panel ID="pnlChangePassword" runat="server" Visible="false" DefaultButton="cmdChangePassword">
    <p>New password <asp:TextBox ID="txtNewPassword" runat="server" TextMode="Password" /></p>
    <p>Confirm <asp:TextBox ID="txtConfirmPassword" runat="server" TextMode="Password" /></p>
    <asp:Button ID="cmdChangePassword" runat="server" Text="Change password" />
  </asp:Panel>
  <p><asp:Label ID="lblMessage" runat="server" /></p>
</form>
</body>
</html>
