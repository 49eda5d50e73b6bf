<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormMasterView.ascx.cs" Inherits="VelsaLia.FormMaster.FormMasterView" %>
<asp:Panel ID="pnlForm" runat="server" />
