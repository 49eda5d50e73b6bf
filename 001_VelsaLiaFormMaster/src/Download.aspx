<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="Download.aspx.cs" Inherits="VelsaLia.FormMaster.Download" %>
<html>
<body>
<asp:DataGrid ID="dgExcel" runat="server" />
<asp:Panel ID="pnlNotAuth" runat="server"><asp:Label ID="lblNotAuthorized" runat="server" /></asp:Panel>
</body>
</html>
