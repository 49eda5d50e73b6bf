<%-- Stand-in for the CMS host's API: the host's LabelControl control, served at ~/controls/LabelControl.ascx (the class builds its own content). --%>
<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.UI.UserControls.LabelControl, DotNetNuke" %>
