/*
 * Edits a module form's settings: its name, table class, where mail goes to, comes from and
 * replies to, BCC, the CC-me choice, data saving and captcha. Page_Load loads the FormInfo through
 * FormController and parses its XML definition, seeding it from a base form file when it is empty.
 * Those fields are shared with the handlers, so Page_Load must run before them. BindData fills the
 * inputs on the first request only. The three Set…Controls methods switch which inputs and
 * validators are active for each mail action, both on bind and whenever an action list changes,
 * and cmdUpdate_Click copies the inputs back and saves.
 */
using System;
using System.Xml.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.UI.UserControls;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{
	public class FormMasterFormOptions : PortalModuleBase
	{

        #region Controls

        protected LinkButton cmdUpdate;
        protected CheckBox chkSaveData;
        protected TextBox txtTableClass;
        protected DropDownList lstEmailSendAction;
        protected TextBox txtEmailSendTo;
        protected DropDownList lstEmailSendToControl;
        protected TextBox txtFrom;
        protected TextBox txtBCC;
        protected DropDownList lstEmailFromAction;
        protected DropDownList lstEmailSendFromControl;
        protected RequiredFieldValidator rfvEmailSendTo;
        protected LabelControl lblToEmailText;
        protected LabelControl lblToEmailList;
        protected RequiredFieldValidator rfvFrom;
        protected RegularExpressionValidator revFrom;
        protected LabelControl lstFromEmailText;
        protected LabelControl lstFromEmailList;
        protected RequiredFieldValidator rfvFormName;
        protected RegularExpressionValidator revBCC;
        protected Label lblRequired;
        protected DropDownList lstCCMeEmail;
        protected CheckBox chkShowCCMe;
        protected TextBox txtFormName;
        protected CheckBox chkUseCaptcha;
        protected TextBox txtCaptchaCharacters;
        protected DropDownList lstReplyToAction;
        protected LabelControl lblReplyToEmailText;
        protected LabelControl lblReplyToEmailList;
        protected TextBox txtReplyTo;
        protected DropDownList lstEmailReplyToControl;
        protected RequiredFieldValidator rfvReplyTo;
        protected RegularExpressionValidator revReplyTo;
        protected Label lblHeader;
        protected UserControl lblFormName;
        protected UserControl lblTableClass;
        protected UserControl lblSendToAction;
        protected RegularExpressionValidator revEmailSendTo;
        protected UserControl lblSendFromAction;
        protected UserControl lblReplyTo;
        protected UserControl lblCCMeEmail;
        protected UserControl lblBCC;
        protected UserControl lblCaptchaCharaters;
        private object designerPlaceholderDeclaration;

        #endregion

        #region Privates

        /// <summary>
        /// Status messages go to this control, which Page_Load points at the grandparent module
        /// control.
        /// </summary>
        private PortalModuleBase _loaderCtl = null;
        private string strOperationSuccess;
        private FormSettings objFormSettings;
        private FormController objFormCtl = null;
        /// <summary>
        /// It is loaded fresh in each Page_Load and read by BindData, the Set…Controls methods and
        /// cmdUpdate_Click.
        /// </summary>
        private FormInfo objFormInfo = null;
        /// <summary>
        /// This holds the parsed form definition; saving writes it back into FormDefinition
        /// unchanged.
        /// </summary>
        private XDocument xDoc;

        #endregion

        #region Events

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(object sender, System.EventArgs e)
        {
            try
            {
                // This assumes the control sits two levels under a module control. If that
                // ancestor isn't a PortalModuleBase, the cast throws and the catch below reports a
                // load error.
                this.LoaderCtl = (PortalModuleBase) this.Parent.Parent;
                strOperationSuccess = Localization.GetString("OperationSuccess", this.LocalResourceFile);

                objFormSettings = Utility.GetFormSettings(this.ModuleId, 60);
                objFormCtl = new FormController(this.ModuleId);

                objFormInfo = objFormCtl.FormInfo;

                #region Load Default XML

                // A form without a definition gets the base XML from the control's assets folder.
                // It is stored both through UpdateFormDefinition and by saving the FormInfo, so
                // later loads take the Parse branch.
                if (objFormInfo.FormDefinition == string.Empty)
                {
                    xDoc = XDocument.Load(Server.MapPath(this.ControlPath + "assets/xml/BaseForm.xml"));
                    objFormCtl.UpdateFormDefinition(this.ModuleId, xDoc.ToString(), this.UserId);
                    objFormInfo.FormDefinition = xDoc.ToString();
                    objFormCtl.Update(objFormInfo);
                }
                else
                {
                    xDoc = XDocument.Parse(objFormInfo.FormDefinition);
                }
                #endregion

                // Inputs are filled only on the first request. On postbacks they hold the user's
                // values, which a rebind would overwrite.
                if (!(Page.IsPostBack))
                {
                    BindData();
                }

                // AJAX stays on only for user agents containing MSIE on a platform not containing
                // Mac. Every other browser gets it disabled when the framework reports AJAX
                // installed.
                if (!Request.UserAgent.Contains("MSIE") || Request.Browser.Platform.Contains("Mac"))
                {
                    if (DotNetNuke.Framework.AJAX.IsInstalled())
                    {
                        Utility.DisableAjax(this);
                    }
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected void cmdUpdate_Click(System.Object sender, System.EventArgs e)
        {
            try
            {
                // Validators switched off by the Set…Controls methods don't count here, so only
                // the inputs active for the chosen actions are checked.
                if ((Page.IsValid == true))
                {
                    objFormInfo.LastModifiedByID = this.UserId;

                    #region Update Form Settings
                    objFormInfo.FormName = txtFormName.Text;
                    objFormInfo.FromAddress = txtFrom.Text;
                    objFormInfo.BccAddress = txtBCC.Text;
                    objFormInfo.TableClass = txtTableClass.Text;

                    // The list values are the numeric action codes that the Set…Controls switches
                    // test. For example, the value "3" becomes byte 3.
                    objFormInfo.EmailSendAction = Convert.ToByte(lstEmailSendAction.SelectedValue);
                    objFormInfo.EmailFromAction = Convert.ToByte(lstEmailFromAction.SelectedValue);
                    objFormInfo.ReplyToAction = Convert.ToByte(lstReplyToAction.SelectedValue);

                    if (objFormInfo.EmailSendAction == 3)
                    {
                        string[] strEmails = txtEmailSendTo.Text.Replace(" ", "").Split(';');

                        foreach (string strEmail in strEmails)
                        {
                            if (!Utility.ValidateEmailAddressFormat(strEmail))
                            {
                                // The catch below shows this as a red message with the address in
                                // front.
                                throw new ArgumentException((strEmail + " " + Localization.GetString("InvalidEmail", this.LocalResourceFile)));
                            }
                        }
                    }
                    // The box text is stored for every action, so for code 2 it holds the portal
                    // address that SetSendToControls put there.
                    objFormInfo.EmailSendTo = txtEmailSendTo.Text;

                    objFormInfo.EmailSendToControl = lstEmailSendToControl.SelectedValue;
                    objFormInfo.EmailSendFromControl = lstEmailSendFromControl.SelectedValue;

                    objFormInfo.ReplyTo = txtReplyTo.Text;
                    objFormInfo.ReplyToControl = lstEmailReplyToControl.SelectedValue;

                    objFormInfo.SaveData = chkSaveData.Checked;
                    objFormInfo.ShowCcMe = chkShowCCMe.Checked;
                    objFormInfo.EmailCcMeControl = lstCCMeEmail.SelectedValue;

                    objFormInfo.UseCaptcha = chkUseCaptcha.Checked;
                    objFormInfo.CaptchaCharacters = txtCaptchaCharacters.Text;

                    // This writes back the definition that was parsed or seeded in this request's
                    // Page_Load.
                    objFormInfo.FormDefinition = xDoc.ToString();

                    objFormCtl.Update(objFormInfo);
                    #endregion

                    Skin.AddModuleMessage(this.LoaderCtl, strOperationSuccess, ModuleMessage.ModuleMessageType.GreenSuccess);
                }
            }
            catch (ArgumentException exc)
            {
                // This handles the invalid-address exception above and any other ArgumentException
                // in the try block, showing its innermost message.
                Skin.AddModuleMessage(this.LoaderCtl, exc.GetBaseException().Message, ModuleMessage.ModuleMessageType.RedError);
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        /// <summary>
        /// Each action list change reapplies only the matching input layout, leaving the other two
        /// groups as they are.
        /// </summary>
        protected void lstEmailSendAction_SelectedIndexChanged(object sender, EventArgs e)
        {
            SetSendToControls();
        }

        protected void lstEmailFromAction_SelectedIndexChanged(object sender, EventArgs e)
        {
            SetSendFromControls();
        }

        protected void lstReplyTo_SelectedIndexChanged(object sender, EventArgs e)
        {
            SetReplyToControls();
        }

        protected void chkShowCCMe_CheckedChanged(object sender, EventArgs e)
        {
            // The CC-me field list can be used only while the option is checked.
            lstCCMeEmail.Enabled = chkShowCCMe.Checked;
        }

        #endregion

        #region Methods

        private void BindData()
        {
            // When there is no stored form, it starts from an empty FormInfo and records a NewForm
            // flag in ViewState.
            if (objFormInfo == null)
            {
                objFormInfo = new FormInfo();
                this.ViewState.Add("NewForm", "True");
            }

            txtFormName.Text = objFormInfo.FormName;
            txtTableClass.Text = objFormInfo.TableClass;

            // Each list selects the item whose value matches the stored code. When none matches,
            // FindByValue returns null, IndexOf gives -1 and the selection is cleared.
            lstEmailSendAction.SelectedIndex = lstEmailSendAction.Items.IndexOf(lstEmailSendAction.Items.FindByValue(objFormInfo.EmailSendAction.ToString()));
            lstEmailFromAction.SelectedIndex = lstEmailFromAction.Items.IndexOf(lstEmailFromAction.Items.FindByValue(objFormInfo.EmailFromAction.ToString()));
            lstReplyToAction.SelectedIndex = lstReplyToAction.Items.IndexOf(lstReplyToAction.Items.FindByValue(objFormInfo.ReplyToAction.ToString()));

            txtEmailSendTo.Text = objFormInfo.EmailSendTo;
            txtReplyTo.Text = objFormInfo.ReplyTo;

            chkSaveData.Checked = objFormInfo.SaveData;

            chkUseCaptcha.Checked = objFormInfo.UseCaptcha;
            txtCaptchaCharacters.Text = objFormInfo.CaptchaCharacters;

            // An empty stored sender falls back to the portal's email. SetSendFromControls may
            // still overwrite the box when the from action is 1.
            if (objFormInfo.FromAddress == string.Empty)
            {
                txtFrom.Text = base.PortalSettings.Email;
            }
            else
            {
                txtFrom.Text = objFormInfo.FromAddress;
            }
            this.txtBCC.Text = objFormInfo.BccAddress;

            chkShowCCMe.Checked = objFormInfo.ShowCcMe;
            // The field lists must be filled before a saved field is selected in them: here for
            // CC-me, and in the Set…Controls calls below for the other three.
            objFormCtl.BindDynamicControls(lstCCMeEmail, this.ModuleId, false, true, true, true, true);
            lstCCMeEmail.Enabled = objFormInfo.ShowCcMe;
            lstCCMeEmail.SelectedIndex = lstCCMeEmail.Items.IndexOf(lstCCMeEmail.Items.FindByValue(objFormInfo.EmailCcMeControl));

            objFormCtl.BindDynamicControls(lstEmailSendToControl, this.ModuleId, false, true, true, true, true);
            objFormCtl.BindDynamicControls(lstEmailSendFromControl, this.ModuleId, false, true, true, true, true);
            objFormCtl.BindDynamicControls(lstEmailReplyToControl, this.ModuleId, false, true, true, true, true);

            // These run last, so the action lists already hold the stored codes and the field
            // lists are filled.
            SetSendToControls();
            SetSendFromControls();
            SetReplyToControls();
        }

        /// <summary>
        /// Only code 3 makes the address box editable and required. Code 2 refills it with the
        /// portal email each time it runs, and code 1 is the only case that disables BCC.
        /// </summary>
        private void SetSendToControls()
        {
            switch (lstEmailSendAction.SelectedItem.Value)
            {
                case "1":	//Store Email
                    txtEmailSendTo.Enabled = false;
                    txtEmailSendTo.Visible = true;
                    lstEmailSendToControl.Visible = false;
                    rfvEmailSendTo.Enabled = false;
                    lblToEmailText.Visible = true;
                    lblToEmailList.Visible = false;
                    txtBCC.Enabled = false;
                    break;
                case "2":	//Host Email
                    txtEmailSendTo.Enabled = false;
                    txtEmailSendTo.Visible = true;
                    txtEmailSendTo.Text = base.PortalSettings.Email;
                    lstEmailSendToControl.Visible = false;
                    rfvEmailSendTo.Enabled = false;
                    lblToEmailText.Visible = true;
                    lblToEmailList.Visible = false;
                    txtBCC.Enabled = true;
                    break;
                case "3":	//Email
                    txtEmailSendTo.Enabled = true;
                    txtEmailSendTo.Visible = true;
                    lstEmailSendToControl.Visible = false;
                    rfvEmailSendTo.Enabled = true;
                    lblToEmailText.Visible = true;
                    lblToEmailList.Visible = false;
                    txtBCC.Enabled = true;
                    break;
                case "4":	//Email Control
                    // The hidden box's required check is turned off so it can't fail the page, and
                    // the saved form field is selected again in the list.
                    txtEmailSendTo.Visible = false;
                    rfvEmailSendTo.Enabled = false;
                    lstEmailSendToControl.Visible = true;
                    lstEmailSendToControl.Enabled = true;
                    lblToEmailText.Visible = false;
                    lblToEmailList.Visible = true;
                    txtBCC.Enabled = true;
                    lstEmailSendToControl.SelectedIndex = lstEmailSendToControl.Items.IndexOf(lstEmailSendToControl.Items.FindByValue(objFormInfo.EmailSendToControl));
                    break;
            }
        }

        /// <summary>
        /// This numbering is shifted against SetSendToControls, since this list has no store
        /// option. The required and format validators run only for code 2.
        /// </summary>
        private void SetSendFromControls()
        {
            switch (lstEmailFromAction.SelectedValue)
            {
                case "1":	//Host Email
                    txtFrom.Enabled = false;
                    txtFrom.Visible = true;
                    // This replaces whatever BindData put in the box, so while code 1 is chosen a
                    // saved custom sender no longer shows and is overwritten on save.
                    txtFrom.Text = base.PortalSettings.Email;
                    lstEmailSendFromControl.Visible = false;
                    rfvFrom.Enabled = false;
                    revFrom.Enabled = false;
                    lstFromEmailText.Visible = true;
                    lstFromEmailList.Visible = false;
                    break;
                case "2":	//Email
                    txtFrom.Enabled = true;
                    txtFrom.Visible = true;
                    lstEmailSendFromControl.Visible = false;
                    rfvFrom.Enabled = true;
                    revFrom.Enabled = true;
                    lstFromEmailText.Visible = true;
                    lstFromEmailList.Visible = false;
                    break;
                case "3":	//Email Control
                    txtFrom.Visible = false;
                    lstEmailSendFromControl.Visible = true;
                    lstEmailSendFromControl.Enabled = true;
                    rfvFrom.Enabled = false;
                    revFrom.Enabled = false;
                    lstFromEmailText.Visible = false;
                    lstFromEmailList.Visible = true;

                    lstEmailSendFromControl.SelectedIndex = lstEmailSendFromControl.Items.IndexOf(lstEmailSendFromControl.Items.FindByValue(objFormInfo.EmailSendFromControl));
                    break;
            }
        }

        /// <summary>
        /// The layout rules match SetSendToControls: validators are active only for code 3, code 2
        /// fills in the portal email, and code 4 shows the field list with the saved ReplyToControl
        /// selected.
        /// </summary>
        private void SetReplyToControls()
        {
            switch (lstReplyToAction.SelectedValue)
            {
                case "1":	//Store Email
                    // For code 1 the box is read-only and keeps the text loaded by BindData.
                    txtReplyTo.Enabled = false;
                    txtReplyTo.Visible = true;
                    lstEmailReplyToControl.Visible = false;
                    lblReplyToEmailText.Visible = true;
                    lblReplyToEmailList.Visible = false;
                    rfvReplyTo.Enabled = false;
                    revReplyTo.Enabled = false;
                    break;
                case "2":	//Host Email
                    txtReplyTo.Enabled = false;
                    txtReplyTo.Visible = true;
                    txtReplyTo.Text = base.PortalSettings.Email;
                    lstEmailReplyToControl.Visible = false;
                    lblReplyToEmailText.Visible = true;
                    lblReplyToEmailList.Visible = false;
                    rfvReplyTo.Enabled = false;
                    revReplyTo.Enabled = false;
                    break;
                case "3":	//Email
                    txtReplyTo.Enabled = true;
                    txtReplyTo.Visible = true;
                    lstEmailReplyToControl.Visible = false;
                    lblReplyToEmailText.Visible = true;
                    lblReplyToEmailList.Visible = false;
                    rfvReplyTo.Enabled = true;
                    revReplyTo.Enabled = true;
                    break;
                case "4":	//Email Control
                    txtReplyTo.Visible = false;
                    lstEmailReplyToControl.Visible = true;
                    lstEmailReplyToControl.Enabled = true;
                    lblReplyToEmailText.Visible = false;
                    lblReplyToEmailList.Visible = true;
                    rfvReplyTo.Enabled = false;
                    revReplyTo.Enabled = false;

                    lstEmailReplyToControl.SelectedIndex = lstEmailReplyToControl.Items.IndexOf(lstEmailReplyToControl.Items.FindByValue(objFormInfo.ReplyToControl));
                    break;
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// This returns the control itself until Page_Load or another caller assigns a different
        /// one.
        /// </summary>
        public PortalModuleBase LoaderCtl
        {
            get
            {
                if (_loaderCtl == null)
                    _loaderCtl = this;

                return _loaderCtl;
            }
            set
            {
                _loaderCtl = value;
            }
        }

        #endregion

    }

}
