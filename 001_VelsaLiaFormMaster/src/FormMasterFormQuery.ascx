<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormQuery.ascx.cs" Inherits="VelsaLia.FormMaster.FormQuery" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table>
<tr><td><dnn:LabelControl ID="lblConnection" runat="server" ControlName="txtConnection" resourcekey="lblConnection" /></td>
<td><asp:TextBox ID="txtConnection" runat="server" Columns="60" /></td></tr>
<tr><td><dnn:LabelControl ID="lblQuery" runat="server" ControlName="txtQuery" resourcekey="lblQuery" /></td>
<td><asp:TextBox ID="txtQuery" runat="server" TextMode="MultiLine" Rows="8" Columns="60" /></td></tr>
<tr><td><dnn:LabelControl ID="lblQueryTokens" runat="server" ControlName="lstQueryTokens" resourcekey="lblQueryTokens" /></td>
<td><asp:DropDownList ID="lstQueryTokens" runat="server" />
<asp:LinkButton ID="cmdInsertQueryToken" runat="server" resourcekey="cmdInsertQueryToken" CausesValidation="false" /></td></tr>
<tr><td colspan="2"><asp:LinkButton ID="cmdUpdate" runat="server" resourcekey="cmdUpdate" OnClick="cmdUpdate_Click" />
<asp:LinkButton ID="cmdTestQuery" runat="server" resourcekey="cmdTestQuery" OnClick="cmdTestQuery_Click" /></td></tr>
</table>
<asp:GridView ID="gvQueryResults" runat="server" />
