<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormUserManager.ascx.cs" Inherits="VelsaLia.FormMaster.FormUserManager" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table>
<tr><td><dnn:LabelControl ID="lblRegisterUser" runat="server" ControlName="chkRegisterUser" resourcekey="lblRegisterUser" /></td>
<td><asp:CheckBox ID="chkRegisterUser" runat="server" AutoPostBack="true" OnCheckedChanged="chkRegisterUser_CheckedChanged" /></td></tr>
<tr><td><dnn:LabelControl ID="lblUserNameField" runat="server" ControlName="lstUserNameField" resourcekey="lblUserNameField" /></td>
<td><asp:DropDownList ID="lstUserNameField" runat="server" />
<asp:RequiredFieldValidator ID="rfvUserNameField" runat="server" ControlToValidate="lstUserNameField" InitialValue="-1" Display="Dynamic" resourcekey="rfvUserNameField.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblPassword" runat="server" ControlName="lstPasswordField" resourcekey="lblPassword" /></td>
<td><asp:DropDownList ID="lstPasswordField" runat="server" />
<asp:RequiredFieldValidator ID="rfvPasswordField" runat="server" ControlToValidate="lstPasswordField" InitialValue="-1" Display="Dynamic" resourcekey="rfvPasswordField.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblFirstNameField" runat="server" ControlName="lstFirstNameField" resourcekey="lblFirstNameField" /></td>
<td><asp:DropDownList ID="lstFirstNameField" runat="server" />
<asp:RequiredFieldValidator ID="rfvFirstNameField" runat="server" ControlToValidate="lstFirstNameField" InitialValue="-1" Display="Dynamic" resourcekey="rfvFirstNameField.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblLastNameField" runat="server" ControlName="lstLastNameField" resourcekey="lblLastNameField" /></td>
<td><asp:DropDownList ID="lstLastNameField" runat="server" />
<asp:RequiredFieldValidator ID="rfvLastNameField" runat="server" ControlToValidate="lstLastNameField" InitialValue="-1" Display="Dynamic" resourcekey="rfvLastNameField.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblEmailField" runat="server" ControlName="lstEmailField" resourcekey="lblEmailField" /></td>
<td><asp:DropDownList ID="lstEmailField" runat="server" />
<asp:RequiredFieldValidator ID="rfvEmailField" runat="server" ControlToValidate="lstEmailField" InitialValue="-1" Display="Dynamic" resourcekey="rfvEmailField.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblUserRoles" runat="server" ControlName="cblUserRoles" resourcekey="lblUserRoles" /></td>
<td><asp:CheckBoxList ID="cblUserRoles" runat="server" DataTextField="RoleName" DataValueField="RoleID" /></td></tr>
<tr><td colspan="2"><asp:LinkButton ID="cmdUpdate" runat="server" resourcekey="cmdUpdate" OnClick="cmdUpdate_Click" /></td></tr>
</table>
