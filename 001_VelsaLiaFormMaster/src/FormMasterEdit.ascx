<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="FormMasterEdit.ascx.cs" Inherits="VelsaLia.FormMaster.FormMasterEdit" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<asp:HiddenField ID="hdnMoveFrom" runat="server" /><asp:HiddenField ID="hdnManagerLoc" runat="server" /><asp:HiddenField ID="currentPage" runat="server" />
<asp:Panel ID="pnlDesign" runat="server">
<table>
<tr><td><dnn:LabelControl ID="lblPages" runat="server" ControlName="lstFormPage" resourcekey="lblPages" /></td><td><asp:DropDownList ID="lstFormPage" runat="server" AutoPostBack="true" OnSelectedIndexChanged="lstFormPage_SelectedIndexChanged" DataTextField="ShortName" DataValueField="PageNum" /></td></tr>
<tr><td><asp:Label ID="lblMode" runat="server" resourcekey="lblMode" /></td><td><asp:DropDownList ID="lstMode" runat="server" AutoPostBack="true" OnSelectedIndexChanged="lstMode_SelectedIndexChanged"><asp:ListItem Value="preview">Preview</asp:ListItem><asp:ListItem Value="design" Selected="true">Design</asp:ListItem></asp:DropDownList></td></tr>
<tr><td><dnn:LabelControl ID="lblPageShortName" runat="server" ControlName="txtPageShortName" resourcekey="lblPageShortName" /></td><td><asp:TextBox ID="txtPageShortName" runat="server" MaxLength="30" /></td></tr>
<tr><td><dnn:LabelControl ID="lblPageTitle" runat="server" ControlName="txtPageTitle" resourcekey="lblPageTitle" /></td><td><asp:TextBox ID="txtPageTitle" runat="server" MaxLength="250" Columns="50" /></td></tr>
<tr><td><dnn:LabelControl ID="lblUseTitle" runat="server" ControlName="chkUseTitle" resourcekey="lblUseTitle" /></td><td><asp:CheckBox ID="chkUseTitle" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblRows" runat="server" ControlName="lstTableRows" resourcekey="lblRows" /></td><td><asp:DropDownList ID="lstTableRows" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblCols" runat="server" ControlName="lstTableColumns" resourcekey="lblCols" /></td><td><asp:DropDownList ID="lstTableColumns" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblLabelPosition" runat="server" ControlName="lstLabelPosition" resourcekey="lblLabelPosition" /></td><td><asp:DropDownList ID="lstLabelPosition" runat="server"><asp:ListItem Value="1">Top</asp:ListItem><asp:ListItem Value="2">Left</asp:ListItem></asp:DropDownList></td></tr>
<tr><td colspan="2"><asp:LinkButton ID="cmdUpdate" runat="server" resourcekey="cmdUpdate" OnClick="cmdUpdate_Click" /> <asp:LinkButton ID="cmdResetForm" runat="server" resourcekey="cmdResetForm" OnClick="cmdResetForm_Click" CausesValidation="false" /></td></tr>
</table>
<table id="tblRowColMgmt" runat="server" style="display:none">
<tr><td colspan="2"><asp:Label ID="lblRowColMgmtHeader" runat="server" resourcekey="lblRowColMgmtHeader" /></td></tr>
<tr><td><asp:RadioButton ID="rdoInsert" runat="server" GroupName="RowCol" Checked="true" resourcekey="rdoInsert" /></td><td><asp:DropDownList ID="lstNumToInsert" runat="server" /></td></tr>
<tr><td><asp:RadioButton ID="rdoDelete" runat="server" GroupName="RowCol" resourcekey="rdoDelete" /></td><td><asp:DropDownList ID="lstNumToDelete" runat="server" /></td></tr>
<tr><td colspan="2"><asp:Button ID="cmdInsDelRowCol" runat="server" resourcekey="cmdInsDelRowCol" CausesValidation="false" UseSubmitBehavior="false" OnClick="cmdInsDelRowCol_Click" /> <asp:Button ID="cmdCancelRowCol" runat="server" resourcekey="cmdCancelRowCol" CausesValidation="false" UseSubmitBehavior="false" OnClientClick="return false;" /></td></tr>
</table>
<div id="divMoveToContainer" runat="server" style="display:none"><asp:Table ID="tblMoveTo" runat="server" /></div>
<asp:PlaceHolder ID="phForm" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlField" runat="server" Visible="false">
<h3><asp:Label ID="lblControlHeader" runat="server" /></h3>
<table>
<tr><td><dnn:LabelControl ID="lblControlType" runat="server" ControlName="lstType" resourcekey="lblControlType" /></td><td><asp:DropDownList ID="lstType" runat="server" AutoPostBack="true" OnSelectedIndexChanged="lstType_SelectedIndexChanged"><asp:ListItem Value="1">Text box</asp:ListItem><asp:ListItem Value="2">Drop-down list</asp:ListItem><asp:ListItem Value="3">Check box</asp:ListItem><asp:ListItem Value="4">Check box list</asp:ListItem><asp:ListItem Value="5">Radio button list</asp:ListItem><asp:ListItem Value="8">List box</asp:ListItem><asp:ListItem Value="10">Label</asp:ListItem><asp:ListItem Value="11">File upload</asp:ListItem><asp:ListItem Value="12">Submit button</asp:ListItem><asp:ListItem Value="13">Hidden field</asp:ListItem><asp:ListItem Value="15">HTML editor</asp:ListItem></asp:DropDownList></td></tr>
<tr><td><dnn:LabelControl ID="lblControlLabel" runat="server" ControlName="txtLabel" resourcekey="lblControlLabel" /></td><td><asp:TextBox ID="txtLabel" runat="server" Columns="50" /><asp:RequiredFieldValidator ID="rfvLabel" runat="server" ControlToValidate="txtLabel" Display="Dynamic" resourcekey="rfvLabel.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblFieldName" runat="server" ControlName="txtFieldName" resourcekey="lblFieldName" /></td><td><asp:TextBox ID="txtFieldName" runat="server" Columns="50" /><asp:RequiredFieldValidator ID="rfvFieldName" runat="server" ControlToValidate="txtFieldName" Display="Dynamic" resourcekey="rfvFieldName.ErrorMessage" /><asp:RegularExpressionValidator ID="revFieldName" runat="server" ControlToValidate="txtFieldName" ValidationExpression="[A-Za-z][\w ]*" Display="Dynamic" resourcekey="revFieldName.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblControlLabelHideLabel" runat="server" ControlName="chkHideLabel" resourcekey="lblControlLabelHideLabel" /></td><td><asp:CheckBox ID="chkHideLabel" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblLabelAlign" runat="server" ControlName="lstLabelAlign" resourcekey="lblLabelAlign" /></td><td><asp:DropDownList ID="lstLabelAlign" runat="server"><asp:ListItem Value="0">Not set</asp:ListItem><asp:ListItem Value="1">Left</asp:ListItem><asp:ListItem Value="2">Center</asp:ListItem><asp:ListItem Value="3">Right</asp:ListItem></asp:DropDownList></td></tr>
<tr><td><dnn:LabelControl ID="lblControlAlign" runat="server" ControlName="lstControlAlign" resourcekey="lblControlAlign" /></td><td><asp:DropDownList ID="lstControlAlign" runat="server"><asp:ListItem Value="0">Not set</asp:ListItem><asp:ListItem Value="1">Left</asp:ListItem><asp:ListItem Value="2">Center</asp:ListItem><asp:ListItem Value="3">Right</asp:ListItem></asp:DropDownList></td></tr>
<tr><td><dnn:LabelControl ID="lblControlLabelCssClass" runat="server" ControlName="txtLabelCssClass" resourcekey="lblControlLabelCssClass" /></td><td><asp:TextBox ID="txtLabelCssClass" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblControlCssClass" runat="server" ControlName="txtCssClass" resourcekey="lblControlCssClass" /></td><td><asp:TextBox ID="txtCssClass" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblControlWidth" runat="server" ControlName="txtWidth" resourcekey="lblControlWidth" /></td><td><asp:TextBox ID="txtWidth" runat="server" Columns="5" /><asp:RangeValidator ID="rvWidth" runat="server" ControlToValidate="txtWidth" MinimumValue="1" MaximumValue="2000" Type="Integer" Display="Dynamic" resourcekey="rvWidth.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblControlHeight" runat="server" ControlName="txtHeight" resourcekey="lblControlHeight" /></td><td><asp:TextBox ID="txtHeight" runat="server" Columns="5" /><asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtHeight" MinimumValue="1" MaximumValue="2000" Type="Integer" Display="Dynamic" resourcekey="RangeValidator1.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblControlDisabled" runat="server" ControlName="chkControlDisabled" resourcekey="lblControlDisabled" /></td><td><asp:CheckBox ID="chkControlDisabled" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblARToken" runat="server" ControlName="txtARToken" resourcekey="lblARToken" /></td><td><asp:TextBox ID="txtARToken" runat="server" /><asp:RegularExpressionValidator ID="revARToken" runat="server" ControlToValidate="txtARToken" ValidationExpression="\w+" Display="Dynamic" resourcekey="revARToken.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblExcludeField" runat="server" ControlName="chkExcludeField" resourcekey="lblExcludeField" /></td><td><asp:CheckBox ID="chkExcludeField" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblAllowMarkup" runat="server" ControlName="chkAllowMarkup" resourcekey="lblAllowMarkup" /></td><td><asp:CheckBox ID="chkAllowMarkup" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblEncryptField" runat="server" ControlName="chkEncryptField" resourcekey="lblEncryptField" /></td><td><asp:CheckBox ID="chkEncryptField" runat="server" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="chkShowOnOwnRow" runat="server" resourcekey="chkShowOnOwnRow" /></td></tr>
</table>
<div id="trFormula" runat="server"><table>
<tr><td><asp:Label runat="server" resourcekey="Formula" /></td><td><asp:TextBox ID="txtFormula" runat="server" Columns="50" /><asp:Panel ID="pnlCalxFields" runat="server" /></td></tr>
</table></div>
<div id="trChecked" runat="server"><table>
<tr><td></td><td><asp:CheckBox ID="chkChecked" runat="server" resourcekey="chkChecked" /></td></tr>
</table></div>
<div id="trDefaultText" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblDefaultText" runat="server" ControlName="txtDefaultText" resourcekey="lblDefaultText" /></td><td><asp:TextBox ID="txtDefaultText" runat="server" Columns="50" /></td></tr>
</table></div>
<div id="trHtmlEditor" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblHtmlEditor" runat="server" ControlName="htmlEditor" resourcekey="lblHtmlEditor" /></td><td><dnn:TextEditor ID="htmlEditor" runat="server" /></td></tr>
</table></div>
<div id="tblTextBoxOptions" runat="server">
<dnn:LabelControl ID="dshTextBoxOptions" runat="server" resourcekey="dshTextBoxOptions" />
<div id="trTextMode" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblControlTextMode" runat="server" ControlName="lstTextMode" resourcekey="lblControlTextMode" /></td><td><asp:DropDownList ID="lstTextMode" runat="server"><asp:ListItem Value="0">Single line</asp:ListItem><asp:ListItem Value="1">Multi line</asp:ListItem><asp:ListItem Value="2">Password</asp:ListItem></asp:DropDownList></td></tr>
</table></div>
<table>
<tr><td><dnn:LabelControl ID="lblControlWrapHard" runat="server" ControlName="chkWrapHard" resourcekey="lblControlWrapHard" /></td><td><asp:CheckBox ID="chkWrapHard" runat="server" /></td></tr>
</table>
<div id="trColumns" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblControlColumns" runat="server" ControlName="txtColumns" resourcekey="lblControlColumns" /></td><td><asp:TextBox ID="txtColumns" runat="server" Columns="5" /><asp:RangeValidator ID="rvColumns" runat="server" ControlToValidate="txtColumns" MinimumValue="1" MaximumValue="500" Type="Integer" Display="Dynamic" resourcekey="rvColumns.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblControlRows" runat="server" ControlName="txtRows" resourcekey="lblControlRows" /></td><td><asp:TextBox ID="txtRows" runat="server" Columns="5" /><asp:RangeValidator ID="rvRows" runat="server" ControlToValidate="txtRows" MinimumValue="1" MaximumValue="500" Type="Integer" Display="Dynamic" resourcekey="rvRows.ErrorMessage" /></td></tr>
</table></div>
<table>
<tr id="trTextBox" runat="server"><td><dnn:LabelControl ID="lblUseCalendar" runat="server" ControlName="chkUseCalendar" resourcekey="lblUseCalendar" /></td><td><asp:CheckBox ID="chkUseCalendar" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblControlMaxLength" runat="server" ControlName="txtMaxLength" resourcekey="lblControlMaxLength" /></td><td><asp:TextBox ID="txtMaxLength" runat="server" Columns="5" /><asp:RangeValidator ID="rvMaxLength" runat="server" ControlToValidate="txtMaxLength" MinimumValue="0" MaximumValue="100000" Type="Integer" Display="Dynamic" resourcekey="rvMaxLength.ErrorMessage" /></td></tr>
<tr><td><asp:Label runat="server" resourcekey="Placeholder" /></td><td><asp:TextBox ID="txtPlaceholder" runat="server" Columns="50" /></td></tr>
</table>
</div>
<div id="uploadSettings" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblFileUpload" runat="server" ControlName="txtMaxFileSize" resourcekey="lblFileUpload" /></td><td><asp:TextBox ID="txtMaxFileSize" runat="server" Columns="8" /><asp:RequiredFieldValidator ID="rfvMaxFileSize" runat="server" ControlToValidate="txtMaxFileSize" Display="Dynamic" resourcekey="rfvMaxFileSize.ErrorMessage" /><asp:CompareValidator ID="cpvMaxFileSize" runat="server" ControlToValidate="txtMaxFileSize" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" resourcekey="cpvMaxFileSize.ErrorMessage" /><asp:CheckBox ID="chkHideMaxSize" runat="server" resourcekey="chkHideMaxSize" /></td></tr>
<tr><td><dnn:LabelControl ID="lblAttachFile" runat="server" ControlName="chkAttachFile" resourcekey="lblAttachFile" /></td><td><asp:CheckBox ID="chkAttachFile" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblExcludeLink" runat="server" ControlName="chkExcludeLink" resourcekey="lblExcludeLink" /></td><td><asp:CheckBox ID="chkExcludeLink" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblStoreInDB" runat="server" ControlName="chkStoreInDB" resourcekey="lblStoreInDB" /></td><td><asp:CheckBox ID="chkStoreInDB" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblHideFileExtensions" runat="server" ControlName="chkHideFileExtensions" resourcekey="lblHideFileExtensions" /></td><td><asp:CheckBox ID="chkHideFileExtensions" runat="server" /></td></tr>
<tr><td></td><td><asp:Label ID="lblUploadTypeWizardMsg" runat="server" resourcekey="LabelUploadTypeWizardMsg" /></td></tr>
<tr><td><dnn:LabelControl ID="lblFileTypes" runat="server" ControlName="chkLstFileTypes" resourcekey="lblFileTypes" /></td><td><asp:CheckBoxList ID="chkLstFileTypes" runat="server" RepeatColumns="7"><asp:ListItem>pdf</asp:ListItem><asp:ListItem>doc</asp:ListItem><asp:ListItem>docx</asp:ListItem><asp:ListItem>xls</asp:ListItem><asp:ListItem>xlsx</asp:ListItem><asp:ListItem>txt</asp:ListItem><asp:ListItem>csv</asp:ListItem><asp:ListItem>rtf</asp:ListItem><asp:ListItem>jpg</asp:ListItem><asp:ListItem>jpeg</asp:ListItem><asp:ListItem>gif</asp:ListItem><asp:ListItem>png</asp:ListItem><asp:ListItem>zip</asp:ListItem></asp:CheckBoxList></td></tr>
</table></div>
<div id="trSubmitButton" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblButtonType" runat="server" ControlName="lstButtonType" resourcekey="lblButtonType" /></td><td><asp:DropDownList ID="lstButtonType" runat="server" AutoPostBack="true" OnSelectedIndexChanged="lstButtonType_SelectedIndexChanged"><asp:ListItem Value="1">Button</asp:ListItem><asp:ListItem Value="2">Link</asp:ListItem><asp:ListItem Value="3">Image</asp:ListItem></asp:DropDownList></td></tr>
</table>
<div id="trButtonImage" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblButtonImage" runat="server" ControlName="ctlImage" resourcekey="lblButtonImage" /></td><td><dnn:UrlControl ID="ctlImage" runat="server" /><asp:Label ID="lblCurrentFile" runat="server" /><asp:Image ID="imgButton" runat="server" Visible="false" /></td></tr>
</table></div>
<table>
</table></div>
<div id="autoFillOptions" runat="server">
<div id="trAutoFill" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblAutoFill" runat="server" ControlName="lstAutoFillType" resourcekey="lblAutoFill" /></td><td><asp:DropDownList ID="lstAutoFillType" runat="server" AutoPostBack="true" OnSelectedIndexChanged="lstAutoFillType_SelectedIndexChanged"><asp:ListItem Value="0">None</asp:ListItem><asp:ListItem Value="1">User profile</asp:ListItem><asp:ListItem Value="2">Session</asp:ListItem><asp:ListItem Value="3">URL</asp:ListItem><asp:ListItem Value="4">Cookie</asp:ListItem><asp:ListItem Value="5">Form query</asp:ListItem><asp:ListItem Value="6">Field query</asp:ListItem><asp:ListItem Value="7">Server variable</asp:ListItem></asp:DropDownList></td></tr>
</table></div>
<div id="trAutoFillFrom" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblAutoFillField" runat="server" ControlName="lstAutoFillFieldFrom" resourcekey="lblAutoFillField" /></td><td><asp:DropDownList ID="lstAutoFillFieldFrom" runat="server"><asp:ListItem Value="FirstName">FirstName</asp:ListItem><asp:ListItem Value="LastName">LastName</asp:ListItem><asp:ListItem Value="FullName">FullName</asp:ListItem><asp:ListItem Value="DisplayName">DisplayName</asp:ListItem><asp:ListItem Value="UserID">UserID</asp:ListItem><asp:ListItem Value="Email">Email</asp:ListItem><asp:ListItem Value="UserName">UserName</asp:ListItem><asp:ListItem Value="Cell">Cell</asp:ListItem><asp:ListItem Value="City">City</asp:ListItem><asp:ListItem Value="Country">Country</asp:ListItem><asp:ListItem Value="Fax">Fax</asp:ListItem><asp:ListItem Value="IM">IM</asp:ListItem><asp:ListItem Value="PostalCode">PostalCode</asp:ListItem><asp:ListItem Value="Region">Region</asp:ListItem><asp:ListItem Value="Street">Street</asp:ListItem><asp:ListItem Value="Telephone">Telephone</asp:ListItem><asp:ListItem Value="Unit">Unit</asp:ListItem><asp:ListItem Value="Website">Website</asp:ListItem></asp:DropDownList><asp:DropDownList ID="lstServerVariables" runat="server"><asp:ListItem Value="REMOTE_ADDR">REMOTE_ADDR</asp:ListItem><asp:ListItem Value="REMOTE_HOST">REMOTE_HOST</asp:ListItem><asp:ListItem Value="HTTP_USER_AGENT">HTTP_USER_AGENT</asp:ListItem><asp:ListItem Value="HTTP_REFERER">HTTP_REFERER</asp:ListItem><asp:ListItem Value="HTTP_HOST">HTTP_HOST</asp:ListItem><asp:ListItem Value="URL">URL</asp:ListItem><asp:ListItem Value="QUERY_STRING">QUERY_STRING</asp:ListItem><asp:ListItem Value="SERVER_NAME">SERVER_NAME</asp:ListItem><asp:ListItem Value="HTTP_ACCEPT_LANGUAGE">HTTP_ACCEPT_LANGUAGE</asp:ListItem></asp:DropDownList></td></tr>
</table></div>
<div id="trAutoFillParam" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblAutoFillFieldParam" runat="server" ControlName="txtAutoFillFieldParam" resourcekey="lblAutoFillFieldParam" /></td><td><asp:TextBox ID="txtAutoFillFieldParam" runat="server" /></td></tr>
</table></div>
</div>
<div id="dshQueryOptions" runat="server"><asp:Label runat="server" resourcekey="dshQueryOptions" /></div>
<table>
<tr id="trFillListItems" runat="server"><td colspan="2"><table>
<tr><td><dnn:LabelControl ID="lblConnection" runat="server" ControlName="txtConnection" resourcekey="lblConnection" /></td><td><asp:TextBox ID="txtConnection" runat="server" Columns="50" /></td></tr>
<tr><td><dnn:LabelControl ID="lblQuery" runat="server" ControlName="txtFieldQuery" resourcekey="lblQuery" /></td><td><asp:TextBox ID="txtFieldQuery" runat="server" TextMode="MultiLine" Rows="5" Columns="50" /><asp:LinkButton ID="cmdTestQuery" runat="server" resourcekey="cmdTestQuery" OnClick="cmdTestQuery_Click" CausesValidation="false" /></td></tr>
<tr><td><dnn:LabelControl ID="lblQueryTokens" runat="server" ControlName="lstQueryTokens" resourcekey="lblQueryTokens" /></td><td><asp:DropDownList ID="lstQueryTokens" runat="server" /><asp:LinkButton ID="cmdInsertQueryToken" runat="server" resourcekey="cmdInsertQueryToken" CausesValidation="false" /></td></tr>
</table></td></tr>
</table>
<div id="trCascadingQuery" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblCascadingQuery" runat="server" ControlName="txtCascadingFieldQuery" resourcekey="lblCascadingQuery" /></td><td><asp:TextBox ID="txtCascadingFieldQuery" runat="server" TextMode="MultiLine" Rows="5" Columns="50" /><asp:LinkButton ID="cmdTestCascadingQuery" runat="server" resourcekey="cmdTestCascadingQuery" OnClick="cmdTestCascadingQuery_Click" CausesValidation="false" /></td></tr>
</table></div>
<div id="trQueryResults" runat="server" visible="false"><asp:GridView ID="gvQueryResults" runat="server" /></div>
<div id="trListTextValuePair" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblFillListItemText" runat="server" ControlName="txtFillListItemText" resourcekey="lblFillListItemText" /></td><td><asp:TextBox ID="txtFillListItemText" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblFillListItemValue" runat="server" ControlName="txtFillListItemValue" resourcekey="lblFillListItemValue" /></td><td><asp:TextBox ID="txtFillListItemValue" runat="server" /></td></tr>
</table></div>
<div id="tblSendByOptions" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblSendValueBy" runat="server" ControlName="lstSendValueBy" resourcekey="lblSendValueBy" /></td><td><asp:DropDownList ID="lstSendValueBy" runat="server"><asp:ListItem Value="0">None</asp:ListItem><asp:ListItem Value="1">Session</asp:ListItem><asp:ListItem Value="2">URL</asp:ListItem><asp:ListItem Value="3">Cookie</asp:ListItem><asp:ListItem Value="4">Post</asp:ListItem><asp:ListItem Value="5">Post and session</asp:ListItem><asp:ListItem Value="6">Post and cookie</asp:ListItem></asp:DropDownList></td></tr>
<tr><td><dnn:LabelControl ID="lblSendValueName" runat="server" ControlName="txtSendValueByName" resourcekey="lblSendValueName" /></td><td><asp:TextBox ID="txtSendValueByName" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="lblCookieExpires" runat="server" ControlName="txtCookieExpires" resourcekey="lblCookieExpires" /></td><td><asp:TextBox ID="txtCookieExpires" runat="server" Columns="5" /><asp:CompareValidator ID="cpCookieExpires" runat="server" ControlToValidate="txtCookieExpires" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" resourcekey="cpCookieExpires.ErrorMessage" /><asp:RangeValidator ID="rvCookieExpires" runat="server" ControlToValidate="txtCookieExpires" MinimumValue="0" MaximumValue="3650" Type="Integer" Display="Dynamic" resourcekey="rvCookieExpires.ErrorMessage" /></td></tr>
</table></div>
<div id="trListOptions" runat="server">
<div id="trRepeatDirection" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblControlRepeatDirection" runat="server" ControlName="lstRepeatDirection" resourcekey="lblControlRepeatDirection" /></td><td><asp:DropDownList ID="lstRepeatDirection" runat="server"><asp:ListItem Value="0">Horizontal</asp:ListItem><asp:ListItem Value="1">Vertical</asp:ListItem></asp:DropDownList></td></tr>
</table></div>
<div id="trRepeatColumns" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblControlRepeatColumns" runat="server" ControlName="lstRepeatColumns" resourcekey="lblControlRepeatColumns" /></td><td><asp:DropDownList ID="lstRepeatColumns" runat="server"><asp:ListItem Value="0">0</asp:ListItem><asp:ListItem Value="1">1</asp:ListItem><asp:ListItem Value="2">2</asp:ListItem><asp:ListItem Value="3">3</asp:ListItem><asp:ListItem Value="4">4</asp:ListItem><asp:ListItem Value="5">5</asp:ListItem><asp:ListItem Value="6">6</asp:ListItem><asp:ListItem Value="7">7</asp:ListItem><asp:ListItem Value="8">8</asp:ListItem><asp:ListItem Value="9">9</asp:ListItem><asp:ListItem Value="10">10</asp:ListItem></asp:DropDownList></td></tr>
</table></div>
<div id="trAutoFillStates" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblControlFillStates" runat="server" ControlName="lstCountries" resourcekey="lblControlFillStates" /></td><td><asp:Label ID="lblStatesFrom" runat="server" resourcekey="lblStatesFrom" /><asp:DropDownList ID="lstCountries" runat="server" /><asp:LinkButton ID="cmdFillStates" runat="server" resourcekey="cmdFillStates" OnClick="cmdFillStates_Click" /></td></tr>
</table></div>
<div id="trAutoFillCountries" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblControlFillCountries" runat="server" resourcekey="lblControlFillCountries" /></td><td><asp:LinkButton ID="cmdFillCountries" runat="server" resourcekey="cmdFillCountries" OnClick="cmdFillCountries_Click" /></td></tr>
</table></div>
<div id="trAutoFillDisplayValue" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblAutoFillDisplayValue" runat="server" ControlName="lstAutoFillDisplayValue" resourcekey="lblAutoFillDisplayValue" /></td><td><asp:DropDownList ID="lstAutoFillDisplayValue" runat="server"><asp:ListItem Value="0">Text</asp:ListItem><asp:ListItem Value="1">Value</asp:ListItem></asp:DropDownList></td></tr>
</table></div>
<div id="trListItemToSave" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblListItemSaveType" runat="server" ControlName="lstListItemToSave" resourcekey="lblListItemSaveType" /></td><td><asp:DropDownList ID="lstListItemToSave" runat="server"><asp:ListItem Value="0">Text</asp:ListItem><asp:ListItem Value="1">Value</asp:ListItem></asp:DropDownList></td></tr>
</table></div>
</div>
<div id="trCascadingDropdown" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblCascadingList" runat="server" ControlName="chkCascadingList" resourcekey="lblCascadingList" /></td><td><asp:CheckBox ID="chkCascadingList" runat="server" AutoPostBack="true" OnCheckedChanged="chkCascadingList_CheckedChanged" /><asp:Label ID="lblCascadingParentMsg" runat="server" resourcekey="lblCascadingParentMsg" /></td></tr>
</table></div>
<div id="trCascadingDropdown2" runat="server"><table>
<tr><td><dnn:LabelControl ID="lblCascadeParent" runat="server" ControlName="lstCascadeParent" resourcekey="lblCascadeParent" /></td><td><asp:DropDownList ID="lstCascadeParent" runat="server" AutoPostBack="true" OnSelectedIndexChanged="lstCascadeParent_SelectedIndexChanged" DataTextField="Text" DataValueField="Value" /><asp:RequiredFieldValidator ID="rfvCascadeParent" runat="server" ControlToValidate="lstCascadeParent" Display="Dynamic" InitialValue="0" Enabled="false" resourcekey="rfvCascadeParent.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblPromptText" runat="server" ControlName="txtPromptText" resourcekey="lblPromptText" /></td><td><asp:TextBox ID="txtPromptText" runat="server" /><asp:RequiredFieldValidator ID="rfvPromptText" runat="server" ControlToValidate="txtPromptText" Display="Dynamic" Enabled="false" resourcekey="rfvPromptText.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblNotFoundText" runat="server" ControlName="txtNotFoundText" resourcekey="lblNotFoundText" /></td><td><asp:TextBox ID="txtNotFoundText" runat="server" /><asp:RequiredFieldValidator ID="rfvNotFoundText" runat="server" ControlToValidate="txtNotFoundText" Display="Dynamic" Enabled="false" resourcekey="rfvNotFoundText.ErrorMessage" /></td></tr>
<tr><td><dnn:LabelControl ID="lblSelectText" runat="server" ControlName="txtSelectText" resourcekey="lblSelectText" /></td><td><asp:TextBox ID="txtSelectText" runat="server" /><asp:RequiredFieldValidator ID="rfvSelectText" runat="server" ControlToValidate="txtSelectText" Display="Dynamic" Enabled="false" resourcekey="rfvSelectText.ErrorMessage" /></td></tr>
</table></div>
<div id="trListItems" runat="server">
<asp:DataGrid ID="dgListItems" runat="server" AutoGenerateColumns="false" ShowFooter="true" OnItemCommand="dgListItems_ItemCommand" OnItemDataBound="dgListItems_ItemDataBound" OnPageIndexChanged="dgListItems_PageIndexChanged">
<Columns>
<asp:TemplateColumn HeaderText="Category" Visible="false">
<ItemTemplate><%# Eval("Category") %></ItemTemplate>
<EditItemTemplate>
<asp:DropDownList ID="lstCategory" runat="server" DataTextField="Text" DataValueField="Value" /></EditItemTemplate>
<FooterTemplate>
<asp:DropDownList ID="lstNewCategory" runat="server" DataTextField="Text" DataValueField="Value" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Text">
<ItemTemplate><%# Eval("Text") %></ItemTemplate>
<EditItemTemplate>
<asp:TextBox ID="txtItemText" runat="server" Text='<%# Eval("Text") %>' /></EditItemTemplate>
<FooterTemplate>
<asp:TextBox ID="txtNewItemText" runat="server" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Value">
<ItemTemplate><%# Eval("Value") %></ItemTemplate>
<EditItemTemplate>
<asp:TextBox ID="txtItemValue" runat="server" Text='<%# Eval("Value") %>' /></EditItemTemplate>
<FooterTemplate>
<asp:TextBox ID="txtNewItemValue" runat="server" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Default">
<ItemTemplate><asp:CheckBox ID="chkIsDefault" runat="server" Enabled="false" Checked='<%# Eval("Selected") %>' /></ItemTemplate>
<EditItemTemplate>
<asp:CheckBox ID="chkItemIsDefault" runat="server" Checked='<%# Eval("Selected") %>' /></EditItemTemplate>
<FooterTemplate>
<asp:CheckBox ID="chkNewIsDefault" runat="server" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><asp:LinkButton runat="server" CommandName="Edit" resourcekey="cmdEditItem" /> <asp:LinkButton ID="cmdDeleteListItem" runat="server" CommandName="Delete" resourcekey="cmdDeleteItem" /> <asp:LinkButton runat="server" CommandName="up" resourcekey="cmdUp" /> <asp:LinkButton runat="server" CommandName="down" resourcekey="cmdDown" /></ItemTemplate>
<EditItemTemplate><asp:LinkButton runat="server" CommandName="Update" resourcekey="cmdUpdateItem" /> <asp:LinkButton runat="server" CommandName="Cancel" CausesValidation="false" resourcekey="cmdCancelItem" /></EditItemTemplate>
<FooterTemplate><asp:LinkButton runat="server" CommandName="Insert" resourcekey="cmdAddItem" /> <asp:LinkButton ID="cmdDeleteAllListItems" runat="server" CommandName="DeleteAll" resourcekey="cmdDeleteAllItems" /></FooterTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</div>
<div id="trValidators" runat="server">
<h4><asp:Label ID="lblControlValidatorsHeader" runat="server" resourcekey="lblControlValidatorsHeader" /></h4>
<p><asp:Label ID="lblRegExpMsg" runat="server" resourcekey="lblRegExpMsg" /></p>
<asp:DataGrid ID="dgValidators" runat="server" AutoGenerateColumns="false" ShowFooter="true" OnItemCommand="dgValidators_ItemCommand" OnItemDataBound="dgValidators_ItemDataBound" OnItemCreated="dgValidators_ItemCreated">
<Columns>
<asp:TemplateColumn HeaderText="Validator">
<ItemTemplate><asp:Label ID="ValTypeValue" runat="server" Text='<%# Eval("Type") %>' /></ItemTemplate>
<EditItemTemplate><asp:Label ID="EditValTypeValue" runat="server" Text='<%# Eval("Type") %>' /></EditItemTemplate>
<FooterTemplate><asp:DropDownList ID="lstValidatorType" runat="server"><asp:ListItem Value="6">Required field</asp:ListItem><asp:ListItem Value="7">Regular expression</asp:ListItem><asp:ListItem Value="9">Compare</asp:ListItem></asp:DropDownList> <asp:LinkButton runat="server" CommandName="Insert" resourcekey="cmdAddValidator" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Settings">
<ItemTemplate><%# Eval("ErrorMessage") %><div><asp:Label ID="InitVal" runat="server" Visible="false" resourcekey="InitVal" /> <asp:Label ID="InitValValue" runat="server" Visible="false" Text='<%# Eval("InitialValue") %>' /></div><div><asp:Label ID="MinChecked" runat="server" Visible="false" resourcekey="MinChecked" /> <asp:Label ID="MinCheckedValue" runat="server" Visible="false" Text='<%# Eval("MinChecked") %>' /></div><div><asp:Label ID="MaxChecked" runat="server" Visible="false" resourcekey="MaxChecked" /> <asp:Label ID="MaxCheckedValue" runat="server" Visible="false" Text='<%# Eval("MaxChecked") %>' /></div><div><asp:Label ID="Regex" runat="server" Visible="false" resourcekey="Regex" /> <asp:Label ID="RegexValue" runat="server" Visible="false" Text='<%# Eval("ValidationExpression") %>' /></div><div><asp:Label ID="LblControlToCompare" runat="server" Visible="false" resourcekey="ControlToCompare" /> <asp:Label ID="LblControlToCompareValue" runat="server" Visible="false" Text='<%# Eval("ControlToCompare") %>' /></div><div><asp:Label ID="Operator" runat="server" Visible="false" resourcekey="Operator" /> <asp:Label ID="OperatorValue" runat="server" Visible="false" Text='<%# Eval("Operator") %>' /></div><div><asp:Label ID="ValDataType" runat="server" Visible="false" resourcekey="ValDataType" /> <asp:Label ID="ValDataTypeValue" runat="server" Visible="false" Text='<%# Eval("ValDataType") %>' /></div><div><asp:Label ID="ValueToCompare" runat="server" Visible="false" resourcekey="ValueToCompare" /> <asp:Label ID="ValueToCompareValue" runat="server" Visible="false" Text='<%# Eval("ValueToCompare") %>' /></div></ItemTemplate>
<EditItemTemplate><div><asp:Label runat="server" resourcekey="ErrMsg" /> <asp:TextBox ID="EditValErrMsgValue" runat="server" Text='<%# Eval("ErrorMessage") %>' /></div><div><asp:CheckBox ID="EditSetFocusOnError" runat="server" resourcekey="SetFocusOnError" /></div><div><asp:Label ID="EditInitVal" runat="server" Visible="false" resourcekey="InitVal" /> <asp:TextBox ID="EditInitValValue" runat="server" Visible="false" Text='<%# Eval("InitialValue") %>' /></div><div><asp:Label ID="EditMinChecked" runat="server" Visible="false" resourcekey="MinChecked" /> <asp:TextBox ID="EditMinCheckedValue" runat="server" Visible="false" Text='<%# Eval("MinChecked") %>' /><asp:RangeValidator ID="EditrvMinChecked" runat="server" ControlToValidate="EditMinCheckedValue" Type="Integer" MinimumValue="0" MaximumValue="0" Enabled="false" Display="Dynamic" /></div><div><asp:Label ID="EditMaxChecked" runat="server" Visible="false" resourcekey="MaxChecked" /> <asp:TextBox ID="EditMaxCheckedValue" runat="server" Visible="false" Text='<%# Eval("MaxChecked") %>' /><asp:RangeValidator ID="EditrvMaxChecked" runat="server" ControlToValidate="EditMaxCheckedValue" Type="Integer" MinimumValue="0" MaximumValue="0" Enabled="false" Display="Dynamic" /></div><div><asp:Label ID="EditRegex" runat="server" Visible="false" resourcekey="Regex" /> <asp:DropDownList ID="EditLstRegEx" runat="server" Visible="false"><asp:ListItem Value="0">Custom</asp:ListItem><asp:ListItem Value="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*">Email address</asp:ListItem><asp:ListItem Value="https?://\S+">Web address</asp:ListItem><asp:ListItem Value="\d+">Digits</asp:ListItem><asp:ListItem Value="[A-Za-z]+">Letters</asp:ListItem></asp:DropDownList> <asp:TextBox ID="EditRegexValue" runat="server" Visible="false" Text='<%# Eval("ValidationExpression") %>' /></div><div><asp:Label ID="EditLblControlToCompare" runat="server" Visible="false" resourcekey="ControlToCompare" /> <asp:Label ID="EditLblControlToCompareValue" runat="server" Visible="false" Text='<%# Eval("ControlToCompare") %>' /> <asp:DropDownList ID="EditLstControlToCompare" runat="server" Visible="false" /></div><div><asp:Label ID="EditOperator" runat="server" Visible="false" resourcekey="Operator" /> <asp:DropDownList ID="EditOperatorValue" runat="server" Visible="false"><asp:ListItem Value="0">Equal</asp:ListItem><asp:ListItem Value="1">Not equal</asp:ListItem><asp:ListItem Value="2">Greater than</asp:ListItem><asp:ListItem Value="3">Greater than or equal</asp:ListItem><asp:ListItem Value="4">Less than</asp:ListItem><asp:ListItem Value="5">Less than or equal</asp:ListItem><asp:ListItem Value="6">Data type check</asp:ListItem></asp:DropDownList></div><div><asp:Label ID="EditValDataType" runat="server" Visible="false" resourcekey="ValDataType" /> <asp:DropDownList ID="EditValDataTypeValue" runat="server" Visible="false"><asp:ListItem Value="0">String</asp:ListItem><asp:ListItem Value="1">Integer</asp:ListItem><asp:ListItem Value="2">Double</asp:ListItem><asp:ListItem Value="3">Date</asp:ListItem><asp:ListItem Value="4">Currency</asp:ListItem></asp:DropDownList></div><div><asp:Label ID="EditValueToCompare" runat="server" Visible="false" resourcekey="ValueToCompare" /> <asp:TextBox ID="EditValueToCompareValue" runat="server" Visible="false" Text='<%# Eval("ValueToCompare") %>' /></div></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="CSS class">
<ItemTemplate><%# Eval("CssClass") %></ItemTemplate>
<EditItemTemplate><asp:TextBox ID="EditClassValErrValue" runat="server" Text='<%# Eval("CssClass") %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><asp:LinkButton runat="server" CommandName="Edit" resourcekey="cmdEditItem" /> <asp:LinkButton ID="cmdDeleteVal" runat="server" CommandName="Delete" resourcekey="cmdDeleteItem" /></ItemTemplate>
<EditItemTemplate><asp:LinkButton runat="server" CommandName="Update" resourcekey="cmdUpdateItem" /> <asp:LinkButton runat="server" CommandName="Cancel" CausesValidation="false" resourcekey="cmdCancelItem" /></EditItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</div>
<p><asp:LinkButton ID="cmdControlUpdate" runat="server" resourcekey="cmdControlUpdate" OnClick="cmdControlUpdate_Click" /> <asp:LinkButton ID="cmdCancel" runat="server" resourcekey="cmdCancel" OnClick="cmdCancel_Click" CausesValidation="false" /></p>
</asp:Panel>
