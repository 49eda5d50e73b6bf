<%@ Page Language="C#" AutoEventWireup="false" Inherits="VelsaLia.Host.DefaultPage" %>
<!DOCTYPE html>
<html>
<head runat="server">
  <title>FormMaster example host</title>
  <asp:PlaceHolder ID="ClientDependencyHeadCss" runat="server" />
</head>
<body>
  <form id="Form" runat="server">
    <asp:ScriptManager ID="ScriptManager" runat="server" EnablePartialRendering="false">
      <%-- Mono's menu script (the console's asp:Menu) comes before the framework's, which replaces Sys: load it again after. --%>
      <Scripts><asp:ScriptReference Name="MenuModern.js" Assembly="System.Web" /></Scripts>
    </asp:ScriptManager>
    <p><asp:HyperLink ID="hlLogin" runat="server" /></p>
    <asp:PlaceHolder ID="ContentPane" runat="server" />
  </form>
</body>
</html>
