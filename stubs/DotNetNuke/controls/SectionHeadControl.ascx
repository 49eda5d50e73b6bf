<%-- Stand-in for the CMS host's API: the host's SectionHeadControl control, served at ~/controls/SectionHeadControl.ascx (the class builds its own content). --%>
<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.UI.UserControls.SectionHeadControl, DotNetNuke" %>
