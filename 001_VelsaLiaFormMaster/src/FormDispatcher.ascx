<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormDispatcher.ascx.cs" Inherits="VelsaLia.FormMaster.FormDispatcher" %>
<table>
<tr id="trDomainExceeds" runat="server"><td><asp:Label ID="lblConfDomainExceeds" runat="server" /></td></tr>
</table>
<asp:Menu ID="mnuASPMenu" runat="server" Orientation="Horizontal" IncludeStyleBlock="false" RenderingMode="Table" />
<asp:PlaceHolder ID="phNewForm" runat="server" Visible="false">
<p><asp:Label ID="lblNewFormMsg" runat="server" resourcekey="lblNewFormMsg" /></p>
<asp:Button ID="btnCreateForm" runat="server" resourcekey="btnCreateForm" OnClick="btnCreateForm_Click" CausesValidation="false" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phMain" runat="server" />
