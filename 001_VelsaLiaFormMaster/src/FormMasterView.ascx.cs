/*
 * Renders a module's form on every request and processes its submission. Page_Init has the
 * FormController build the controls into pnlForm, either flat or as one fieldset per wizard page.
 * It then adds the captcha, the calculation scripts and a submit button, and wires every form
 * button to cmdSubmit_Click. Page_Load hides the form from survey repeats and, on postback,
 * switches off the validators listed as disabled by field rules. cmdSubmit_Click validates, has
 * the FormDataController turn the posted controls into one XML result, and feeds that XDocument
 * through registration, notification mail, auto-response, silent post and redirect. The fields set
 * in Page_Init are shared by all later steps, so Init must run first.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using Attachment = System.Net.Mail.Attachment;
using System.Text;
using System.Web.Script.Serialization;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Xsl;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.Mail;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.UI.WebControls;
using VelsaLia.FormMaster.Business;

#endregion

namespace VelsaLia.FormMaster
{
    /// <summary>
    /// The module's view: the visitor's form, built by the FormController, and on submit the post saved by the
    /// FormDataController and handed on as the module's settings say (mail, auto-response, registration,
    /// silent post, redirect).
    /// </summary>
    public class FormMasterView : PortalModuleBase
    {
        // The hidden field the FormController fills with the validators its field rules switched off.
        private const string DisabledValidatorsId = "ctl_ceb1ad59b2864732a1e4814ab87a5360";

        /// <summary>
        /// Built in Page_Init on every request; every later step reads its FormInfo, Pages and
        /// FormButtons from it.
        /// </summary>
        private FormController _objFormCtl;
        /// <summary>
        /// Module settings read in Page_Init; they choose the layout, the captcha kind and each
        /// action taken after a submit.
        /// </summary>
        private FormSettings _objFormSettings;
        /// <summary>
        /// Set only when the form uses the default captcha; CaptchaIsValid reads it only under that
        /// same condition.
        /// </summary>
        private CaptchaControl _captcha;
        /// <summary>
        /// Client ids of the validators turned off by field rules. It starts empty and is refilled
        /// in Page_Load on postback, then handed to GetFormResults with the post.
        /// </summary>
        private List<string> _disabledValidators = new List<string>();

        /// <summary>
        /// Container for every generated control; each recursive control search below starts from
        /// it.
        /// </summary>
        protected Panel pnlForm;

        #region Event Handlers

        /// <summary>
        /// Builds the whole control tree in Init so the dynamic controls exist on every request,
        /// postbacks included, before ASP.NET restores their posted values and raises the buttons'
        /// click events.
        /// </summary>
        private void Page_Init(object sender, EventArgs e)
        {
            _objFormSettings = Utility.GetFormSettings(ModuleId);
            _objFormCtl = new FormController(ModuleId);
            FormInfo objFormInfo = _objFormCtl.FormInfo;
            // With no form defined nothing is built; Page_Load then hides the empty panel.
            if (objFormInfo == null)
            {
                return;
            }

            DotNetNuke.Framework.jQuery.RequestRegistration();
            // A single page is rendered straight into the panel; more pages each become a fieldset
            // step for the wizard script.
            if (_objFormCtl.Pages.Count == 1)
            {
                CreateForm(pnlForm);
            }
            else
            {
                RegisterScript("PELNEREL_wizard", "assets/js/jquery-formToWizard.js");
                pnlForm.CssClass = string.Format("C5SLLC_wizard_{0}", objFormInfo.FormID);
                HtmlInputHidden hdnWzrdStart = new HtmlInputHidden { ID = "hdnWzrdStart", Value = "0" };
                hdnWzrdStart.Attributes.Add("class", string.Format("DRAMETEC_wzrdstart_{0}", objFormInfo.FormID));
                pnlForm.Controls.Add(hdnWzrdStart);
                foreach (FormPageInfo oFormPageInfo in _objFormCtl.Pages)
                {
                    // CurrentPage must be set before CreateForm, which reads it to find this
                    // page's header cell and heading.
                    objFormInfo.CurrentPage = oFormPageInfo;
                    // The step id carries the page number, so page 2 becomes C5SLLC_Step2.
                    HtmlGenericControl fsStep = new HtmlGenericControl("fieldset") { ID = "C5SLLC_Step" + oFormPageInfo.PageNum };
                    HtmlGenericControl legend = new HtmlGenericControl("legend") { InnerText = oFormPageInfo.ShortName };
                    legend.Attributes.Add("class", _objFormSettings.WizardLegendClass);
                    fsStep.Controls.Add(legend);
                    if (oFormPageInfo.UseTitle)
                    {
                        HtmlGenericControl title = new HtmlGenericControl("div") { InnerHtml = oFormPageInfo.Title };
                        title.Attributes.Add("class", "frmwizardheader " + _objFormSettings.WizardStepTitleClass);
                        fsStep.Controls.Add(title);
                    }
                    pnlForm.Controls.Add(fsStep);
                    CreateForm(fsStep);
                }
                _objFormCtl.SetWizardCallScripts(pnlForm);
            }

            // Only the default captcha needs a server control; the reCAPTCHA answer is checked
            // over the network in CaptchaIsValid.
            if (objFormInfo.UseCaptcha && _objFormSettings.CaptchaType == CaptchaType.DefaultCaptcha)
            {
                // CaptchaScript.txt moves the holder into the form's captcha cell
                Panel captchaHolder = new Panel { CssClass = "C5SCaptchaHolder" };
                captchaHolder.Style.Add("display", "none");
                _captcha = new CaptchaControl { ID = "cpt_FormMaster_" + ModuleId, CaptchaWidth = Unit.Pixel(130), CaptchaHeight = Unit.Pixel(40), CssClass = "Normal" };
                // An empty per-form character set falls back to the shared resource string.
                _captcha.CaptchaChars = string.IsNullOrEmpty(objFormInfo.CaptchaCharacters) ? Localization.GetString("CaptchaCharaters", Utility.GetSharedResourceFile()) : objFormInfo.CaptchaCharacters;
                _captcha.Text = Localization.GetString("CaptchaText", Utility.GetSharedResourceFile());
                _captcha.ErrorMessage = Localization.GetString("CaptchaErrorMsg", Utility.GetSharedResourceFile());
                _captcha.ErrorStyle.CssClass = "NormalRed";
                captchaHolder.Controls.Add(_captcha);
                pnlForm.Controls.Add(captchaHolder);
            }

            // The calculation plugin is included only for forms that have calculated fields.
            if (_objFormCtl.HasCalculation)
            {
                RegisterScript("PELNEREL_calx", "assets/js/jquery-calx-1.1.8.js");
                _objFormCtl.GenerateCalxScripts(pnlForm, pnlForm);
            }

            // A form with no designer buttons gets a generated finish button. AddSubmitButton adds
            // it to FormButtons, so it must run before the loop below.
            if (_objFormCtl.FormButtons.Count == 0)
            {
                AddSubmitButton();
            }
            foreach (WebControl button in _objFormCtl.FormButtons)
            {
                // Each button gets a class tagged with the form id, so FormID 7 adds
                // DRAMETEC_cmdSubmit_7. Trim drops the leading space when the button had no class
                // of its own.
                button.CssClass = (button.CssClass + string.Format(" DRAMETEC_cmdSubmit_{0}", objFormInfo.FormID)).Trim();
                ((IButtonControl)button).Click += cmdSubmit_Click;
            }

            // The list is materialised so it can be walked twice: once to disable and once to test
            // for enabled inputs.
            List<HtmlInputFile> uploads = Utility.GetChildsRecursive(pnlForm).OfType<HtmlInputFile>().ToList();
            foreach (HtmlInputFile upload in uploads)
            {
                // anonymous visitors upload only when the settings allow it
                upload.Disabled = upload.Disabled || (UserId < 0 && !_objFormSettings.AllowAnonUploads);
            }
            // The form switches to multipart only if at least one upload stays enabled, because
            // browsers post file contents only with that encoding.
            if (uploads.Any(u => !u.Disabled))
            {
                Page.Form.Enctype = "multipart/form-data";
            }
        }

        private void Page_Load(object sender, EventArgs e)
        {
            // Init built nothing for a missing form, so the panel is hidden and nothing else runs.
            if (_objFormCtl.FormInfo == null)
            {
                pnlForm.Visible = false;
                return;
            }
            // A first request only needs the survey check; validator state matters only when there
            // is a post.
            if (!Page.IsPostBack)
            {
                if (HasPosted())
                {
                    pnlForm.Visible = false;
                    Skin.AddModuleMessage(this, Localization.GetString("SurveyPosted", LocalResourceFile), ModuleMessage.ModuleMessageType.BlueInfo);
                }
                return;
            }

            // switch off the validators the field rules switched off in the browser
            HtmlInputHidden hdnDisabled = Utility.GetChildsRecursive(pnlForm).OfType<HtmlInputHidden>().FirstOrDefault(c => c.ID == DisabledValidatorsId);
            // The hidden field's value is used when the field exists; otherwise the session item
            // is used, and with neither the list is empty.
            string disabled = hdnDisabled != null ? hdnDisabled.Value
                : Utility.SessionItemExists("DisabledRuleValidators") ? Utility.GetSessionItem<string>("DisabledRuleValidators") : string.Empty;
            // Empty entries are dropped, so "a,,b" gives a and b; a null value gives an empty
            // list.
            _disabledValidators = (disabled ?? string.Empty).Split(',').Where(s => s != string.Empty).ToList();
            foreach (BaseValidator validator in Utility.GetChildsRecursive(pnlForm).OfType<BaseValidator>())
            {
                // This runs in Load, before the click handler, so Page.Validate there skips the
                // listed validators. Every validator not listed is set back to enabled.
                validator.Enabled = !_disabledValidators.Contains(validator.ClientID);
            }
        }

        /// <summary>
        /// Runs the submit steps in a fixed order: survey check, validation, captcha, save, then
        /// each follow-up action the settings switch on. A failed check returns before anything is
        /// saved.
        /// </summary>
        protected void cmdSubmit_Click(object sender, EventArgs e)
        {
            string redirectUrl = null;
            try
            {
                // Page_Load checks survey repeats only on first requests, so a postback by a user
                // who already posted is stopped here.
                if (HasPosted())
                {
                    Skin.AddModuleMessage(this, Localization.GetString("SurveyPosted", LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                    return;
                }
                // Only the form's own validation group is checked, so other modules' validators on
                // the page do not block the post.
                Page.Validate(_objFormCtl.FormInfo.ValidationGroup);
                if (!Page.IsValid)
                {
                    return;
                }
                // The captcha is checked after field validation, so an invalid form reports its
                // field errors first.
                if (!CaptchaIsValid())
                {
                    Skin.AddModuleMessage(this, Localization.GetString("CaptchaErrorMsg", Utility.GetSharedResourceFile()), ModuleMessage.ModuleMessageType.YellowWarning);
                    return;
                }

                FormDataController dc = new FormDataController();
                // The returned XDocument is the single input to every later step; nothing after
                // this reads the controls' answers directly.
                XDocument oFormResult = dc.GetFormResults(ModuleId, pnlForm, ControlPath, _disabledValidators, PortalId, UserId);
                // A missing FormDataID attribute yields 0. Then the notification gets no direct
                // link and no stored files can be matched for attaching.
                int formDataId = Convert.ToInt32((string)oFormResult.Root.Attribute("FormDataID") ?? "0");

                if (_objFormSettings.RegisterUser)
                {
                    RegisterUser(oFormResult);
                }
                // The notification must run before the deletion below, because it attaches the
                // upload copies by their AttachPath.
                SendNotification(oFormResult, formDataId);
                // the copies of uploads saved for attaching are not kept
                foreach (XElement xAttachPath in oFormResult.Descendants("AttachPath"))
                {
                    File.Delete(xAttachPath.Value);
                }
                if (_objFormSettings.SendAutoResponder)
                {
                    SendAutoResponse(oFormResult);
                }
                if (!string.IsNullOrEmpty(_objFormSettings.SilentPostUrl))
                {
                    // PostParams holds the fields set to be sent by post; QParams below holds
                    // those sent in the query string.
                    SilentPost(oFormResult.Root.Element("PostParams").Value);
                }

                redirectUrl = GetRedirectUrl(oFormResult.Root.Element("QParams").Value);
                // With no redirect configured, the form is hidden and a success message takes its
                // place.
                if (redirectUrl == null)
                {
                    pnlForm.Visible = false;
                    Skin.AddModuleMessage(this, Localization.GetString("PostSuccess", LocalResourceFile), ModuleMessage.ModuleMessageType.GreenSuccess);
                }
            }
            catch (IOException ioexc)
            {
                // An IOException anywhere in the chain shows its message to the visitor as a
                // warning, and the remaining steps are skipped.
                Skin.AddModuleMessage(this, ioexc.Message, ModuleMessage.ModuleMessageType.YellowWarning);
            }
            catch (Exception exc)
            {
                // Any other failure goes to the platform's module exception handling instead of a
                // plain message.
                Exceptions.ProcessModuleLoadException(this, exc);
            }
            // The redirect is outside the try because Response.Redirect with endResponse true
            // aborts the request's thread, and the catch-all above would otherwise treat that as
            // an error. It is reached only when every step succeeded.
            if (redirectUrl != null)
            {
                Response.Redirect(redirectUrl, true);
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Builds one page into the given container, using the responsive or the table layout as
        /// the settings choose.
        /// </summary>
        private void CreateForm(Control container)
        {
            if (_objFormSettings.ResponsiveLayout)
            {
                _objFormCtl.CreateFormRwd(ModuleId, container, false);
            }
            else
            {
                _objFormCtl.CreateForm(ModuleId, container, false);
            }
            // the page's heading (FormHeadingEdit) into the header cell the FormController leaves empty
            Control headerCell = Utility.GetChildsRecursive(container).FirstOrDefault(c => c.ID == "tdFormMasterHeaderCell" + _objFormCtl.FormInfo.CurrentPage.PageNum);
            // The heading is the Heading element of the current page's PageData. It is added as a
            // literal without encoding, so its markup renders as written.
            XElement xHeading = XDocument.Parse(_objFormCtl.FormInfo.CurrentPage.PageData).Root.Element("Heading");
            if (headerCell != null && xHeading != null)
            {
                headerCell.Controls.Add(new LiteralControl(xHeading.Value));
            }
        }

        /// <summary>
        /// The wizard's finish button (the responsive layout leaves the designer's buttons out of a form of more
        /// than one page), put into the last page's default submit cell; also for a form without a button.
        /// </summary>
        private void AddSubmitButton()
        {
            // An empty finish text falls back to the local resource string cmdSubmit.
            string text = string.IsNullOrEmpty(_objFormSettings.WizardFinishText) ? Localization.GetString("cmdSubmit", LocalResourceFile) : _objFormSettings.WizardFinishText;
            WebControl button;
            // The button kind follows the wizard settings; an ImageButton gets a null ImageUrl
            // when the image id does not resolve.
            switch (_objFormSettings.WizardButtonType)
            {
                case Business.ButtonType.LinkButton:
                    button = new LinkButton { Text = text, ValidationGroup = _objFormCtl.FormInfo.ValidationGroup };
                    break;
                case Business.ButtonType.ImageButton:
                    button = new ImageButton { AlternateText = text, ImageUrl = GetFileUrl(_objFormSettings.WizardFinishNextImage), ValidationGroup = _objFormCtl.FormInfo.ValidationGroup };
                    break;
                default:
                    button = new Button { Text = text, ValidationGroup = _objFormCtl.FormInfo.ValidationGroup };
                    break;
            }
            button.ID = "cmdSubmit";
            button.CssClass = _objFormSettings.WizardButtonClass;
            // The cell id ends with the page count, so a three-page form looks for
            // tdDefaultSubmitButton3; a single-page form looks for tdDefaultSubmitButton1.
            Control cell = Utility.GetChildsRecursive(pnlForm).FirstOrDefault(c => c.ID == "tdDefaultSubmitButton" + _objFormCtl.Pages.Count);
            if (cell != null)
            {
                // The row around the cell is made visible so the button shows.
                cell.Parent.Visible = true;
                cell.Controls.Add(button);
            }
            else
            {
                // With no default cell, the button goes at the end of the panel.
                pnlForm.Controls.Add(button);
            }
            // Registering the button lets the loop in Page_Init tag it and wire its click.
            _objFormCtl.FormButtons.Add(button);
        }

        /// <summary>The address of a portal file by its id (as the host's URL control stores it), or null.</summary>
        private string GetFileUrl(string fileIdText)
        {
            int fileId;
            // A non-numeric id, or an id with no file, gives null. For example, "42" looks up file
            // 42 and yields the home directory plus that file's folder and name.
            IFileInfo objFile = int.TryParse(fileIdText, out fileId) ? FileManager.Instance.GetFile(fileId) : null;
            return objFile == null ? null : PortalSettings.HomeDirectory + objFile.Folder + objFile.FileName;
        }

        private void RegisterScript(string key, string file)
        {
            // The key makes a second registration of the same script on the page a no-op.
            Page.ClientScript.RegisterClientScriptInclude(GetType(), key, ResolveUrl(ControlPath + file));
        }

        /// <summary>In survey mode a signed-in user posts once.</summary>
        private bool HasPosted()
        {
            // UserId > 0 leaves anonymous visitors out, so they can post any number of times.
            return _objFormSettings.InSurveyMode && UserId > 0 && _objFormCtl.HasUserPosted(ModuleId, UserId);
        }

        private bool CaptchaIsValid()
        {
            // Forms without a captcha always pass.
            if (!_objFormCtl.FormInfo.UseCaptcha)
            {
                return true;
            }
            if (_objFormSettings.CaptchaType == CaptchaType.DefaultCaptcha)
            {
                return _captcha.IsValid;
            }
            // the reCAPTCHA answer is checked by the verify address the host's web.config names
            using (WebClient client = new WebClient())
            {
                // The verify request sends the module's secret key, the widget's response and the
                // visitor's address as form fields.
                NameValueCollection values = new NameValueCollection();
                values.Add("secret", _objFormSettings.SecretKey);
                // A post without the widget's field sends an empty response instead of null.
                values.Add("response", Request.Form["g-recaptcha-response"] ?? string.Empty);
                values.Add("remoteip", Request.UserHostAddress);
                string answer = Encoding.UTF8.GetString(client.UploadValues(ConfigurationManager.AppSettings["VelsaLia.FormMaster.ReCaptchaVerifyUrl"], values));
                Dictionary<string, object> result = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(answer);
                // Only a JSON boolean true counts; a missing key, false or a string "true" all
                // fail.
                return result.ContainsKey("success") && true.Equals(result["success"]);
            }
        }

        /// <summary>The answer(s) of a field of the post, by the field's control id.</summary>
        private static string GetAnswer(XDocument oFormResult, string controlId)
        {
            // The first Field whose ID attribute matches is used; several answers are joined, so
            // "Red" and "Blue" give "Red,Blue". An unknown id gives an empty string.
            XElement xField = oFormResult.Descendants("Field").FirstOrDefault(f => (string)f.Attribute("ID") == controlId);
            return xField == null ? string.Empty : string.Join(",", xField.Elements("Answers").Elements("Answer").Select(a => a.Value));
        }

        /// <summary>Replaces each [ARToken] of the post's fields by the field's answer.</summary>
        private static string ReplaceTokens(XDocument oFormResult, string text, bool html)
        {
            // Only Answers elements that carry an ARToken take part; each field's token is
            // replaced wherever it occurs in the text.
            foreach (XElement xAnswers in oFormResult.Descendants("Answers").Where(a => a.Element("ARToken") != null))
            {
                string value = string.Join(",", xAnswers.Elements("Answer").Select(a => a.Value));
                // In HTML mode the answer is encoded, so a token [Company] with the answer "A&B"
                // becomes "A&amp;B"; in text mode it goes in unchanged.
                text = text.Replace("[" + xAnswers.Element("ARToken").Value + "]", html ? System.Web.HttpUtility.HtmlEncode(value) : value);
            }
            return text;
        }

        private void RegisterUser(XDocument oFormResult)
        {
            // Every account field is taken from the post through the field ids chosen in the
            // settings; an unmapped or missing field gives an empty value.
            UserInfo objUser = new UserInfo
            {
                PortalID = PortalId,
                Username = GetAnswer(oFormResult, _objFormSettings.UserNameField),
                FirstName = GetAnswer(oFormResult, _objFormSettings.FirstNameField),
                LastName = GetAnswer(oFormResult, _objFormSettings.LastNameField),
                Email = GetAnswer(oFormResult, _objFormSettings.EmailField)
            };
            objUser.Membership.Password = GetAnswer(oFormResult, _objFormSettings.PasswordField);
            // The account is approved at once, so the new user can sign in without an approval
            // step.
            objUser.Membership.Approved = true;
            UserCreateStatus status = UserController.CreateUser(ref objUser);
            // On failure the create status is shown in the message and no roles are assigned.
            if (status != UserCreateStatus.Success)
            {
                Skin.AddModuleMessage(this, string.Format(Localization.GetString("FailedRegistration", LocalResourceFile), status), ModuleMessage.ModuleMessageType.YellowWarning);
                return;
            }
            RoleController objRoles = new RoleController();
            // Role names are used exactly as split by comma, spaces included; names that match no
            // role are skipped.
            foreach (string roleName in _objFormSettings.UserRoles.Split(','))
            {
                RoleInfo objRole = objRoles.GetRoleByName(PortalId, roleName);
                if (objRole != null)
                {
                    objRoles.AddUserRole(PortalId, objUser.UserID, objRole.RoleID, Null.NullDate);
                }
            }
        }

        private void SendNotification(XDocument oFormResult, int formDataId)
        {
            FormInfo objFormInfo = _objFormCtl.FormInfo;
            string mailTo;
            // The recipient is the portal address, the form's fixed address, or the answer of the
            // chosen field. Any other action sends no notification at all.
            switch (objFormInfo.EmailSendAction)
            {
                case FormInfo.SendActions.Always:
                    mailTo = PortalSettings.Email;
                    break;
                case 3:
                    mailTo = objFormInfo.EmailSendTo;
                    break;
                case FormInfo.SendActions.UseForm:
                    mailTo = GetAnswer(oFormResult, objFormInfo.EmailSendToControl);
                    break;
                default:
                    return;
            }
            // From-action 1 takes the portal address, 3 takes a field's answer, and any other
            // value takes the form's FromAddress; an empty result falls back to the portal
            // address.
            string mailFrom = objFormInfo.EmailFromAction == 1 ? PortalSettings.Email
                : objFormInfo.EmailFromAction == 3 ? GetAnswer(oFormResult, objFormInfo.EmailSendFromControl) : objFormInfo.FromAddress;
            if (string.IsNullOrEmpty(mailFrom))
            {
                mailFrom = PortalSettings.Email;
            }
            string replyTo = string.Empty;
            // Reply-to is the signed-in user's address, the portal's, a fixed one, or a field's
            // answer; any other value leaves it empty.
            switch (objFormInfo.ReplyToAction)
            {
                case 1:
                    replyTo = UserInfo.Email;
                    break;
                case 2:
                    replyTo = PortalSettings.Email;
                    break;
                case 3:
                    replyTo = objFormInfo.ReplyTo;
                    break;
                case 4:
                    replyTo = GetAnswer(oFormResult, objFormInfo.ReplyToControl);
                    break;
            }
            CheckBox chkCcMe = Utility.GetChildsRecursive(pnlForm).OfType<CheckBox>().FirstOrDefault(c => c.ID == "chkCcMe");
            // The copy goes to the address field only when the form shows the copy-me box and the
            // visitor ticked it.
            string cc = objFormInfo.ShowCcMe && chkCcMe != null && chkCcMe.Checked ? GetAnswer(oFormResult, objFormInfo.EmailCcMeControl) : string.Empty;

            string subject = objFormInfo.FormName;
            // With field subjects on, a form named "Contact" and a subject answer "Ann" give
            // "Contact - Ann" when appending, or just "Ann" otherwise.
            if (_objFormSettings.UseFieldForSubject)
            {
                string fieldSubject = GetAnswer(oFormResult, _objFormSettings.SubjectFieldValue);
                // A second subject field of "0" or empty means none; otherwise the two answers are
                // joined with a space.
                if (!string.IsNullOrEmpty(_objFormSettings.SubjectFieldValue2) && _objFormSettings.SubjectFieldValue2 != "0")
                {
                    fieldSubject = (fieldSubject + " " + GetAnswer(oFormResult, _objFormSettings.SubjectFieldValue2)).Trim();
                }
                subject = _objFormSettings.AppendToSubject ? subject + " - " + fieldSubject : fieldSubject;
            }

            // Multipart mail carries an HTML part, so it needs the HTML body too.
            bool html = _objFormSettings.SendHtmlEmail || _objFormSettings.SendMultipart;
            // The body works on a copy, so removing rule-hidden fields does not change
            // oFormResult, which the attachments and the later steps still read.
            XDocument oMailResult = new XDocument(oFormResult);
            if (_objFormSettings.ExcludeFieldsHiddenByFieldRulesInEmails)
            {
                oMailResult.Descendants("Field").Where(f => f.Attribute("DisabledByFieldRule") != null).Remove();
            }
            string body = GetMailBody(oMailResult, html);
            if (_objFormSettings.DataDirectLink && formDataId > 0)
            {
                // The link opens this post's report view, built from the request's scheme and host
                // plus the module's dispatcher route.
                string link = Request.Url.GetLeftPart(UriPartial.Authority) + Globals.NavigateURL(TabId, "", "ctl=Dispatcher", "mid=" + ModuleId, "mctl=report", "fdid=" + formDataId);
                body += html ? string.Format("<p><a href=\"{0}\">{0}</a></p>", System.Web.HttpUtility.HtmlEncode(link)) : Environment.NewLine + link + Environment.NewLine;
            }

            List<Attachment> attachments = new List<Attachment>();
            // Attachments come from the full result: a file copied to disk is attached by its
            // path, otherwise the stored file data is looked up by this post's id.
            foreach (XElement xAttach in oFormResult.Descendants("AttachFile"))
            {
                if (xAttach.Element("AttachPath") != null)
                {
                    attachments.Add(new Attachment(xAttach.Element("AttachPath").Value) { Name = xAttach.Element("FileName").Value });
                }
                else
                {
                    int fileDataId = Convert.ToInt32(xAttach.Element("FileDataId").Value);
                    FormFileDataInfo objFile = new FormFileDataController().GetByFormData(formDataId).FirstOrDefault(f => f.FileDataId == fileDataId);
                    if (objFile != null)
                    {
                        attachments.Add(new Attachment(new MemoryStream(objFile.FileData), objFile.OrigFileName));
                    }
                }
            }

            // Multipart takes precedence over HTML, and HTML over plain text.
            string result = Mail.SendMail(mailFrom, mailTo, cc, objFormInfo.BccAddress, replyTo, MailPriority.Normal, subject,
                _objFormSettings.SendMultipart ? MailFormat.Multipart : html ? MailFormat.Html : MailFormat.Text, GetEncoding(), body, attachments, "", "", "", "", false);
            // A non-empty result is an error text; it is shown as a warning while the rest of the
            // submit goes on.
            if (!string.IsNullOrEmpty(result))
            {
                Skin.AddModuleMessage(this, Localization.GetString("FailedEmail", LocalResourceFile) + " " + result, ModuleMessage.ModuleMessageType.YellowWarning);
            }
        }

        /// <summary>The notification's body, as the template type says: an XSLT, a text template or the custom template.</summary>
        private string GetMailBody(XDocument oFormResult, bool html)
        {
            // XSL transforms the result XML; Custom fills the form's own template; anything else
            // fills a file template from the Templates folder.
            switch (_objFormSettings.TemplateType)
            {
                case TemplateType.XSL:
                    string xsltName = html ? "EmailSendHtml.xslt" : "EmailSend.xslt";
                    // A custom XSLT is looked up per portal and module, so portal 0, module 12
                    // with HTML uses assets/xslt/0/12/EmailSendHtml.xslt.
                    string xsltPath = _objFormSettings.UseCustomXslt ? string.Format("assets/xslt/{0}/{1}/{2}", PortalId, ModuleId, xsltName) : "assets/xslt/" + xsltName;
                    XslCompiledTransform oTransform = new XslCompiledTransform();
                    oTransform.Load(Server.MapPath(ControlPath + xsltPath));
                    using (StringWriter oWriter = new StringWriter())
                    {
                        oTransform.Transform(oFormResult.CreateReader(), null, oWriter);
                        return oWriter.ToString();
                    }
                case TemplateType.Custom:
                    // The form definition's CustomTemplate is used first, then the first page's;
                    // with neither, the body is empty.
                    XElement xTemplate = XDocument.Parse(_objFormCtl.FormInfo.FormDefinition).Root.Element("CustomTemplate")
                        ?? XDocument.Parse(_objFormCtl.Pages[0].PageData).Root.Element("CustomTemplate");
                    return ReplaceTokens(oFormResult, xTemplate == null ? string.Empty : Server.HtmlDecode(xTemplate.Value), html);
                default:
                    // Templates/[portal/]name/Email.html or Email.txt: [FORMNAME], [DATE], [FIELDS] and the fields' tokens
                    string templateFolder = ControlPath + "Templates/" + PortalId + "/";
                    // A per-portal Templates folder, when it exists, takes precedence over the
                    // shared one.
                    if (!Directory.Exists(Server.MapPath(templateFolder)))
                    {
                        templateFolder = ControlPath + "Templates/";
                    }
                    string templateName = string.IsNullOrEmpty(_objFormSettings.TextTemplate) ? "Default" : _objFormSettings.TextTemplate;
                    string template = File.ReadAllText(Server.MapPath(templateFolder + templateName + (html ? "/Email.html" : "/Email.txt")));
                    StringBuilder fields = new StringBuilder();
                    foreach (XElement xField in oFormResult.Descendants("Field"))
                    {
                        string question = xField.Element("Question").Value.Replace("_", " ");
                        string answer = string.Join(", ", xField.Elements("Answers").Elements("Answer").Select(a => a.Value));
                        // Each field becomes a table row with encoded question and answer in HTML,
                        // or a "Question: answer" line in text; underscores in questions become
                        // spaces.
                        fields.Append(html ? string.Format("<tr><td>{0}</td><td>{1}</td></tr>", System.Web.HttpUtility.HtmlEncode(question), System.Web.HttpUtility.HtmlEncode(answer))
                            : question + ": " + answer + Environment.NewLine);
                    }
                    // [DATE] takes the result's Date attribute as stored; the field tokens are
                    // filled after these fixed placeholders.
                    template = template.Replace("[FORMNAME]", _objFormCtl.FormInfo.FormName).Replace("[DATE]", (string)oFormResult.Root.Attribute("Date")).Replace("[FIELDS]", fields.ToString());
                    return ReplaceTokens(oFormResult, template, html);
            }
        }

        /// <summary>The mail's encoding as the settings' EmailEncoding names it (null: the mail's default).</summary>
        private Encoding GetEncoding()
        {
            // The setting's numeric value indexes this array, so 0 leaves the encoding to the mail
            // default and 1 gives UTF-8; the order must match the setting's values.
            Encoding[] encodings = { null, Encoding.UTF8, Encoding.UTF7, Encoding.Unicode, Encoding.ASCII, Encoding.UTF32, Encoding.BigEndianUnicode };
            return encodings[(int)_objFormSettings.Encoding];
        }

        private void SendAutoResponse(XDocument oFormResult)
        {
            // With no address in the chosen field there is nobody to answer, so nothing is sent.
            string mailTo = GetAnswer(oFormResult, _objFormSettings.AutoRespToField);
            if (string.IsNullOrEmpty(mailTo))
            {
                return;
            }
            XElement xAutoResponse = XDocument.Parse(_objFormCtl.FormInfo.FormDefinition).Root.Element("AutoResponse");
            // The auto-response is always sent as HTML, so its tokens are HTML-encoded.
            string body = ReplaceTokens(oFormResult, xAutoResponse == null ? string.Empty : Server.HtmlDecode(xAutoResponse.Value), true);
            string attachmentUrl = GetFileUrl(_objFormSettings.ARAttachment);
            // The attachment setting holds a file id; it is resolved to a URL and then to a disk
            // path, and an unresolved id sends no attachment.
            List<Attachment> attachments = attachmentUrl == null ? new List<Attachment>() : new List<Attachment> { new Attachment(Server.MapPath(attachmentUrl)) };
            string result = Mail.SendMail(_objFormSettings.AutoRespFromEmail, mailTo, "", "", "", MailPriority.Normal, _objFormSettings.AutoRespSubject,
                MailFormat.Html, GetEncoding(), body, attachments, "", "", "", "", false);
            if (!string.IsNullOrEmpty(result))
            {
                Skin.AddModuleMessage(this, Localization.GetString("FailedEmail", LocalResourceFile) + " " + result, ModuleMessage.ModuleMessageType.YellowWarning);
            }
        }

        /// <summary>Posts the fields sent by post (FormDataController's PostParams) to the silent post address.</summary>
        private void SilentPost(string postParams)
        {
            try
            {
                using (WebClient client = new WebClient())
                {
                    client.Headers[HttpRequestHeader.ContentType] = "application/x-www-form-urlencoded";
                    // Leading ampersands are stripped, so "&a=1&b=2" is posted as "a=1&b=2".
                    client.UploadString(_objFormSettings.SilentPostUrl, postParams.TrimStart('&'));
                }
            }
            catch (WebException exc)
            {
                // A failed silent post is only logged, so the visitor's submission still
                // completes.
                Exceptions.LogException(exc);
            }
        }

        /// <summary>The redirect address (a typed URL or a file of the portal) with the fields sent by URL; null for none.</summary>
        private string GetRedirectUrl(string queryParams)
        {
            string url = null;
            // Type "U" uses the typed address when one is set; type "F" resolves the stored file
            // id, and any other type gives no redirect.
            if (_objFormSettings.RedirectType == "U" && !string.IsNullOrEmpty(_objFormSettings.RedirectUrl))
            {
                url = _objFormSettings.RedirectUrl;
            }
            else if (_objFormSettings.RedirectType == "F")
            {
                url = GetFileUrl(_objFormSettings.RedirectUrl);
            }
            if (url != null && !string.IsNullOrEmpty(queryParams))
            {
                // The query values start with a separator. For "/thanks" and "&name=Ann" the
                // result is "/thanks?name=Ann"; for "/thanks?a=1" it is "/thanks?a=1&name=Ann".
                url += url.Contains("?") ? queryParams : "?" + queryParams.Substring(1);
            }
            return url;
        }

        #endregion
    }
}
