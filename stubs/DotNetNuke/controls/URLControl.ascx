<%-- Stand-in for the CMS host's API: the host's UrlControl control, served at ~/controls/URLControl.ascx (the class builds its own content). --%>
<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.UI.UserControls.UrlControl, DotNetNuke" %>
