<%@ Page Language="C#" AutoEventWireup="false" Inherits="VelsaLia.Host.LoginPage" %>
<!DOCTYPE html>
<html>
<head runat="server">
  <title>Sign in</title>
</head>
<body>
  <form id="Form" runat="server">
    <p><asp:Label ID="lblUsername" runat="server" AssociatedControlID="txtUsername" Text="User name" />
      <asp:TextBox ID="txtUsername" runat="server" /></p>
    <p><asp:Label ID="lblPassword" runat="server" AssociatedControlID="txtPassword" Text="Password" />
      <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></p>
    <p><asp:Button ID="cmdLogin" runat="server" Text="Sign in" /></p>
    <p><asp:Label ID="lblMessage" runat="server" EnableViewState="false" /></p>
  </form>
</body>
</html>
