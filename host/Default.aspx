<%@ Page Language="C#" AutoEventWireup="false" Inherits="VelsaLia.Host.DefaultPage" %>
<!DOCTYPE html>
<html>
<head id="Head" runat="server">
  <title>FormMaster example host</title>
  <asp:PlaceHolder ID="ClientDependencyHeadCss" runat="server" />
</head>
<body>
  <form id="Form" runat="server">
    <asp:ScriptManager ID="ScriptManager" runat="server" EnablePartialRendering="false" />
    <p><asp:HyperLink ID="hlLogin" runat="server" /></p>
    <asp:PlaceHolder ID="ContentPane" runat="server" />
  </form>
</body>
</html>
