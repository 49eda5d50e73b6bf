<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormHeadingEdit.ascx.cs" Inherits="VelsaLia.FormMaster.FormHeadingEdit" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table>
<tr><td><dnn:LabelControl ID="lblFormPage" runat="server" ControlName="lstFormPage" resourcekey="lblFormPage" />
<asp:DropDownList ID="lstFormPage" runat="server" DataTextField="ShortName" DataValueField="PageNum" AutoPostBack="true" OnSelectedIndexChanged="lstFormPage_SelectedIndexChanged" /></td></tr>
<tr><td><dnn:TextEditor ID="htmlEditor" runat="server" /></td></tr>
<tr><td><asp:LinkButton ID="cmdUpdate" runat="server" resourcekey="cmdUpdate" OnClick="cmdUpdate_Click" /></td></tr>
</table>
