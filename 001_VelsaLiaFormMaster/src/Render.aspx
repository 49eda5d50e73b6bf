<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="Render.aspx.cs" Inherits="VelsaLia.FormMaster.Render" %>
<html>
<body>
<asp:Panel ID="pnlNotAuth" runat="server" Visible="false"><asp:Label ID="lblNotAuthorized" runat="server" /></asp:Panel>
</body>
</html>
