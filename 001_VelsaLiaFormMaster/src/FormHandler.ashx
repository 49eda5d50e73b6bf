<%@ WebHandler Language="C#" CodeBehind="FormHandler.ashx.cs" Class="VelsaLia.FormMaster.FormHandler" %>
