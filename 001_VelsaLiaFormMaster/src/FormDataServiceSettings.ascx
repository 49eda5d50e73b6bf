<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormDataServiceSettings.ascx.cs" Inherits="VelsaLia.FormMaster.FormDataServiceSettings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<p><asp:Label ID="lblHeading" runat="server" /></p>
<table id="tblFileRename" runat="server">
<tr><td><asp:Label ID="lblMessage" runat="server" resourcekey="lblMessage" /></td></tr>
<tr><td><asp:Button ID="cmdRenameAsmx" runat="server" resourcekey="cmdRenameAsmx" OnClick="cmdRenameAsmx_Click" CausesValidation="false" /></td></tr>
</table>
<table id="tblWsConfig" runat="server">
<tr><td><dnn:LabelControl ID="lblAccessRoles" runat="server" ControlName="cblAccessRoles" resourcekey="lblAccessRoles" /></td>
<td><asp:CheckBoxList ID="cblAccessRoles" runat="server" DataTextField="RoleName" DataValueField="RoleID" /></td></tr>
<tr><td><dnn:LabelControl ID="lblWsUrl" runat="server" ControlName="txtWsUrl" resourcekey="lblWsUrl" /></td>
<td><asp:TextBox ID="txtWsUrl" runat="server" ReadOnly="true" Columns="60" /></td></tr>
<tr><td colspan="2"><asp:LinkButton ID="cmdUpdate" runat="server" resourcekey="cmdUpdate" OnClick="cmdUpdate_Click" /></td></tr>
</table>
