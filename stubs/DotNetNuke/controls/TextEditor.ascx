<%-- Stand-in for the CMS host's API: the host's TextEditor control, served at ~/controls/TextEditor.ascx (the class builds its own content). --%>
<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.UI.UserControls.TextEditor, DotNetNuke" %>
