<%@ WebHandler Language="C#" CodeBehind="FieldRuleHandler.ashx.cs" Class="VelsaLia.FormMaster.FieldRuleHandler" %>
