<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="CascadeHandler.aspx.cs" Inherits="VelsaLia.FormMaster.CascadeHandler" %>
