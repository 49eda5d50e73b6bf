<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormAbout.ascx.cs" Inherits="VelsaLia.FormMaster.FormAbout" %>
<h2><asp:Label ID="lblProductName" runat="server" /></h2>
<p><asp:Label ID="lblVersion" runat="server" /></p>
<div><asp:Label ID="lblReleaseNotes" runat="server" /></div>
