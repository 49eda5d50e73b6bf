/*
 * Backs a DotNetNuke settings screen that loads one form's options into web controls, lets an
 * editor change them, and writes them back. Page_Load resolves the hosting module control and
 * builds a FormController for this module, then on the first request calls BindData, which fills
 * the option controls from the FormInfo record and from Utility.GetFormSettings. The save button's
 * handler validates the page, copies the email, captcha and data fields into FormInfo and stores
 * it through FormController.Update, writes the remaining choices as module settings one key at a
 * time, optionally saves an uploaded XSLT file, then clears a cache entry and rebinds. The
 * Set*Controls helpers and the small change handlers show, hide, enable or disable dependent
 * controls and validators from the current list or checkbox values, and BindData must fill the
 * dynamic field lists before calling them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.IO;
using DotNetNuke;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.FileSystem;
using System.Web.UI.WebControls;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{
    /// <summary>
    /// Options editor for a single form module, shown inside another module control that supplies
    /// the ModuleId used for permission checks and the target for status messages.
    /// </summary>
    public class FormMasterOptions : DotNetNuke.Entities.Modules.PortalModuleBase
    {
        #region Controls
        /// <summary>
        /// ASP.NET fills each protected field here with the server control of the same ID declared
        /// in the markup, so a field whose ID has no matching control stays null.
        /// </summary>
        protected System.Web.UI.WebControls.LinkButton cmdUpdateOptions;
        protected System.Web.UI.WebControls.CheckBox chkUseCustomXslt;
        protected System.Web.UI.WebControls.TextBox txtTableWidth;
        protected System.Web.UI.WebControls.CheckBox chkSendHTMLEmail;
        /// <summary>
        /// File input read only by the save handler, and only while chkUseCustomXslt is ticked; its
        /// posted file is written under this module's xslt folder.
        /// </summary>
        protected System.Web.UI.HtmlControls.HtmlInputFile fileXslt;
        protected System.Web.UI.WebControls.RegularExpressionValidator revXslt;
        protected System.Web.UI.WebControls.Label lblFormOptions;
        protected DotNetNuke.UI.UserControls.LabelControl lblTableWidth;
        protected System.Web.UI.WebControls.Label lblCustomXslt;
        protected System.Web.UI.WebControls.Label Label1;
        protected System.Web.UI.WebControls.DropDownList lstTemplateType;
        protected System.Web.UI.WebControls.CheckBox chkAuthDownloads;
        protected System.Web.UI.WebControls.CheckBox chkHidePostedBy;
        protected System.Web.UI.WebControls.CheckBox chkAllowAnonUpload;
        protected System.Web.UI.WebControls.DropDownList lstTextTemplate;
        protected DotNetNuke.UI.UserControls.LabelControl plURL;
        protected DotNetNuke.UI.UserControls.UrlControl ctlRedirectURL;
        protected System.Web.UI.WebControls.TextBox txtTableClass;
        protected System.Web.UI.WebControls.CheckBox chkInSurveyMode;
        protected System.Web.UI.WebControls.DropDownList lstTableAlignment;
        protected System.Web.UI.WebControls.DropDownList lstFormTableAllignment;
        protected System.Web.UI.WebControls.CheckBox chkSendAutoResponse;
        protected System.Web.UI.WebControls.CheckBox chkSendAutoResponder;
        protected System.Web.UI.WebControls.DropDownList lstAutoRespToField;
        protected System.Web.UI.WebControls.TextBox txtAutoRespSubject;
        protected System.Web.UI.WebControls.RequiredFieldValidator rfvAutoRespSubject;
        protected System.Web.UI.WebControls.CheckBox chkUseFieldForSubject;
        protected System.Web.UI.WebControls.DropDownList lstSubjectFieldValue;
        protected System.Web.UI.WebControls.DropDownList lstSubjectFieldValue2;
        protected System.Web.UI.WebControls.TextBox txtAutoRespFromEmail;
        protected System.Web.UI.WebControls.RegularExpressionValidator revAutoRespFromEmail;
        protected System.Web.UI.WebControls.RequiredFieldValidator rfvAutoRespFromEmail;
        protected System.Web.UI.WebControls.TextBox txtSilentPostUrl;
        protected DotNetNuke.UI.UserControls.UrlControl ctlARAttachment;
        protected System.Web.UI.WebControls.TextBox txtRequiredFieldSymbol;
        protected DotNetNuke.UI.UserControls.SectionHeadControl dshValidationSummaryOptions;
        protected System.Web.UI.WebControls.CheckBox chkEnableClientScript;
        protected System.Web.UI.WebControls.CheckBox chkUseValidationSummary;
        protected System.Web.UI.WebControls.TextBox txtValidationSummaryHeading;
        protected System.Web.UI.WebControls.TextBox txtValidationSummaryCssClass;
        protected System.Web.UI.WebControls.CheckBox chkShowValidationSummaryMessageBox;
        protected System.Web.UI.WebControls.CheckBox chkShowValidationSummary;
        protected System.Web.UI.WebControls.DropDownList lstValidationSummaryMode;
        protected System.Web.UI.WebControls.DropDownList lstValidationSummaryInsertAtRow;
        protected System.Web.UI.WebControls.DropDownList lstValidationSummaryHorzAlign;
        protected System.Web.UI.WebControls.CheckBox chkSupressFieldValidationMessages;
        protected System.Web.UI.WebControls.TextBox txtSuppressedFieldCharacter;
        protected System.Web.UI.WebControls.TextBox txtFormTableWidth;
        protected System.Web.UI.WebControls.TextBox txtFormTableHeight;
        protected System.Web.UI.WebControls.CheckBox chkSendMultipart;
        protected DotNetNuke.UI.UserControls.UrlControl ctlWizardStartNextImage;
        protected DotNetNuke.UI.UserControls.UrlControl ctlWizardNextImage;
        protected DotNetNuke.UI.UserControls.UrlControl ctlWizardPrevImage;
        protected DotNetNuke.UI.UserControls.UrlControl ctlWizardFinishNextImage;
        protected System.Web.UI.UserControl lblFormName;
        protected System.Web.UI.WebControls.TextBox txtFormName;
        protected System.Web.UI.WebControls.RequiredFieldValidator rfvFormName;
        protected System.Web.UI.UserControl lblOuterTableClass;
        protected System.Web.UI.WebControls.TextBox txtOuterTableClass;
        protected System.Web.UI.WebControls.RegularExpressionValidator revTableWidth;
        protected System.Web.UI.UserControl lblTableClass;
        protected System.Web.UI.UserControl lblFormTableWidth;
        protected System.Web.UI.WebControls.RegularExpressionValidator revFormTableWidth;
        protected System.Web.UI.UserControl lblFormTableHeight;
        protected System.Web.UI.WebControls.RegularExpressionValidator revFormTableHeight;
        protected System.Web.UI.UserControl lblTableAlignment;
        protected System.Web.UI.UserControl lblFormTableAllignment;
        protected System.Web.UI.UserControl lblUseDefaultFieldFormatting;
        protected System.Web.UI.WebControls.CheckBox chkUseDefaultFieldFormatting;
        protected System.Web.UI.UserControl lblInSurveyMode;
        protected System.Web.UI.UserControl lblAnonUpload;
        protected System.Web.UI.UserControl lblAuthDownloads;
        protected System.Web.UI.UserControl lblSaveData;
        protected System.Web.UI.WebControls.CheckBox chkSaveData;
        protected System.Web.UI.UserControl lblUseCaptcha;
        protected System.Web.UI.WebControls.CheckBox chkUseCaptcha;
        protected System.Web.UI.UserControl lblCaptchaTypeList;
        protected System.Web.UI.WebControls.DropDownList lstCaptchaTypeList;
        protected System.Web.UI.UserControl lblCaptchaCharaters;
        protected System.Web.UI.WebControls.TextBox txtCaptchaCharacters;
        protected System.Web.UI.UserControl lblSiteKey;
        protected System.Web.UI.WebControls.TextBox txtSiteKey;
        protected System.Web.UI.UserControl lblSecretKey;
        protected System.Web.UI.WebControls.TextBox txtSecretKey;
        protected System.Web.UI.UserControl lblHidePostedBy;
        protected System.Web.UI.UserControl lblSilentPostUrl;
        protected System.Web.UI.WebControls.RegularExpressionValidator revSilentPostUrl;
        protected System.Web.UI.UserControl lblSupressReqFldText;
        protected System.Web.UI.WebControls.CheckBox chkSuppressReqFldText;
        protected System.Web.UI.UserControl lblRequiredFieldSymbol;
        protected System.Web.UI.UserControl lblEnableClientScript;
        protected System.Web.UI.UserControl lblUseFormErrorFormatting;
        protected System.Web.UI.WebControls.CheckBox chkUseFormErrorFormatting;
        protected System.Web.UI.UserControl lblUseValidationSummary;
        protected System.Web.UI.UserControl lblValHeader;
        protected System.Web.UI.UserControl lblValSumryCssClass;
        protected System.Web.UI.UserControl lblShowValidationSummary;
        protected System.Web.UI.UserControl lblShowValidationSummaryMessageBox;
        protected System.Web.UI.UserControl lblSupressFieldValidationMessages;
        protected System.Web.UI.UserControl lblSuppressedFieldCharacter;
        protected System.Web.UI.UserControl lblDisplayMode;
        /// <summary>
        /// Row around the insert-at-row selector; BindData hides it when the stored settings use a
        /// responsive layout, and nothing in this class makes it visible again.
        /// </summary>
        protected System.Web.UI.HtmlControls.HtmlGenericControl trValSmryInsterAtRow;
        protected System.Web.UI.UserControl lblValidationSummaryInsertAtRow;
        protected System.Web.UI.UserControl lblValidationSummaryHorzAlign;
        protected System.Web.UI.UserControl lblButtonType;
        protected System.Web.UI.WebControls.DropDownList lstWizardButtonType;
        protected System.Web.UI.UserControl lblWizardShowSteps;
        protected System.Web.UI.WebControls.CheckBox chkWizardShowSteps;
        protected System.Web.UI.UserControl lblWizardStartText;
        protected System.Web.UI.WebControls.TextBox txtWizardStartText;
        protected System.Web.UI.UserControl lblWizardNextText;
        protected System.Web.UI.WebControls.TextBox txtWizardNextText;
        protected System.Web.UI.UserControl lblWizardPrevText;
        protected System.Web.UI.WebControls.TextBox txtWizardPrevText;
        protected System.Web.UI.UserControl lblWizardFinishText;
        protected System.Web.UI.WebControls.TextBox txtWizardFinishText;
        protected System.Web.UI.UserControl lblWizardStepText;
        protected System.Web.UI.WebControls.TextBox txtWizardStepText;
        protected System.Web.UI.UserControl lblWizardStepClass;
        protected System.Web.UI.WebControls.TextBox txtWizardStepClass;
        protected System.Web.UI.UserControl lblWizardStepsAlign;
        protected System.Web.UI.WebControls.DropDownList lstWizardStepsAlign;
        protected System.Web.UI.UserControl lblWizardLegendClass;
        protected System.Web.UI.WebControls.TextBox txtWizardLegendClass;
        protected System.Web.UI.UserControl lblWizardLegendAlign;
        protected System.Web.UI.WebControls.DropDownList lstWizardLegendAlign;
        protected System.Web.UI.UserControl lblWizardStepTitleClass;
        protected System.Web.UI.WebControls.TextBox txtWizardStepTitleClass;
        protected System.Web.UI.UserControl lblWizardTitleAlign;
        protected System.Web.UI.WebControls.DropDownList lstWizardTitleAlign;
        protected System.Web.UI.UserControl lblWizardButtonClass;
        protected System.Web.UI.WebControls.TextBox txtWizardButtonClass;
        /// <summary>
        /// Row holding the four wizard image pickers; its visibility follows the wizard button
        /// type, set both in BindData and in lstWizardButtonType_SelectedIndexChanged.
        /// </summary>
        protected System.Web.UI.HtmlControls.HtmlGenericControl trButtonImage;
        protected System.Web.UI.UserControl lblButtonImage;
        protected System.Web.UI.UserControl lblStartNextImage;
        protected System.Web.UI.WebControls.Label lblWizardStartNextImage;
        protected System.Web.UI.WebControls.Image imgWizardStartNextImage;
        protected System.Web.UI.UserControl lblNextImage;
        protected System.Web.UI.WebControls.Label lblCurrentNextFile;
        protected System.Web.UI.WebControls.Image imgNextButton;
        protected System.Web.UI.UserControl lblPrevImage;
        protected System.Web.UI.WebControls.Label lblCurrentPrevFile;
        protected System.Web.UI.WebControls.Image imgPrevButton;
        protected System.Web.UI.UserControl lblFinishNextImage;
        protected System.Web.UI.WebControls.Label lblWizardFinishNextImage;
        protected System.Web.UI.WebControls.Image imgWizardFinishNextImage;
        protected System.Web.UI.UserControl lblResponsiveLayout;
        protected System.Web.UI.WebControls.CheckBox chkResponsiveLayout;
        protected System.Web.UI.UserControl lblHardRowBreaks;
        protected System.Web.UI.WebControls.CheckBox chkHardRowBreaks;
        protected System.Web.UI.UserControl lblGroupWidth;
        protected System.Web.UI.WebControls.TextBox txtGroupWidth;
        protected System.Web.UI.WebControls.RequiredFieldValidator rfvGroupWidth;
        protected System.Web.UI.WebControls.RegularExpressionValidator revGroupWidth;
        protected System.Web.UI.UserControl lblFormLabelWidth;
        protected System.Web.UI.WebControls.TextBox txtLabelWidth;
        protected System.Web.UI.WebControls.RequiredFieldValidator rfvLabelWidth;
        protected System.Web.UI.WebControls.RegularExpressionValidator revFormLabelWidth;
        protected System.Web.UI.UserControl lblLabelAlign;
        protected System.Web.UI.WebControls.DropDownList lstLabelAlign;
        protected System.Web.UI.UserControl lblCellHeight;
        protected System.Web.UI.WebControls.TextBox txtCellHeight;
        protected System.Web.UI.WebControls.RegularExpressionValidator revCellHeight;
        protected System.Web.UI.UserControl lblSendToAction;
        protected System.Web.UI.WebControls.DropDownList lstEmailSendAction;
        protected System.Web.UI.UserControl lblToEmailText;
        protected System.Web.UI.UserControl lblToEmailList;
        protected System.Web.UI.WebControls.TextBox txtEmailSendTo;
        protected System.Web.UI.WebControls.DropDownList lstEmailSendToControl;
        protected System.Web.UI.WebControls.RequiredFieldValidator rfvEmailSendTo;
        protected System.Web.UI.WebControls.RegularExpressionValidator revEmailSendTo;
        protected System.Web.UI.UserControl lblSendFromAction;
        protected System.Web.UI.WebControls.DropDownList lstEmailFromAction;
        protected System.Web.UI.UserControl lstFromEmailText;
        protected System.Web.UI.UserControl lstFromEmailList;
        protected System.Web.UI.WebControls.TextBox txtFrom;
        protected System.Web.UI.WebControls.DropDownList lstEmailSendFromControl;
        protected System.Web.UI.WebControls.RequiredFieldValidator rfvFrom;
        protected System.Web.UI.WebControls.RegularExpressionValidator revFrom;
        protected System.Web.UI.UserControl lblReplyTo;
        protected System.Web.UI.WebControls.DropDownList lstReplyToAction;
        protected System.Web.UI.UserControl lblReplyToEmailText;
        protected System.Web.UI.UserControl lblReplyToEmailList;
        protected System.Web.UI.WebControls.TextBox txtReplyTo;
        protected System.Web.UI.WebControls.DropDownList lstEmailReplyToControl;
        protected System.Web.UI.WebControls.RequiredFieldValidator rfvReplyTo;
        protected System.Web.UI.WebControls.RegularExpressionValidator revReplyTo;
        protected System.Web.UI.UserControl lblShowCCMe;
        protected System.Web.UI.WebControls.CheckBox chkShowCCMe;
        protected System.Web.UI.UserControl lblCCMeEmail;
        protected System.Web.UI.WebControls.DropDownList lstCCMeEmail;
        protected System.Web.UI.UserControl lblBCC;
        protected System.Web.UI.WebControls.TextBox txtBCC;
        protected System.Web.UI.WebControls.RegularExpressionValidator revBCC;
        protected System.Web.UI.UserControl lblDataDirectLink;
        protected System.Web.UI.WebControls.CheckBox chkDataDirectLink;
        protected System.Web.UI.UserControl lblUseFieldForSubject;
        protected System.Web.UI.UserControl lblSubjectFieldValue;
        protected System.Web.UI.UserControl plSubjectFieldValue2;
        protected System.Web.UI.UserControl lblAppendToSubject;
        protected System.Web.UI.WebControls.CheckBox chkAppendToSubject;
        protected System.Web.UI.UserControl lblSendAutoReponse;
        protected System.Web.UI.UserControl lblAutoRespToField;
        protected System.Web.UI.UserControl lblAutoRespFromEmail;
        protected System.Web.UI.UserControl lblAutoRespSubject;
        protected System.Web.UI.UserControl lblARAttachment;
        protected System.Web.UI.UserControl lblTemplateType;
        protected System.Web.UI.UserControl lblEncoding;
        protected System.Web.UI.WebControls.DropDownList lstEncoding;
        protected System.Web.UI.UserControl lblTextTemplate;
        protected System.Web.UI.UserControl lblSendHTMLEmail;
        protected System.Web.UI.UserControl lblSendMultipart;
        protected System.Web.UI.UserControl lblExcludeFieldsHiddenByFieldRulesInEmails;
        protected System.Web.UI.WebControls.CheckBox chkExcludeFieldsHiddenByFieldRulesInEmails;
        protected System.Web.UI.UserControl lblUseCustomXslt;
        protected System.Web.UI.UserControl lblUloadXslt;
        protected System.Web.UI.UserControl lblAccessRoles;
        /// <summary>
        /// One checkbox per portal role; the ticked items' display texts are joined with commas and
        /// stored as WsAccessRoles, and BindData ticks them again by matching that text.
        /// </summary>
        protected System.Web.UI.WebControls.CheckBoxList cblAccessRoles;
        protected System.Web.UI.UserControl lblWsUrl;
        /// <summary>
        /// Shows an address built from the portal alias and the FormData.asmx path; BindData fills
        /// it, and the save handler never reads it back.
        /// </summary>
        protected System.Web.UI.WebControls.TextBox txtWsUrl;
        #endregion

        #region Fields
        /// <summary>
        /// Backing field for LoaderCtl; null until Page_Load assigns the grandparent control or the
        /// getter falls back to this control.
        /// </summary>
        private PortalModuleBase _loaderCtl;
        /// <summary>
        /// Localized success text, loaded on every Page_Load so it is ready for the message shown
        /// after a save.
        /// </summary>
        private String strOperationSuccess;
        /// <summary>
        /// Controller for this module's form, built on each request in Page_Load; BindData and the
        /// save handler both go through it, so neither may run before Page_Load has set it.
        /// </summary>
        private VelsaLia.FormMaster.Business.FormController _objFormCtl = null;
        /// <summary>
        /// Module record for the hosting control's ModuleId, used only by the edit-permission check
        /// in BindData.
        /// </summary>
        private DotNetNuke.Entities.Modules.ModuleInfo modInfo = null;
        /// <summary>
        /// Form record taken from _objFormCtl.FormInfo in Page_Load; the save handler edits it and
        /// passes it to Update, and the Set*Controls helpers read its stored field names to
        /// preselect list items.
        /// </summary>
        private Business.FormInfo _objFormInfo;
        #endregion

        #region  Properties

        /// <summary>
        /// Control on whose behalf module messages are shown. The getter falls back to this control
        /// whenever nothing has been set, so it does not return null; Page_Load replaces it with
        /// the grandparent on every request.
        /// </summary>
        public PortalModuleBase LoaderCtl
        {
            get
            {
                if (_loaderCtl == null)
                {
                    _loaderCtl = this;
                }
                return _loaderCtl;
            }
            set
            {
                _loaderCtl = value;
            }
        }

        #endregion

        #region Event Handlers

        private void Page_Init(object sender, EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
        }

        /// <summary>
        /// Page_Load runs on every load and post back
        /// </summary>
        private void Page_Load(System.Object sender, System.EventArgs e)
        {
            // Runs on every request, postbacks included, because the save handler and change
            // handlers rely on the controller, form record and module record built here. If the
            // grandparent is not a PortalModuleBase the cast throws, and that failure, like any
            // other in this block, goes to the module load exception handler.
            try
            {
                // This control sits two levels below the module control that loaded it; that
                // control's ModuleId, not this one's, selects modInfo below.
                LoaderCtl = (PortalModuleBase)this.Parent.Parent;
                DotNetNuke.Entities.Modules.ModuleController objModules = new DotNetNuke.Entities.Modules.ModuleController();
                modInfo = objModules.GetModule(this.LoaderCtl.ModuleId);

                // Read from this control's resource file, which also supplies the invalid-email
                // and missing-image messages used by the save handler.
                strOperationSuccess = Localization.GetString("OperationSuccess", this.LocalResourceFile);

                // Keyed by this control's own ModuleId, whereas modInfo above is looked up through
                // LoaderCtl.
                _objFormCtl = new Business.FormController(this.ModuleId);
                _objFormInfo = _objFormCtl.FormInfo;

                // Controls are filled only on the first request; on a postback they keep their
                // posted and view-state values, and rebinding here would overwrite the editor's
                // changes before the click handler reads them.
                if (!Page.IsPostBack)
                {
                    BindData();
                }
            }
            catch (Exception exc) //Module failed to load
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Binds the data.
        /// </summary>
        private void BindData()
        {
            // Runs on the first request and again after each successful save. Reads the module's
            // FormSettings, then copies values into controls in dependency order: field lists are
            // bound before any item in them is selected, and the Set*Controls helpers run after
            // the lists they preselect are filled. Dropdown selections use
            // IndexOf(FindByValue(...)); when no item has the stored value, FindByValue returns
            // null, IndexOf returns -1 and the selection is cleared.
            FormSettings objFormSettings = Utility.GetFormSettings(this.ModuleId, 60d);

            // Form name and outer table class come from the form record; most options further down
            // come from FormSettings instead.
            txtFormName.Text = _objFormCtl.FormInfo.FormName;
            txtOuterTableClass.Text = _objFormCtl.FormInfo.TableClass;
            // Email actions are stored as numbers and matched against list values by their string
            // form, e.g. an EmailSendAction of 3 selects the item whose value is "3".
            lstEmailSendAction.SelectedIndex = lstEmailSendAction.Items.IndexOf(lstEmailSendAction.Items.FindByValue(_objFormInfo.EmailSendAction.ToString()));
            lstEmailFromAction.SelectedIndex = lstEmailFromAction.Items.IndexOf(lstEmailFromAction.Items.FindByValue(_objFormInfo.EmailFromAction.ToString()));
            lstReplyToAction.SelectedIndex = lstReplyToAction.Items.IndexOf(lstReplyToAction.Items.FindByValue(_objFormInfo.ReplyToAction.ToString()));
            txtEmailSendTo.Text = _objFormInfo.EmailSendTo;
            txtReplyTo.Text = _objFormInfo.ReplyTo;

            chkSaveData.Checked = _objFormInfo.SaveData;
            chkUseCaptcha.Checked = _objFormInfo.UseCaptcha;
            txtCaptchaCharacters.Text = _objFormInfo.CaptchaCharacters;
            // A blank or whitespace-only stored sender falls back to the portal's email address,
            // so the sender box does not start empty when the portal has one.
            if (String.IsNullOrWhiteSpace(_objFormInfo.FromAddress))
            {
                txtFrom.Text = PortalSettings.Email;
            }
            else
            {
                txtFrom.Text = _objFormInfo.FromAddress;
            }
            txtBCC.Text = _objFormInfo.BccAddress;
            chkShowCCMe.Checked = _objFormInfo.ShowCcMe;
            // Each of the four field lists is filled by BindDynamicControls with the same flags
            // before its stored field is selected; selecting first would search a list that has
            // not been filled yet.
            _objFormCtl.BindDynamicControls(lstCCMeEmail, this.ModuleId, false, true, true, true, true);
            // The CC-me field list is editable only while the CC-me option is on;
            // chkShowCCMe_CheckedChanged keeps the two in step afterwards.
            lstCCMeEmail.Enabled = _objFormInfo.ShowCcMe;
            lstCCMeEmail.SelectedIndex = lstCCMeEmail.Items.IndexOf(lstCCMeEmail.Items.FindByValue(_objFormInfo.EmailCcMeControl));
            _objFormCtl.BindDynamicControls(lstEmailSendToControl, this.ModuleId, false, true, true, true, true);
            _objFormCtl.BindDynamicControls(lstEmailSendFromControl, this.ModuleId, false, true, true, true, true);
            _objFormCtl.BindDynamicControls(lstEmailReplyToControl, this.ModuleId, false, true, true, true, true);
            // These calls must follow the BindDynamicControls calls, because each helper's
            // field-list branch preselects the stored field in its list. Some branches also
            // overwrite a text box with the portal email, replacing the value set just above.
            SetSendToControls();
            SetSendFromControls();
            SetReplyToControls();
            // Enum settings are turned into their integer string to match the list values, the
            // same form the save handler writes back from SelectedValue.
            lstCaptchaTypeList.SelectedIndex = lstCaptchaTypeList.Items.IndexOf(lstCaptchaTypeList.Items.FindByValue(objFormSettings.CaptchaType.EnumToInt().ToString()));
            txtSiteKey.Text = objFormSettings.SiteKey;
            txtSecretKey.Text = objFormSettings.SecretKey;
            // Shows either the character box or the site and secret key boxes for the selected
            // captcha type; this runs whether or not captcha is turned on.
            SetSendAddCaptchaToControls();
            txtTableWidth.Text = objFormSettings.TableWidth;
            txtTableClass.Text = objFormSettings.TableClass;
            txtFormTableWidth.Text = objFormSettings.FormTableWidth;
            txtFormTableHeight.Text = objFormSettings.FormTableHeight;
            chkInSurveyMode.Checked = objFormSettings.InSurveyMode;
            chkUseCustomXslt.Checked = objFormSettings.UseCustomXslt;
            // With custom XSLT on, the save button is passed to Utility.DisableAjax, since that
            // button's request may carry the XSLT upload; chkUseCustomXslt_CheckedChanged does the
            // same when the box is ticked later.
            if (chkUseCustomXslt.Checked)
            {
                Utility.DisableAjax(cmdUpdateOptions);
            }
            chkSendHTMLEmail.Checked = objFormSettings.SendHtmlEmail;
            chkSendMultipart.Checked = objFormSettings.SendMultipart;
            chkExcludeFieldsHiddenByFieldRulesInEmails.Checked = objFormSettings.ExcludeFieldsHiddenByFieldRulesInEmails;
            chkAllowAnonUpload.Checked = objFormSettings.AllowAnonUploads;
            chkAuthDownloads.Checked = objFormSettings.AuthFileDownloads;
            chkHidePostedBy.Checked = objFormSettings.HidePostedBy;
            chkSendAutoResponder.Checked = objFormSettings.SendAutoResponder;
            // Required-field checks on the auto-responder sender and subject apply only while the
            // auto-responder is on, so Page.Validate ignores those empty boxes otherwise.
            rfvAutoRespFromEmail.Enabled = chkSendAutoResponder.Checked;
            rfvAutoRespSubject.Enabled = chkSendAutoResponder.Checked;
            lstAutoRespToField.Enabled = objFormSettings.SendAutoResponder;
            txtAutoRespFromEmail.Text = objFormSettings.AutoRespFromEmail;
            rfvAutoRespSubject.Enabled = objFormSettings.SendAutoResponder;
            txtAutoRespSubject.Text = objFormSettings.AutoRespSubject;
            lstTableAlignment.SelectedIndex = lstTableAlignment.Items.IndexOf(lstTableAlignment.Items.FindByValue(objFormSettings.TableAlignment.EnumToInt().ToString()));
            lstFormTableAllignment.SelectedIndex = lstFormTableAllignment.Items.IndexOf(lstFormTableAllignment.Items.FindByValue(objFormSettings.FormTableAlignment.EnumToInt().ToString()));
            // The two subject field lists and the append option are usable only when the subject
            // is taken from a field.
            chkUseFieldForSubject.Checked = objFormSettings.UseFieldForSubject;
            chkAppendToSubject.Checked = objFormSettings.AppendToSubject;
            chkDataDirectLink.Checked = objFormSettings.DataDirectLink;
            lstSubjectFieldValue.Enabled = objFormSettings.UseFieldForSubject;
            lstSubjectFieldValue2.Enabled = objFormSettings.UseFieldForSubject;
            chkAppendToSubject.Enabled = objFormSettings.UseFieldForSubject;
            _objFormCtl.BindDynamicControls(lstAutoRespToField, this.ModuleId, false, true, true, true, true);
            // The auto-responder and subject lists each receive the form's fields before their
            // stored field name is looked up.
            lstAutoRespToField.SelectedIndex = lstAutoRespToField.Items.IndexOf(lstAutoRespToField.Items.FindByValue(objFormSettings.AutoRespToField));
            _objFormCtl.BindDynamicControls(lstSubjectFieldValue, this.ModuleId, false, true, true, true, true);
            lstSubjectFieldValue.SelectedIndex = lstSubjectFieldValue.Items.IndexOf(lstSubjectFieldValue.Items.FindByValue(objFormSettings.SubjectFieldValue));
            _objFormCtl.BindDynamicControls(lstSubjectFieldValue2, this.ModuleId, false, true, true, true, true);
            // Inserted after binding so a "not specified" choice with value "0" sits first in the
            // second subject list; choosing it saves "0" as SubjectFieldValue2.
            lstSubjectFieldValue2.Items.Insert(0, new ListItem(Localization.GetString("NotSpecified.Text", this.LocalResourceFile), "0"));
            lstSubjectFieldValue2.SelectedIndex = lstSubjectFieldValue2.Items.IndexOf(lstSubjectFieldValue2.Items.FindByValue(objFormSettings.SubjectFieldValue2));
            txtSilentPostUrl.Text = objFormSettings.SilentPostUrl;
            chkSuppressReqFldText.Checked = objFormSettings.SuppressReqFldText;
            txtRequiredFieldSymbol.Text = objFormSettings.RequiredFieldSymbol;
            lstTemplateType.SelectedIndex = lstTemplateType.Items.IndexOf(lstTemplateType.Items.FindByValue(objFormSettings.TemplateType.EnumToInt().ToString()));
            lstEncoding.SelectedIndex = lstEncoding.Items.IndexOf(lstEncoding.Items.FindByValue(objFormSettings.Encoding.EnumToInt().ToString()));
            DotNetNuke.Services.FileSystem.FileController objFileCtl = new FileController();
            DotNetNuke.Services.FileSystem.FileInfo objFileInfo = null;
            // The attachment is stored as a file id. Without one the picker starts in type "N";
            // with one, the type becomes "F" and the id is parsed and looked up in this portal,
            // e.g. a stored "11" is shown as that file's folder plus name. A non-numeric id makes
            // int.Parse throw, which ends BindData.
            ctlARAttachment.UrlType = "N";
            if (objFormSettings.ARAttachment != string.Empty)
            {
                ctlARAttachment.UrlType = "F";
                objFileInfo = objFileCtl.GetFileById(int.Parse(objFormSettings.ARAttachment), PortalId);
                if (objFileInfo != null)
                {
                    ctlARAttachment.Url = objFileInfo.Folder + objFileInfo.FileName;
                }
            }
            // The stored redirect type decides how RedirectUrl is read: for "F" it is a file id
            // resolved to folder plus file name, otherwise the stored text is shown unchanged. A
            // file id with no matching file leaves the picker's Url unset.
            ctlRedirectURL.UrlType = objFormSettings.RedirectType;
            if (objFormSettings.RedirectType == "F" && objFormSettings.RedirectUrl != string.Empty)
            {
                objFileInfo = objFileCtl.GetFileById(int.Parse(objFormSettings.RedirectUrl), PortalId);
                if (objFileInfo != null)
                {
                    ctlRedirectURL.Url = objFileInfo.Folder + objFileInfo.FileName;
                }
            }
            else
            {
                ctlRedirectURL.Url = objFormSettings.RedirectUrl;
            }

            // Template choices are the subfolder names of Templates/{PortalId}/ under the control
            // path, or of Templates/ when the portal's folder is missing. Removing the root path
            // from each full directory path leaves the part after it, which is used as both text
            // and value.
            lstTextTemplate.Items.Clear();
            string strTemplatLoc = Server.MapPath(this.ControlPath + "Templates/" + PortalId + "/");
            if (!Directory.Exists(strTemplatLoc))
            {
                strTemplatLoc = Server.MapPath(this.ControlPath + "Templates/");
            }
            if (Directory.Exists(strTemplatLoc))
            {
                string[] dirs = Directory.GetDirectories(strTemplatLoc);
                string dirName = null;
                foreach (string d in dirs)
                {
                    dirName = d;
                    dirName = dirName.Replace(strTemplatLoc, "");
                    lstTextTemplate.Items.Add(dirName);
                }
                // A stored template name with no matching folder leaves nothing selected, so the
                // list shows its first folder and that is what a save would store.
                lstTextTemplate.SelectedIndex = lstTextTemplate.Items.IndexOf(lstTextTemplate.Items.FindByValue(objFormSettings.TextTemplate));
            }
            else
            {
                // Reached only when neither template folder exists; a save then stores "Default"
                // as TextTemplate.
                lstTextTemplate.Items.Add("Default");
            }
            chkEnableClientScript.Checked = objFormSettings.EnableClientScript;
            chkUseFormErrorFormatting.Checked = objFormSettings.UseFormErrorFormatting;
            chkUseValidationSummary.Checked = objFormSettings.UseValidationSummary;
            txtValidationSummaryHeading.Text = objFormSettings.ValidationSummaryHeading;
            txtValidationSummaryCssClass.Text = objFormSettings.ValidationSummaryCssClass;
            chkShowValidationSummary.Checked = objFormSettings.ShowValidationSummary;
            chkShowValidationSummaryMessageBox.Checked = objFormSettings.ShowValidationSummaryMessageBox;
            lstValidationSummaryMode.SelectedIndex = lstValidationSummaryMode.Items.IndexOf(lstValidationSummaryMode.Items.FindByValue(objFormSettings.ValidationSummaryMode.EnumToInt().ToString()));
            // The insert-at-row list is rebuilt on each bind: "Top" uses int.MinValue and "Bottom"
            // int.MaxValue as values, with rows 1 to TableRows between them. With 3 rows the
            // values are -2147483648, 1, 2, 3, 2147483647, so a stored row of 5 matches nothing
            // and clears the selection.
            lstValidationSummaryInsertAtRow.Items.Clear();
            lstValidationSummaryInsertAtRow.Items.Add(new ListItem(Localization.GetString("Top", this.LocalResourceFile), int.MinValue.ToString()));
            // The row count comes from Pages[0] only, so it reflects the first page of the form.
            for (int i = 1; i <= _objFormCtl.Pages[0].TableRows; i++)
            {
                lstValidationSummaryInsertAtRow.Items.Add(new ListItem(i.ToString(), i.ToString()));
            }
            lstValidationSummaryInsertAtRow.Items.Add(new ListItem(Localization.GetString("Bottom", this.LocalResourceFile), int.MaxValue.ToString()));
            lstValidationSummaryInsertAtRow.SelectedIndex = lstValidationSummaryInsertAtRow.Items.IndexOf(lstValidationSummaryInsertAtRow.Items.FindByValue(objFormSettings.ValidationSummaryInsertAtRow.ToString()));
            // A responsive layout hides the row selector; its stored value is still selected above
            // and still written on save.
            if (objFormSettings.ResponsiveLayout)
            {
                trValSmryInsterAtRow.Visible = false;
            }
            lstValidationSummaryHorzAlign.SelectedIndex = lstValidationSummaryHorzAlign.Items.IndexOf(lstValidationSummaryHorzAlign.Items.FindByValue(objFormSettings.ValidationSummaryHorzAlign.EnumToInt().ToString()));
            chkSupressFieldValidationMessages.Checked = objFormSettings.SupressFieldValidationMessages;
            txtSuppressedFieldCharacter.Text = objFormSettings.SuppressedFieldCharacter;
            lstWizardButtonType.SelectedIndex = lstWizardButtonType.Items.IndexOf(lstWizardButtonType.Items.FindByValue(objFormSettings.WizardButtonType.EnumToInt().ToString()));
            txtWizardButtonClass.Text = objFormSettings.WizardButtonClass;
            // Image pickers are loaded only when the stored button type is ImageButton. Each of
            // the four images is stored as a file id; when present it is parsed, looked up in this
            // portal, and shown three ways: the picker's Url as folder plus file name, a preview
            // image, and a label of localized text followed by that path. An empty id skips that
            // image, and a missing file leaves its controls untouched.
            if (objFormSettings.WizardButtonType == Business.ButtonType.ImageButton)
            {
                trButtonImage.Visible = true;
                if (!string.IsNullOrEmpty(objFormSettings.WizardStartNextImage))
                {
                    objFileInfo = objFileCtl.GetFileById(int.Parse(objFormSettings.WizardStartNextImage), PortalId);
                    if (objFileInfo != null)
                    {
                        ctlWizardStartNextImage.Url = objFileInfo.Folder + objFileInfo.FileName;
                        // The preview needs a full address, so the portal home directory is put in
                        // front of the same folder-relative path the picker receives.
                        imgWizardStartNextImage.ImageUrl = PortalSettings.HomeDirectory + objFileInfo.Folder + objFileInfo.FileName;
                        imgWizardStartNextImage.Visible = true;
                        lblWizardStartNextImage.Text = Localization.GetString("CurrentStartFile.Text", this.LocalResourceFile);
                        lblWizardStartNextImage.Text += objFileInfo.Folder + objFileInfo.FileName;
                    }
                }
                if (!string.IsNullOrEmpty(objFormSettings.WizardNextImage))
                {
                    objFileInfo = objFileCtl.GetFileById(int.Parse(objFormSettings.WizardNextImage), PortalId);
                    if (objFileInfo != null)
                    {
                        ctlWizardNextImage.Url = objFileInfo.Folder + objFileInfo.FileName;
                        imgNextButton.ImageUrl = PortalSettings.HomeDirectory + objFileInfo.Folder + objFileInfo.FileName;
                        imgNextButton.Visible = true;
                        lblCurrentNextFile.Text = Localization.GetString("CurrentNextFile.Text", this.LocalResourceFile);
                        lblCurrentNextFile.Text += objFileInfo.Folder + objFileInfo.FileName;
                    }
                }
                if (!string.IsNullOrEmpty(objFormSettings.WizardPrevImage))
                {
                    objFileInfo = objFileCtl.GetFileById(int.Parse(objFormSettings.WizardPrevImage), PortalId);
                    if (objFileInfo != null)
                    {
                        ctlWizardPrevImage.Url = objFileInfo.Folder + objFileInfo.FileName;
                        imgPrevButton.ImageUrl = PortalSettings.HomeDirectory + objFileInfo.Folder + objFileInfo.FileName;
                        imgPrevButton.Visible = true;
                        lblCurrentPrevFile.Text = Localization.GetString("CurrentPrevFile.Text", this.LocalResourceFile);
                        lblCurrentPrevFile.Text += objFileInfo.Folder + objFileInfo.FileName;
                    }
                }
                if (!string.IsNullOrEmpty(objFormSettings.WizardFinishNextImage))
                {
                    objFileInfo = objFileCtl.GetFileById(int.Parse(objFormSettings.WizardFinishNextImage), PortalId);
                    if (objFileInfo != null)
                    {
                        ctlWizardFinishNextImage.Url = objFileInfo.Folder + objFileInfo.FileName;
                        imgWizardFinishNextImage.ImageUrl = PortalSettings.HomeDirectory + objFileInfo.Folder + objFileInfo.FileName;
                        imgWizardFinishNextImage.Visible = true;
                        lblWizardFinishNextImage.Text = Localization.GetString("CurrentFinishFile.Text", this.LocalResourceFile);
                        lblWizardFinishNextImage.Text += objFileInfo.Folder + objFileInfo.FileName;
                    }
                }
            }
            else
            {
                // For text buttons the picker row is hidden, and the stored image ids are neither
                // read nor cleared.
                trButtonImage.Visible = false;
            }
            txtWizardStartText.Text = objFormSettings.WizardStartText;
            txtWizardNextText.Text = objFormSettings.WizardNextText;
            txtWizardPrevText.Text = objFormSettings.WizardPrevText;
            txtWizardFinishText.Text = objFormSettings.WizardFinishText;
            txtWizardStepText.Text = objFormSettings.WizardStepText;
            txtWizardStepClass.Text = objFormSettings.WizardStepClass;
            lstWizardStepsAlign.SelectedIndex = lstWizardStepsAlign.Items.IndexOf(lstWizardStepsAlign.Items.FindByValue(objFormSettings.WizardStepsAlign.EnumToInt().ToString()));
            txtWizardLegendClass.Text = objFormSettings.WizardLegendClass;
            lstWizardLegendAlign.SelectedIndex = lstWizardLegendAlign.Items.IndexOf(lstWizardLegendAlign.Items.FindByValue(objFormSettings.WizardLegendAlign.EnumToInt().ToString()));
            txtWizardStepTitleClass.Text = objFormSettings.WizardStepTitleClass;
            lstWizardTitleAlign.SelectedIndex = lstTableAlignment.Items.IndexOf(lstTableAlignment.Items.FindByValue(objFormSettings.WizardTitleAlign.EnumToInt().ToString()));
            chkWizardShowSteps.Checked = objFormSettings.WizardShowSteps;
            // Numeric layout settings are shown through ToString, and the save handler writes the
            // text boxes' text back without parsing it.
            txtGroupWidth.Text = objFormSettings.GroupWidth.ToString();
            txtLabelWidth.Text = objFormSettings.LabelWidth.ToString();
            chkResponsiveLayout.Checked = objFormSettings.ResponsiveLayout;
            chkHardRowBreaks.Checked = objFormSettings.HardRowBreaks;
            chkUseDefaultFieldFormatting.Checked = objFormSettings.UseDefaultFieldFormatting;
            lstLabelAlign.SelectedIndex = lstLabelAlign.Items.IndexOf(lstLabelAlign.Items.FindByValue(objFormSettings.LabelAlign.EnumToInt().ToString()));
            txtCellHeight.Text = objFormSettings.CellHeight.ToString();
            //Load Roles
            DotNetNuke.Entities.Users.UserInfo objUserInfo = DotNetNuke.Entities.Users.UserController.GetCurrentUserInfo();
            // Superusers and members of the Administrators role skip the check; anyone else must
            // have edit access to modInfo or is redirected to the site's default page. The check
            // sits in BindData, so it runs on the first request and again after each save.
            if (!objUserInfo.IsSuperUser && !PortalSecurity.IsInRole("Administrators"))
            {
                if (!DotNetNuke.Security.Permissions.ModulePermissionController.HasModuleAccess(SecurityAccessLevel.Edit, "edit", modInfo)) Response.Redirect("~/Default.aspx");
            }
            DotNetNuke.Security.Roles.RoleController objRole = new RoleController();
            // Every portal role is listed; the ticked ones come from WsAccessRoles, a
            // comma-separated list of role names.
            cblAccessRoles.DataSource = objRole.GetPortalRoles(PortalId); ;
            cblAccessRoles.DataBind();
            string[] roles = null;
            // Names are matched by each item's display text, and a stored name with no matching
            // role is skipped. Example: "Administrators,Registered Users" splits into two names
            // and ticks both items when those roles exist.
            if (objFormSettings.WsAccessRoles != string.Empty)
            {
                roles = objFormSettings.WsAccessRoles.Split(',');
                for (int i = 0; i <= roles.Length - 1; i++)
                {
                    if (cblAccessRoles.Items.FindByText(roles[i]) != null)
                    {
                        cblAccessRoles.Items.FindByText(roles[i]).Selected = true;
                    }
                }
            }
            // Built from the portal alias followed by the module's FormData.asmx path; the save
            // handler does not read it back.
            txtWsUrl.Text = Utility.GetPortalAlias(PortalId) + "DesktopModules/Velsalia_FormMaster/FormData.asmx";
        }

        #endregion Private Methods

        #region  Web Form Designer Generated Code

        //NOTE: The following procedure is required by the Web Form Designer
        //It can be modified using the Web Form Designer
        //Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
        }


        #endregion

        /// <summary>
        /// Saves in a fixed order: validators, FormInfo fields with the recipient check, the
        /// FormInfo update, module settings key by key, the optional XSLT upload, wizard settings,
        /// layout, roles, then the cache removal, rebind and success message. Every failure inside
        /// the try block, including the ArgumentException raised for a bad recipient, goes to the
        /// module exception handler. Each setting is written by its own call, so an exception
        /// partway leaves earlier writes in place and skips the rest.
        /// </summary>
        protected void cmdUpdateOptions_Click(object sender, EventArgs e)
        {
            // Which validators take part depends on the Enabled states left by the Set*Controls
            // helpers and change handlers, e.g. rfvEmailSendTo is active only when the send action
            // is "3".
            Page.Validate();

            if (Page.IsValid)
            {
                try
                {
                    DotNetNuke.Entities.Modules.ModuleController objModules = new DotNetNuke.Entities.Modules.ModuleController();
                    // The editing user is recorded along with the copied fields; none of this
                    // reaches storage until Update is called below.
                    _objFormInfo.LastModifiedByID = UserId;
                    _objFormInfo.FormName = txtFormName.Text;
                    _objFormInfo.TableClass = txtOuterTableClass.Text;
                    // List values are converted to bytes; a value that is not a whole number from
                    // 0 to 255 makes Convert.ToByte throw before anything is saved.
                    _objFormInfo.EmailSendAction = Convert.ToByte(lstEmailSendAction.SelectedValue);
                    _objFormInfo.EmailFromAction = Convert.ToByte(lstEmailFromAction.SelectedValue);
                    _objFormInfo.ReplyToAction = Convert.ToByte(lstReplyToAction.SelectedValue);
                    //Check that email address do not contain spaces, and are valid format
                    if (_objFormInfo.EmailSendAction == 3)
                    {
                        // Spaces are removed before splitting on semicolons, so two addresses
                        // separated by "; " become two pieces. Each piece is checked, so a
                        // trailing semicolon yields an empty piece that is checked as well. The
                        // first rejected piece throws, which skips Update and every setting write.
                        string envelope = txtEmailSendTo.Text.Replace(" ", "");
                        string[] emailArray = envelope.Split(';');
                        foreach (string email in emailArray)
                        {
                            if (!Utility.ValidateEmailAddressFormat(email))
                            {
                                throw new ArgumentException(email + " " + Localization.GetString("InvalidEmail", this.LocalResourceFile));
                            }
                        }
                    }
                    // The box's text is stored as typed, spaces included; the space-free copy
                    // above serves only the check.
                    _objFormInfo.EmailSendTo = txtEmailSendTo.Text;
                    _objFormInfo.EmailSendToControl = lstEmailSendToControl.SelectedValue;
                    _objFormInfo.EmailSendFromControl = lstEmailSendFromControl.SelectedValue;
                    _objFormInfo.ReplyTo = txtReplyTo.Text;
                    _objFormInfo.ReplyToControl = lstEmailReplyToControl.SelectedValue;
                    _objFormInfo.SaveData = chkSaveData.Checked;
                    _objFormInfo.ShowCcMe = chkShowCCMe.Checked;
                    _objFormInfo.EmailCcMeControl = lstCCMeEmail.SelectedValue;
                    _objFormInfo.UseCaptcha = chkUseCaptcha.Checked;
                    _objFormInfo.CaptchaCharacters = txtCaptchaCharacters.Text;
                    _objFormInfo.FromAddress = txtFrom.Text;
                    _objFormInfo.BccAddress = txtBCC.Text;
                    // Writes the form record before any module setting, so the email, captcha and
                    // data options are kept even when a later step fails or returns early.
                    _objFormCtl.Update(_objFormInfo);
                    // Module settings are stored as strings: checkboxes go through
                    // Convert.ToString, giving "True" or "False", and lists store their
                    // SelectedValue, the same strings BindData matches when it selects items.
                    objModules.UpdateModuleSetting(ModuleId, "TableWidth", txtTableWidth.Text);
                    objModules.UpdateModuleSetting(ModuleId, "TableClass", txtTableClass.Text);
                    objModules.UpdateModuleSetting(ModuleId, "FormTableWidth", txtFormTableWidth.Text);
                    objModules.UpdateModuleSetting(ModuleId, "FormTableHeight", txtFormTableHeight.Text);
                    objModules.UpdateModuleSetting(ModuleId, "InSurveyMode", Convert.ToString(chkInSurveyMode.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "SilentPostUrl", txtSilentPostUrl.Text);
                    objModules.UpdateModuleSetting(ModuleId, "ExcludeFieldsHiddenByFieldRulesInEmails", Convert.ToString(chkExcludeFieldsHiddenByFieldRulesInEmails.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "AllowAnonUploads", Convert.ToString(chkAllowAnonUpload.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "AuthFileDownloads", Convert.ToString(chkAuthDownloads.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "HidePostedBy", Convert.ToString(chkHidePostedBy.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "TableAlignment", lstTableAlignment.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "FormTableAlignment", lstFormTableAllignment.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "CaptchaType", lstCaptchaTypeList.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "SiteKey", txtSiteKey.Text);
                    objModules.UpdateModuleSetting(ModuleId, "SecretKey", txtSecretKey.Text);
                    objModules.UpdateModuleSetting(ModuleId, "UseCustomXslt", Convert.ToString(chkUseCustomXslt.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "SendHtmlEmail", Convert.ToString(chkSendHTMLEmail.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "SendMultipart", Convert.ToString(chkSendMultipart.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "UseFieldForSubject", Convert.ToString(chkUseFieldForSubject.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "AppendToSubject", Convert.ToString(chkAppendToSubject.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "DataDirectLink", Convert.ToString(chkDataDirectLink.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "SubjectFieldValue", lstSubjectFieldValue.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "SubjectFieldValue2", lstSubjectFieldValue2.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "TemplateType", lstTemplateType.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "Encoding", lstEncoding.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "TextTemplate", lstTextTemplate.SelectedValue);
                    // The redirect type is stored alongside the URL so BindData can tell whether
                    // RedirectUrl holds a file id or a plain address.
                    objModules.UpdateModuleSetting(ModuleId, "RedirectType", ctlRedirectURL.UrlType);
                    string[] fileData = null;
                    // A file picker's Url has the form "FileID=11"; splitting on '=' gives two
                    // parts and the id "11" is stored. Any other shape, or a type other than "F",
                    // stores an empty string, which BindData reads as no attachment.
                    if (ctlARAttachment.UrlType == "F")
                    {
                        //Url example: FileID=11
                        fileData = ctlARAttachment.Url.Split('=');
                        if (fileData.Length == 2)
                        {
                            objModules.UpdateModuleSetting(ModuleId, "ARAttachment", fileData[1]);
                        }
                        else
                        {
                            objModules.UpdateModuleSetting(ModuleId, "ARAttachment", "");
                        }
                    }
                    else
                    {
                        objModules.UpdateModuleSetting(ModuleId, "ARAttachment", "");
                    }
                    // Same file-id extraction as the attachment; for types other than "F" the
                    // picker's Url is stored unchanged.
                    if (ctlRedirectURL.UrlType == "F")
                    {
                        //Url example: FileID=11
                        fileData = ctlRedirectURL.Url.Split('=');
                        if (fileData.Length == 2)
                        {
                            objModules.UpdateModuleSetting(ModuleId, "RedirectUrl", fileData[1]);
                        }
                        else
                        {
                            objModules.UpdateModuleSetting(ModuleId, "RedirectUrl", "");
                        }
                    }
                    else
                    {
                        objModules.UpdateModuleSetting(ModuleId, "RedirectUrl", ctlRedirectURL.Url);
                    }
                    // An upload is kept only while custom XSLT is on and a file was chosen;
                    // otherwise any earlier file stays. It goes into
                    // assets/xslt/{PortalId}/{ModuleId} under the control path, created on first
                    // use, e.g. portal 0 and module 42 give ".../assets/xslt/0/42".
                    if (chkUseCustomXslt.Checked)
                    {
                        if (fileXslt.PostedFile.FileName != string.Empty)
                        {
                            string strFilePath = this.ControlPath + "assets/xslt/" + PortalId + "/" + ModuleId;
                            string fileLoc = null;
                            fileLoc = Server.MapPath(strFilePath);
                            if (!Directory.Exists(fileLoc))
                            {
                                Directory.CreateDirectory(fileLoc);
                            }
                            // The HTML email option picks the file name, so one upload replaces
                            // either the HTML or the plain-text stylesheet, overwriting any file
                            // already saved under that name.
                            if (chkSendHTMLEmail.Checked)
                            {
                                fileXslt.PostedFile.SaveAs(fileLoc + "\\EmailSendHtml.xslt");
                            }
                            else
                            {
                                fileXslt.PostedFile.SaveAs(fileLoc + "\\EmailSend.xslt");
                            }
                        }
                    }
                    objModules.UpdateModuleSetting(ModuleId, "EnableClientScript", Convert.ToString(chkEnableClientScript.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "UseFormErrorFormatting", Convert.ToString(chkUseFormErrorFormatting.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "UseValidationSummary", Convert.ToString(chkUseValidationSummary.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "ValidationSummaryHeading", txtValidationSummaryHeading.Text);
                    objModules.UpdateModuleSetting(ModuleId, "ValidationSummaryCssClass", txtValidationSummaryCssClass.Text);
                    objModules.UpdateModuleSetting(ModuleId, "ShowValidationSummary", Convert.ToString(chkShowValidationSummary.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "ShowValidationSummaryMessageBox", Convert.ToString(chkShowValidationSummaryMessageBox.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "ValidationSummaryMode", lstValidationSummaryMode.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "ValidationSummaryInsertAtRow", lstValidationSummaryInsertAtRow.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "ValidationSummaryHorzAlign", lstValidationSummaryHorzAlign.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "SupressFieldValidationMessages", Convert.ToString(chkSupressFieldValidationMessages.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "SuppressedFieldCharacter", txtSuppressedFieldCharacter.Text);
                    objModules.UpdateModuleSetting(ModuleId, "SuppressReqFldText", Convert.ToString(chkSuppressReqFldText.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "RequiredFieldSymbol", txtRequiredFieldSymbol.Text);
                    objModules.UpdateModuleSetting(ModuleId, "AutoRespToField", lstAutoRespToField.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "SendAutoResponder", Convert.ToString(chkSendAutoResponder.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "AutoRespFromEmail", txtAutoRespFromEmail.Text);
                    objModules.UpdateModuleSetting(ModuleId, "AutoRespSubject", txtAutoRespSubject.Text);
                    //Wizard Settings
                    objModules.UpdateModuleSetting(ModuleId, "WizardButtonType", int.Parse(lstWizardButtonType.SelectedValue).ToString());
                    // For image buttons all four pickers must hold a "FileID=n" Url. Each valid
                    // one is saved at once; if any is missing, an error message is shown and the
                    // handler returns, keeping what was written so far (form record, earlier
                    // settings, the valid images) and skipping the wizard texts, layout, roles,
                    // cache removal and rebind.
                    if ((int.Parse(lstWizardButtonType.SelectedValue).ToEnum<Business.ButtonType>()) == Business.ButtonType.ImageButton)
                    {
                        bool isValid = true;
                        fileData = ctlWizardStartNextImage.Url.Split('=');
                        if (fileData.Length == 2)
                        {
                            objModules.UpdateModuleSetting(ModuleId, "WizardStartNextImage", fileData[1]);
                        }
                        else
                        {
                            isValid = false;
                        }
                        fileData = ctlWizardNextImage.Url.Split('=');
                        if (fileData.Length == 2)
                        {
                            objModules.UpdateModuleSetting(ModuleId, "WizardNextImage", fileData[1]);
                        }
                        else
                        {
                            isValid = false;
                        }
                        fileData = ctlWizardPrevImage.Url.Split('=');
                        if (fileData.Length == 2)
                        {
                            objModules.UpdateModuleSetting(ModuleId, "WizardPrevImage", fileData[1]);
                        }
                        else
                        {
                            isValid = false;
                        }
                        fileData = ctlWizardFinishNextImage.Url.Split('=');
                        if (fileData.Length == 2)
                        {
                            objModules.UpdateModuleSetting(ModuleId, "WizardFinishNextImage", fileData[1]);
                        }
                        else
                        {
                            isValid = false;
                        }
                        if (!isValid)
                        {
                            Skin.AddModuleMessage(LoaderCtl, Localization.GetString("ImageButtonMissing", this.LocalResourceFile), ModuleMessage.ModuleMessageType.RedError);
                            return;
                        }
                    }
                    // Reached only when the button type is not ImageButton or all four images were
                    // valid.
                    objModules.UpdateModuleSetting(ModuleId, "WizardStartText", txtWizardStartText.Text);
                    objModules.UpdateModuleSetting(ModuleId, "WizardNextText", txtWizardNextText.Text);
                    objModules.UpdateModuleSetting(ModuleId, "WizardPrevText", txtWizardPrevText.Text);
                    objModules.UpdateModuleSetting(ModuleId, "WizardFinishText", txtWizardFinishText.Text);
                    objModules.UpdateModuleSetting(ModuleId, "WizardStepText", txtWizardStepText.Text);
                    objModules.UpdateModuleSetting(ModuleId, "WizardStepClass", txtWizardStepClass.Text);
                    objModules.UpdateModuleSetting(ModuleId, "WizardStepsAlign", lstWizardStepsAlign.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "WizardLegendClass", txtWizardLegendClass.Text);
                    objModules.UpdateModuleSetting(ModuleId, "WizardLegendAlign", lstWizardLegendAlign.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "WizardStepTitleClass", txtWizardStepTitleClass.Text);
                    objModules.UpdateModuleSetting(ModuleId, "WizardTitleAlign", lstWizardTitleAlign.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "WizardShowSteps", Convert.ToString(chkWizardShowSteps.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "WizardButtonClass", txtWizardButtonClass.Text);


                    // Layout values are stored as raw text; BindData later shows them through the
                    // typed properties of FormSettings.
                    objModules.UpdateModuleSetting(ModuleId, "GroupWidth", txtGroupWidth.Text);
                    objModules.UpdateModuleSetting(ModuleId, "LabelWidth", txtLabelWidth.Text);
                    objModules.UpdateModuleSetting(ModuleId, "ResponsiveLayout", Convert.ToString(chkResponsiveLayout.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "HardRowBreaks", Convert.ToString(chkHardRowBreaks.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "UseDefaultFieldFormatting", Convert.ToString(chkUseDefaultFieldFormatting.Checked));
                    objModules.UpdateModuleSetting(ModuleId, "LabelAlign", lstLabelAlign.SelectedValue);
                    objModules.UpdateModuleSetting(ModuleId, "CellHeight", txtCellHeight.Text);

                    // roles
                    string accessRoles = "";
                    // Builds a comma-separated list of the ticked roles' display texts and drops
                    // the final comma, e.g. two ticked roles give "Administrators,Registered
                    // Users"; with none ticked an empty string is stored, which BindData treats as
                    // no roles.
                    foreach (ListItem li in cblAccessRoles.Items)
                    {
                        if (li.Selected)
                        {
                            accessRoles += li.Text + ",";
                        }
                    }
                    if (accessRoles.Length > 0)
                    {
                        accessRoles = accessRoles.Substring(0, accessRoles.Length - 1);
                    }
                    objModules.UpdateModuleSetting(ModuleId, "WsAccessRoles", accessRoles);
                    // The cache entry for this module is removed before the rebind, which reads
                    // the settings again through Utility.GetFormSettings and reruns the permission
                    // check.
                    Cache.Remove("PELNEREL_FormSettings_" + ModuleId);
                    BindData();
                    // The success message is shown on LoaderCtl, the hosting module control, only
                    // after every step above has completed.
                    Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, ModuleMessage.ModuleMessageType.GreenSuccess);
                }
                catch (Exception exc)
                {
                    Exceptions.ProcessModuleLoadException(this, exc);
                }
            }
        }

        /// <summary>
        /// Toggles the auto-responder field list and its three validators together with the
        /// checkbox, so the subject and sender are required, and the sender's format checked, only
        /// while auto-responses are on.
        /// </summary>
        protected void chkSendAutoResponder_CheckedChanged(object sender, EventArgs e)
        {
            lstAutoRespToField.Enabled = chkSendAutoResponder.Checked;
            rfvAutoRespSubject.Enabled = chkSendAutoResponder.Checked;
            rfvAutoRespFromEmail.Enabled = chkSendAutoResponder.Checked;
            revAutoRespFromEmail.Enabled = chkSendAutoResponder.Checked;
        }

        /// <summary>
        /// Keeps both subject field lists and the append option usable only while the subject comes
        /// from a field; their values are saved either way.
        /// </summary>
        protected void chkUseFieldForSubject_CheckedChanged(object sender, EventArgs e)
        {
            lstSubjectFieldValue.Enabled = chkUseFieldForSubject.Checked;
            lstSubjectFieldValue2.Enabled = chkUseFieldForSubject.Checked;
            chkAppendToSubject.Enabled = chkUseFieldForSubject.Checked;
        }

        /// <summary>
        /// Acts only when the box becomes ticked; unticking makes no change to the button here.
        /// </summary>
        protected void chkUseCustomXslt_CheckedChanged(object sender, EventArgs e)
        {
            if (chkUseCustomXslt.Checked)
            {
                Utility.DisableAjax(cmdUpdateOptions);
            }
        }

        protected void lstWizardButtonType_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Shows the image picker row only when the chosen value converts to
            // ButtonType.ImageButton; the pickers keep their values while hidden.
            trButtonImage.Visible = (int.Parse(lstWizardButtonType.SelectedValue).ToEnum<Business.ButtonType>()) == Business.ButtonType.ImageButton;
        }

        #region EMail Handling
        /// <summary>
        /// Handles changing the send action type
        /// 1- Send to self
        /// 2- Send to site admin
        /// 3- Send to Email Address
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void lstEmailSendAction_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Re-applies the recipient controls for the new choice; for the field option it
            // reselects the field saved in the form record, not one picked earlier on this page.
            SetSendToControls();
        }

        /// <summary>
        /// Handles changing the from action type
        /// 1- Use Portal admin Email
        /// 2- Use add address
        /// 3- Use user specified field
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void lstEmailFromAction_SelectedIndexChanged(object sender, EventArgs e)
        {
            // For the portal-email option the sender box is refilled with the portal address,
            // replacing anything typed into it.
            SetSendFromControls();
        }

        /// <summary>
        /// Handles changing the reply to action type
        /// 1- Use current user email
        /// 2- Use site admin email
        /// 3- Use add address
        /// 4- Use user specified field
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void lstReplyTo_SelectedIndexChanged(object sender, EventArgs e)
        {
            // For the site-admin option the reply box is overwritten with the portal's email
            // address.
            SetReplyToControls();
        }

        protected void chkShowCCMe_CheckedChanged(object sender, EventArgs e)
        {
            // Only enables or disables the list; the chosen field is kept and saved whether or not
            // the option is on.
            lstCCMeEmail.Enabled = chkShowCCMe.Checked;
        }
        #endregion

        protected void chkUseCaptcha_OnCheckedChanged(object sender, EventArgs e)
        {
            // Ticking shows and enables the type list and then the detail boxes for its selected
            // type; unticking hides and disables the list and every detail box and label.
            if (chkUseCaptcha.Checked)
            {
                lstCaptchaTypeList.Visible = true;
                lstCaptchaTypeList.Enabled = true;
                lblCaptchaTypeList.Visible = true;
                SetSendAddCaptchaToControls();
            }
            else
            {
                HideCaptchaDetails();
            }

        }

        protected void lstCaptchaTypeList_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // Switches between the character box and the two key boxes for the newly chosen type.
            SetSendAddCaptchaToControls();
        }

        /// <summary>
        /// Sets the properties of the send to controls
        /// </summary>
        private void SetSendToControls()
        {
            // Values "1" to "4" each set the visibility, enabling and validation of the recipient
            // box, the field list and BCC; any other value leaves them as they were. Only "3"
            // requires a typed address, "2" overwrites the box with the portal email, and "4"
            // swaps the box for the field list and selects the stored field. BCC is disabled only
            // for "1".
            switch (lstEmailSendAction.SelectedItem.Value)
            {
                case "1":
                    txtEmailSendTo.Enabled = false;
                    txtEmailSendTo.Visible = true;
                    lstEmailSendToControl.Visible = false;
                    rfvEmailSendTo.Enabled = false;
                    lblToEmailText.Visible = true;
                    lblToEmailList.Visible = false;
                    txtBCC.Enabled = false;
                    break;
                case "2":
                    txtEmailSendTo.Enabled = false;
                    txtEmailSendTo.Visible = true;
                    txtEmailSendTo.Text = PortalSettings.Email;
                    lstEmailSendToControl.Visible = false;
                    rfvEmailSendTo.Enabled = false;
                    lblToEmailText.Visible = true;
                    lblToEmailList.Visible = false;
                    txtBCC.Enabled = true;
                    break;
                case "3":
                    txtEmailSendTo.Enabled = true;
                    txtEmailSendTo.Visible = true;
                    lstEmailSendToControl.Visible = false;
                    rfvEmailSendTo.Enabled = true;
                    lblToEmailText.Visible = true;
                    lblToEmailList.Visible = false;
                    txtBCC.Enabled = true;
                    break;
                case "4":
                    txtEmailSendTo.Visible = false;
                    rfvEmailSendTo.Enabled = false;
                    lstEmailSendToControl.Visible = true;
                    lstEmailSendToControl.Enabled = true;
                    lblToEmailText.Visible = false;
                    lblToEmailList.Visible = true;
                    txtBCC.Enabled = true;
                    lstEmailSendToControl.SelectedIndex = lstEmailSendToControl.Items.IndexOf(lstEmailSendToControl.Items.FindByValue(_objFormInfo.EmailSendToControl));
                    break;
            }
        }

        /// <summary>
        /// Sets the properties of the send from controls
        /// </summary>
        private void SetSendFromControls()
        {
            // "1" shows the portal email in a locked box, "2" unlocks the box and turns on its
            // required and format validators, and "3" hides it in favour of the field list
            // preselected from the form record. Values other than these three change nothing.
            switch (lstEmailFromAction.SelectedValue)
            {
                case "1":
                    txtFrom.Enabled = false;
                    txtFrom.Visible = true;
                    txtFrom.Text = PortalSettings.Email;
                    lstEmailSendFromControl.Visible = false;
                    rfvFrom.Enabled = false;
                    revFrom.Enabled = false;
                    lstFromEmailText.Visible = true;
                    lstFromEmailList.Visible = false;
                    break;
                case "2":
                    txtFrom.Enabled = true;
                    txtFrom.Visible = true;
                    lstEmailSendFromControl.Visible = false;
                    rfvFrom.Enabled = true;
                    revFrom.Enabled = true;
                    lstFromEmailText.Visible = true;
                    lstFromEmailList.Visible = false;
                    break;
                case "3":
                    txtFrom.Visible = false;
                    lstEmailSendFromControl.Visible = true;
                    lstEmailSendFromControl.Enabled = true;
                    rfvFrom.Enabled = false;
                    revFrom.Enabled = false;
                    lstFromEmailText.Visible = false;
                    lstFromEmailList.Visible = true;
                    lstEmailSendFromControl.SelectedIndex = lstEmailSendFromControl.Items.IndexOf(lstEmailSendFromControl.Items.FindByValue(_objFormInfo.EmailSendFromControl));
                    break;
            }
        }

        /// <summary>
        /// Sets the properties of the reply to controls
        /// </summary>
        private void SetReplyToControls()
        {
            // "1" locks the reply box without changing its text, "2" locks it and fills in the
            // portal email, "3" unlocks it with required and format checks, and "4" swaps it for
            // the field list preselected from the form record; other values change nothing.
            switch (lstReplyToAction.SelectedValue)
            {
                case "1":
                    txtReplyTo.Enabled = false;
                    txtReplyTo.Visible = true;
                    lstEmailReplyToControl.Visible = false;
                    lblReplyToEmailText.Visible = true;
                    lblReplyToEmailList.Visible = false;
                    rfvReplyTo.Enabled = false;
                    revReplyTo.Enabled = false;
                    break;
                case "2":
                    txtReplyTo.Enabled = false;
                    txtReplyTo.Visible = true;
                    txtReplyTo.Text = PortalSettings.Email;
                    lstEmailReplyToControl.Visible = false;
                    lblReplyToEmailText.Visible = true;
                    lblReplyToEmailList.Visible = false;
                    rfvReplyTo.Enabled = false;
                    revReplyTo.Enabled = false;
                    break;
                case "3":
                    txtReplyTo.Enabled = true;
                    txtReplyTo.Visible = true;
                    lstEmailReplyToControl.Visible = false;
                    lblReplyToEmailText.Visible = true;
                    lblReplyToEmailList.Visible = false;
                    rfvReplyTo.Enabled = true;
                    revReplyTo.Enabled = true;
                    break;
                case "4":
                    txtReplyTo.Visible = false;
                    lstEmailReplyToControl.Visible = true;
                    lstEmailReplyToControl.Enabled = true;
                    lblReplyToEmailText.Visible = false;
                    lblReplyToEmailList.Visible = true;
                    rfvReplyTo.Enabled = false;
                    revReplyTo.Enabled = false;
                    lstEmailReplyToControl.SelectedIndex = lstEmailReplyToControl.Items.IndexOf(lstEmailReplyToControl.Items.FindByValue(_objFormInfo.ReplyToControl));
                    break;
            }
        }

        private void SetSendAddCaptchaToControls()
        {
            // Value "0" shows the character box and "1" the site and secret key boxes; any other
            // value leaves the current state unchanged.
            switch (lstCaptchaTypeList.SelectedValue)
            {
                case "0":
                    ChangeCaptcha(true);
                    break;
                case "1":
                    ChangeCaptcha(false);
                    break;
            }
        }

        // Enable or Disable the appropriate captcha properties
        private void ChangeCaptcha(bool isDefault = true)
        {
            // When isDefault is true the character box and its label are shown and enabled while
            // both key boxes and their labels are hidden; false does the reverse. Only visibility
            // and enabling change, so hidden boxes keep their text and it is still saved.
            txtCaptchaCharacters.Enabled = isDefault;
            txtCaptchaCharacters.Visible = isDefault;
            lblCaptchaCharaters.Visible = isDefault;
            txtSiteKey.Enabled = !isDefault;
            txtSiteKey.Visible = !isDefault;
            lblSiteKey.Visible = !isDefault;
            lblSecretKey.Visible = !isDefault;
            txtSecretKey.Enabled = !isDefault;
            txtSecretKey.Visible = !isDefault;
        }

        /// <summary>
        /// Hides and disables the type list and every captcha detail box with its label; the hidden
        /// controls keep their values, which the save handler still writes.
        /// </summary>
        private void HideCaptchaDetails()
        {
            lstCaptchaTypeList.Enabled = false;
            lstCaptchaTypeList.Visible = false;
            lblCaptchaTypeList.Visible = false;
            txtCaptchaCharacters.Enabled = false;
            txtCaptchaCharacters.Visible = false;
            lblCaptchaCharaters.Visible = false;
            txtSiteKey.Enabled = false;
            txtSiteKey.Visible = false;
            lblSiteKey.Visible = false; ;
            lblSecretKey.Visible = false;
            txtSecretKey.Enabled = false;
            txtSecretKey.Visible = false;
        }
    }
}
