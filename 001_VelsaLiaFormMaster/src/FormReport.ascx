<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormReport.ascx.cs" Inherits="VelsaLia.FormMaster.FormReport" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Panel ID="pnlReport" runat="server">
<p><asp:Label ID="lblSingleDataModeMsg" runat="server" Visible="false" resourcekey="lblSingleDataModeMsg" /></p>
<table>
<tr><td><dnn:LabelControl ID="lblStartCalendar" runat="server" ControlName="txtStartDate" resourcekey="lblStartCalendar" /></td><td><telerik:RadDatePicker ID="txtStartDate" runat="server" /><asp:RequiredFieldValidator ID="rfvStartDate" runat="server" ControlToValidate="txtStartDate" Display="Dynamic" resourcekey="rfvStartDate.ErrorMessage" /><asp:CompareValidator ID="cvStartDate" runat="server" ControlToValidate="txtStartDate" ControlToCompare="txtEndDate" Operator="LessThanEqual" Type="Date" Display="Dynamic" resourcekey="cvStartDate.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblEndCalendar" runat="server" ControlName="txtEndDate" resourcekey="lblEndCalendar" /></td><td><telerik:RadDatePicker ID="txtEndDate" runat="server" /><asp:RequiredFieldValidator ID="rfvEndDate" runat="server" ControlToValidate="txtEndDate" Display="Dynamic" resourcekey="rfvEndDate.ErrorMessage" /><asp:CompareValidator ID="cvEndDate" runat="server" ControlToValidate="txtEndDate" ControlToCompare="txtStartDate" Operator="GreaterThanEqual" Type="Date" Display="Dynamic" resourcekey="cvEndDate.ErrorMessage" /></td></tr>
</table>
<p><asp:LinkButton ID="cmdView" runat="server" resourcekey="cmdView" OnClick="cmdView_Click" /> <asp:LinkButton ID="cmdExcel" runat="server" resourcekey="cmdExcel" OnClick="cmdExcel_Click" /> <asp:LinkButton ID="cmdExcel2007" runat="server" resourcekey="cmdExcel2007" OnClick="cmdExcel2003_Click" /> <asp:LinkButton ID="cmdCsv" runat="server" resourcekey="cmdCsv" OnClick="cmdCsv_Click" /> <asp:LinkButton ID="cmdTab" runat="server" resourcekey="cmdTab" OnClick="cmdTab_Click" /> <asp:LinkButton ID="cmdPDF" runat="server" resourcekey="cmdPDF" OnClick="cmdPDF_Click" /> <asp:LinkButton ID="cmdWord" runat="server" resourcekey="cmdWord" OnClick="cmdWord_Click" /> <asp:LinkButton ID="cmdDelete" runat="server" resourcekey="cmdDelete" OnClick="cmdDelete_Click" /></p>
<telerik:RadGrid ID="dgFormReport" runat="server" PageSize="20" OnNeedDataSource="dgFormReport_NeedDataSource" OnItemDataBound="dgFormReport_ItemDataBound" OnEditCommand="dgFormReport_EditCommand" OnDeleteCommand="dgFormReport_DeleteCommand" OnSortCommand="dgFormReport_SortCommand" OnPageIndexChanged="dgFormReport_PageIndexChanged" OnGridExporting="dgFormReport_GridExporting" OnPdfExporting="dgFormReport_PdfExporting">
<MasterTableView>
<Columns>
<telerik:GridEditCommandColumn UniqueName="EditColumn1" />
<telerik:GridButtonColumn UniqueName="DeleteColumn1" CommandName="Delete" Text="Delete" />
</Columns>
</MasterTableView>
</telerik:RadGrid>
</asp:Panel>
<asp:Panel ID="pnlForm" runat="server" Visible="false">
<asp:Panel ID="phForm" runat="server" />
<asp:Wizard ID="formWizard" runat="server" Visible="false" OnActiveStepChanged="formReportWizard_ActiveStepChanged" OnFinishButtonClick="formWizard_FinishButtonClick" OnNextButtonClick="formWizard_NextButtonClick">
<SideBarTemplate><asp:DataList ID="SideBarList" runat="server" OnLoad="LoadSideBar"><ItemTemplate><asp:LinkButton ID="SideBarButton" runat="server" /></ItemTemplate></asp:DataList></SideBarTemplate>
</asp:Wizard>
<asp:Panel ID="pnlDynScripts" runat="server" />
<p><asp:LinkButton ID="cmdSubmit" runat="server" resourcekey="cmdSubmit" OnClick="cmdSubmit_Click" /> <asp:LinkButton ID="cmdCancel" runat="server" resourcekey="cmdCancel" OnClick="cmdCancel_Click" CausesValidation="false" /></p>
</asp:Panel>
