<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormCustomTemplate.ascx.cs" Inherits="VelsaLia.FormMaster.FormCustomTemplate" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table>
<tr><td><dnn:LabelControl ID="lblPageHeader" runat="server" ControlName="htmlEditor" resourcekey="lblPageHeader" /></td></tr>
<tr><td><dnn:TextEditor ID="htmlEditor" runat="server" /></td></tr>
<tr><td><asp:LinkButton ID="cmdUpdate" runat="server" resourcekey="cmdUpdate" OnClick="cmdUpdate_Click" /></td></tr>
<tr><td><dnn:LabelControl ID="lblTokenHeader" runat="server" resourcekey="lblTokenHeader" /></td></tr>
<tr><td><asp:Xml ID="xmlTokens" runat="server" /></td></tr>
</table>
