<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Register" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Register the agent</title></head>
<body>
<form id="form1" runat="server" defaultbutton="cmdRegister">
  <h1>Register the agent</h1>
  <p>Registration key <asp:TextBox ID="txtRegistrationKey" runat="server" /> <asp:Button ID="cmdRegister" runat="server" Text="Register" /></p>
  <p><asp:Label ID="lblMessage" runat="server" /></p>
</form>
</body>
</html>
