<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormFieldRules.ascx.cs" Inherits="VelsaLia.FormMaster.FormFieldRules" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="fw" Namespace="Fortunate.Web" Assembly="Fortunate.Web" %>
<table>
<tr><td><dnn:LabelControl ID="lblSourceField" runat="server" ControlName="lstSourceField" resourcekey="lblSourceField" /></td>
<td><asp:DropDownList ID="lstSourceField" runat="server" AutoPostBack="true" OnSelectedIndexChanged="lstSourceField_SelectedIndexChanged" />
<asp:RequiredFieldValidator ID="rfvSourceField" runat="server" ControlToValidate="lstSourceField" InitialValue="-1" Display="Dynamic" resourcekey="rfvSourceField.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblContains" runat="server" ControlName="txtContains" resourcekey="lblContains" /></td>
<td><asp:TextBox ID="txtContains" runat="server" />
<asp:RequiredFieldValidator ID="rfvContains" runat="server" ControlToValidate="txtContains" Display="Dynamic" resourcekey="rfvContains.ErrorMessage" />
<asp:Label ID="lblChecked" runat="server" Visible="false" resourcekey="lblChecked" /></td></tr>
<tr><td><dnn:LabelControl ID="lblShow" runat="server" ControlName="chkLstFields" resourcekey="lblShow" /></td>
<td><asp:CheckBoxList ID="chkLstFields" runat="server" />
<fw:CheckBoxListRequiredFieldValidator ID="cblvFields" runat="server" ControlToValidate="chkLstFields" MinimumCheckBoxesRequired="1" Display="Dynamic" resourcekey="cblvFields.ErrorMessage" /></td></tr>
<tr><td colspan="2"><asp:LinkButton ID="cmdAddRule" runat="server" resourcekey="cmdAddRule" OnClick="cmdAddRule_Click" /></td></tr>
</table>
<asp:GridView ID="gvFieldRules" runat="server" AutoGenerateColumns="false" OnDataBound="gvFieldRules_DataBound" OnRowCommand="gvFieldRules_RowCommand" OnRowDataBound="gvFieldRules_RowDataBound" OnRowDeleting="gvFieldRules_RowDeleting">
<Columns>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="cmdDeleteRule" runat="server" CommandName="DeleteRule" CausesValidation="false" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="SourceFieldName" HeaderText="SourceFieldName" />
<asp:BoundField DataField="ContainsValue" HeaderText="ContainsValue" />
<asp:BoundField DataField="FormFields" HeaderText="FormFields" />
</Columns>
</asp:GridView>
