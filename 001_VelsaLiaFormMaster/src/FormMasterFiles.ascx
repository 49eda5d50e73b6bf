<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormMasterFiles.ascx.cs" Inherits="VelsaLia.FormMaster.FormMasterFiles" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table>
<tr><td><dnn:LabelControl ID="lblFileName" runat="server" ControlName="txtFileName" resourcekey="lblFileName" /></td>
<td><asp:TextBox ID="txtFileName" runat="server" />
<asp:LinkButton ID="cmdSearch" runat="server" resourcekey="cmdSearch" OnClick="cmdSearch_Click" />
<asp:LinkButton ID="cmdClear" runat="server" resourcekey="cmdClear" OnClick="cmdClear_Click" /></td></tr>
</table>
<asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true" OnItemCommand="dgFiles_ItemCommand" OnPageIndexChanged="dgFiles_PageIndexChanged" OnSortCommand="dgFiles_SortCommand" OnItemDataBound="dgFiles_ItemDataBound">
<Columns>
<asp:TemplateColumn HeaderText="File" SortExpression="OrigFileName"><ItemTemplate><asp:Label ID="lblFileDataId" runat="server" Visible="false" Text='<%# Eval("FileDataId") %>' /><asp:Label ID="lblDownloadLink" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ContentType" HeaderText="Type" SortExpression="ContentType" />
<asp:BoundColumn DataField="ContentLegth" HeaderText="Size" SortExpression="ContentLegth" />
<asp:TemplateColumn HeaderText="Submission" SortExpression="FormDataId"><ItemTemplate><asp:Label ID="lblFormDataId" runat="server" Text='<%# Eval("FormDataId") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:ButtonColumn ButtonType="LinkButton" CommandName="Delete" Text="Delete" />
</Columns>
</asp:DataGrid>
