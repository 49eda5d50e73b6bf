/*
 * Provides the design-time editor for a form module, where each form page is laid out as a grid of
 * cells held in an XML document. Page_Load picks the current page number, parses that page's
 * layout into xDoc and rebuilds the designer grid and the move targets on each load, unless an
 * exception cuts it short. The button handlers change xDoc through FormController (delete, move or
 * copy, insert or delete rows and columns) and save it with SaveFormDefinition. They then redraw
 * the editor by calling BindDesignForm, CreateForm and CreateMoveTo in that order. The selected
 * cell location survives postbacks in ViewState under "ControlLocation" and is parsed into
 * oCtlLoc.
 */
namespace VelsaLia.FormMaster
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Text;
    using System.Web;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using System.Xml.Linq;
    using DotNetNuke;
    using DotNetNuke.Common;
    using DotNetNuke.Common.Utilities;
    using DotNetNuke.Entities.Modules;
    using DotNetNuke.Entities.Modules.Actions;
    using DotNetNuke.Entities.Profile;
    using DotNetNuke.Entities.Users;
    using DotNetNuke.Framework;
    using DotNetNuke.Security;
    using DotNetNuke.Security.Roles;
    using DotNetNuke.Services.Exceptions;
    using DotNetNuke.Services.FileSystem;
    using DotNetNuke.Services.Localization;
    using DotNetNuke.Services.Mail;
    using DotNetNuke.UI.Skins;
    using DotNetNuke.UI.UserControls;
    using Business;

    /// <summary>
    /// The FormMasterEdit class is used to manage content
    /// </summary>
    public partial class FormMasterEdit : PortalModuleBase
    {
        /// <summary>
        /// The protected fields below are server controls declared in the .ascx markup, which
        /// ASP.NET binds by matching control IDs, so renaming a field requires renaming its control
        /// in the markup.
        /// </summary>
        protected LabelControl lblLabelPosition;
        protected LabelControl lblRows;
        protected LabelControl lblCols;
        protected LabelControl lblBcc;
        protected LabelControl lblControlType;
        protected LabelControl lblControlLabelCssClass;
        protected LabelControl lblControlTextMode;
        protected LabelControl lblControlCssClass;
        protected LabelControl lblControlWidth;
        protected LabelControl lblControlHeight;
        protected LabelControl lblControlRepeadDirection;
        protected LabelControl lblControlRepeatColumns;
        protected LabelControl lblControlFillStates;
        protected LabelControl lblControlFillCountries;
        protected LabelControl lblControlRows;
        protected LabelControl lblControlColumns;
        protected LabelControl lblControlMaxLength;
        /// <summary>
        /// Its file filter is set only on the first, non-postback load; later loads rely on the
        /// control's own state.
        /// </summary>
        protected UrlControl ctlImage;
        protected TextEditor htmlEditor;
        /// <summary>
        /// Holds two values joined by '|': the first is a cell location string and the second is a
        /// flag, where "m" makes cmdMove_Click move the field and any other value makes it copy the
        /// field.
        /// </summary>
        protected HiddenField hdnMoveFrom;
        /// <summary>
        /// Holds a cell location string that cmdInsDelRowCol_Click parses; a row of 0 selects
        /// column management and any other row selects row management.
        /// </summary>
        protected HiddenField hdnManagerLoc;
        /// <summary>
        /// Last-resort source of the page number in Page_Load; it is written only on the first
        /// load, and page 1 is used when it is empty or 0.
        /// </summary>
        protected HiddenField currentPage;
        protected Panel pnlDesign;
        protected Panel pnlCalxFields;
        protected HtmlGenericControl divMoveToContainer;
        protected System.Web.UI.WebControls.Table tblMoveTo;
        protected HtmlTable tblRowColMgmt;
        protected System.Web.UI.WebControls.Label lblRowColMgmtHeader;
        protected RadioButton rdoInsert;
        /// <summary>
        /// Filled in Page_Load with numbers up to 200; lstNumToDelete receives the same numbers in
        /// the same loop.
        /// </summary>
        protected DropDownList lstNumToInsert;
        protected RadioButton rdoDelete;
        protected DropDownList lstNumToDelete;
        protected Button cmdInsDelRowCol;
        protected Button cmdCancelRowCol;
        protected DropDownList lstLabelPosition;
        protected DropDownList lstTableColumns;
        protected DropDownList lstTableRows;
        protected UserControl lblPages;
        protected DropDownList lstFormPage;
        protected System.Web.UI.WebControls.Label lblMode;
        protected DropDownList lstMode;
        protected UserControl lblPageShortName;
        protected TextBox txtPageShortName;
        protected UserControl lblPageTitle;
        protected TextBox txtPageTitle;
        protected UserControl lblUseTitle;
        protected CheckBox chkUseTitle;
        protected LinkButton cmdUpdate;
        protected LinkButton cmdResetForm;
        protected PlaceHolder phForm;
        protected Panel pnlField;
        protected System.Web.UI.WebControls.Label lblControlHeader;
        protected DropDownList lstType;
        protected UserControl lblControlLabel;
        protected TextBox txtLabel;
        protected RequiredFieldValidator rfvLabel;
        protected UserControl lblFieldName;
        protected TextBox txtFieldName;
        protected RequiredFieldValidator rfvFieldName;
        protected RegularExpressionValidator revFieldName;
        protected TextBox txtWidth;
        protected RangeValidator rvWidth;
        protected UserControl lblLabelAlign;
        protected DropDownList lstLabelAlign;
        protected UserControl lblControlAlign;
        protected DropDownList lstControlAlign;
        protected TextBox txtLabelCssClass;
        protected TextBox txtHeight;
        protected RangeValidator RangeValidator1;
        protected UserControl lblControlDisabled;
        protected CheckBox chkControlDisabled;
        protected UserControl lblControlLabelHideLabel;
        protected CheckBox chkHideLabel;
        protected UserControl lblARToken;
        protected TextBox txtARToken;
        protected RegularExpressionValidator revARToken;
        protected UserControl lblExcludeField;
        protected CheckBox chkExcludeField;
        protected UserControl lblAllowMarkup;
        protected CheckBox chkAllowMarkup;
        protected TextBox txtCssClass;
        protected HtmlGenericControl uploadSettings;
        protected UserControl lblFileUpload;
        protected UserControl lblAttachFile;
        protected UserControl lblExcludeLink;
        protected TextBox txtMaxFileSize;
        protected RequiredFieldValidator rfvMaxFileSize;
        protected CompareValidator cpvMaxFileSize;
        protected CheckBox chkAttachFile;
        protected CheckBox chkExcludeLink;
        protected UserControl lblStoreInDB;
        protected UserControl lblHideFileExtensions;
        protected CheckBox chkStoreInDB;
        protected CheckBox chkHideFileExtensions;
        protected CheckBox chkHideMaxSize;
        protected HtmlGenericControl trSubmitButton;
        protected UserControl lblButtonType;
        protected DropDownList lstButtonType;
        protected HtmlGenericControl trButtonImage;
        protected UserControl lblButtonImage;
        protected System.Web.UI.WebControls.Label lblCurrentFile;
        protected System.Web.UI.WebControls.Image imgButton;
        protected UserControl lblFileTypes;
        protected CheckBoxList chkLstFileTypes;
        protected System.Web.UI.WebControls.Label lblRegExpMsg;
        protected System.Web.UI.WebControls.Label lblUploadTypeWizardMsg;
        protected HtmlGenericControl trChecked;
        protected CheckBox chkChecked;
        protected HtmlGenericControl autoFillOptions;
        protected HtmlGenericControl trAutoFill;
        protected HtmlGenericControl trFormula;
        protected UserControl lblAutoFill;
        protected DropDownList lstAutoFillType;
        protected UserControl lblEncryptField;
        protected CheckBox chkEncryptField;
        protected CheckBox chkShowOnOwnRow;
        protected TextBox txtFormula;
        protected HtmlGenericControl trAutoFillFrom;
        protected UserControl lblAutoFillField;
        protected DropDownList lstAutoFillFieldFrom;
        protected DropDownList lstServerVariables;
        protected HtmlGenericControl trAutoFillParam;
        protected UserControl lblAutoFillFieldParam;
        protected TextBox txtAutoFillFieldParam;
        protected HtmlGenericControl trDefaultText;
        protected UserControl lblDefaultText;
        protected TextBox txtDefaultText;
        protected UserControl dshTextBoxOptions;
        protected HtmlGenericControl tblTextBoxOptions;
        protected HtmlGenericControl trTextMode;
        protected DropDownList lstTextMode;
        protected UserControl lblControlWrapHard;
        protected CheckBox chkWrapHard;
        protected HtmlGenericControl trColumns;
        protected TextBox txtColumns;
        protected RangeValidator rvColumns;
        protected TextBox txtRows;
        protected RangeValidator rvRows;
        protected HtmlTableRow trTextBox;
        protected UserControl lblUseCalendar;
        protected CheckBox chkUseCalendar;
        protected TextBox txtMaxLength;
        protected RangeValidator rvMaxLength;
        protected HtmlGenericControl dshQueryOptions;
        protected HtmlTableRow trFillListItems;
        protected UserControl lblAboutQuery;
        protected UserControl lblConnection;
        protected TextBox txtConnection;
        protected HtmlGenericControl trCascadingQuery;
        protected UserControl lblCascadingQuery;
        protected TextBox txtCascadingFieldQuery;
        protected LinkButton cmdTestCascadingQuery;
        protected UserControl lblQuery;
        protected TextBox txtFieldQuery;
        protected LinkButton cmdTestQuery;
        protected UserControl lblQueryTokens;
        protected DropDownList lstQueryTokens;
        protected LinkButton cmdInsertQueryToken;
        protected HtmlGenericControl trQueryResults;
        protected GridView gvQueryResults;
        protected HtmlGenericControl trListTextValuePair;
        protected UserControl lblFillListItemText;
        protected TextBox txtFillListItemText;
        protected UserControl lblFillListItemValue;
        protected TextBox txtFillListItemValue;
        protected HtmlGenericControl tblSendByOptions;
        protected UserControl lblSendValueName;
        protected DropDownList lstSendValueBy;
        protected UserControl lblSendValueBy;
        protected TextBox txtSendValueByName;
        protected UserControl lblCookieExpires;
        protected TextBox txtCookieExpires;
        protected CompareValidator cpCookieExpires;
        protected RangeValidator rvCookieExpires;
        protected HtmlGenericControl trHtmlEditor;
        protected UserControl lblHtmlEditor;
        protected HtmlGenericControl trRepeatDirection;
        protected UserControl lblControlRepeatDirection;
        protected DropDownList lstRepeatDirection;
        protected HtmlGenericControl trRepeatColumns;
        protected DropDownList lstRepeatColumns;
        protected HtmlGenericControl trAutoFillStates;
        protected LinkButton cmdFillStates;
        protected System.Web.UI.WebControls.Label lblStatesFrom;
        protected DropDownList lstCountries;
        protected HtmlGenericControl trAutoFillCountries;
        protected LinkButton cmdFillCountries;
        protected HtmlGenericControl trAutoFillDisplayValue;
        protected UserControl lblAutoFillDisplayValue;
        protected DropDownList lstAutoFillDisplayValue;
        protected HtmlGenericControl trListItemToSave;
        protected UserControl lblListItemSaveType;
        protected DropDownList lstListItemToSave;
        protected HtmlGenericControl trCascadingDropdown;
        protected UserControl lblCascadingList;
        protected CheckBox chkCascadingList;
        protected HtmlGenericControl trCascadingDropdown2;
        protected UserControl lblCascadeParent;
        protected DropDownList lstCascadeParent;
        protected RequiredFieldValidator rfvCascadeParent;
        protected UserControl lblPromptText;
        protected TextBox txtPromptText;
        protected RequiredFieldValidator rfvPromptText;
        protected UserControl lblNotFoundText;
        protected TextBox txtNotFoundText;
        protected RequiredFieldValidator rfvNotFoundText;
        protected UserControl lblSelectText;
        protected TextBox txtSelectText;
        protected RequiredFieldValidator rfvSelectText;
        protected System.Web.UI.WebControls.Label lblCascadingParentMsg;
        protected HtmlGenericControl trListItems;
        protected DataGrid dgListItems;
        protected HtmlGenericControl trValidators;
        protected HtmlGenericControl trListOptions;
        protected System.Web.UI.WebControls.Label lblControlValidatorsHeader;
        protected DataGrid dgValidators;
        protected LinkButton cmdControlUpdate;
        protected LinkButton cmdCancel;
        protected TextBox txtPlaceholder;

        // context information to support settings edit
        PortalModuleBase _loaderCtl;

        private FormController.Fields editFields;
        
        // Form definition objects
        private FormInfo objFormInfo;
        /// <summary>
        /// Rebuilt on each load for the current ModuleId; its Pages list is searched for the
        /// current page and kept in step when a page is updated.
        /// </summary>
        private FormController objFormCtl;
        /// <summary>
        /// XML layout of the current page; the handlers change it in place and must then save it,
        /// or the change is lost on the next load, which parses it again from PageData.
        /// </summary>
        private XDocument xDoc;
        /// <summary>
        /// Chosen in Page_Load from the postback argument, the page list or the hidden field, in
        /// that order of preference.
        /// </summary>
        private int _curPage;
        private int _controlCount;
        
        /// <summary>
        /// Row and column of the cell being worked on, parsed from a location string that comes
        /// either from ViewState or from a command argument.
        /// </summary>
        private ControlLocation oCtlLoc;
        private FormControlInfo _objFormControlInfo;

        // Object to populate validator configuration
        private FormControlInfo objCurValidatorControlInfo;

        /// <summary>
        /// Loaded in each Page_Load through Utility.GetFormSettings with this module's ID.
        /// </summary>
        private FormSettings objFormSettings;
        private string strOperationSuccess;
        private UpdatePanel _updatePanel;

        /// <summary>
        /// Page_Load runs when the control is loaded
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {
            try
            {
                // The calculation script is added to the page head only when a control with the ID
                // "Head" is found as an HtmlGenericControl; otherwise no script is added and the
                // load continues.
                var head = Page.FindControl("Head") as HtmlGenericControl;
                if (head != null)
                {
                    var script = new HtmlGenericControl("script");
                    script.Attributes.Add("type", "text/javascript");
                    script.Attributes.Add("src", string.Format("{0}DesktopModules/VelsaLia_FormMaster/assets/js/jquery-calx-1.1.8.js", Utility.GetAppPath()));
                    head.Controls.Add(script);
                }
                // Preview mode is restored from the session unless this postback was raised by
                // lstMode itself, so a mode the user has just picked is not overwritten by the
                // older session value; index 0 means preview and index 1 means design.
                if(Utility.SessionItemExists("PreviewMode") && Request.Form["__EVENTTARGET"] != lstMode.UniqueID)
                {
                    _previewMode = Utility.GetSessionItem<bool>("PreviewMode");
                    lstMode.SelectedIndex = _previewMode ? 0 : 1;
                }
                // In preview mode the layout save and reset buttons are disabled; in design mode
                // they are enabled again on each load.
                if (_previewMode)
                {
                    cmdUpdate.Enabled = false;
                    cmdResetForm.Enabled = false;
                }
                else
                {
                    cmdUpdate.Enabled = true;
                    cmdResetForm.Enabled = true;
                }
                var user = UserController.GetCurrentUserInfo();

                // Only superusers and members of the Administrators role keep canEditQuery; all
                // other users have it cleared.
                if (!user.IsSuperUser && !PortalSecurity.IsInRole("Administrators"))
                {
                    canEditQuery = false;
                }
                // The grandparent control is cast to PortalModuleBase; a grandparent of another
                // type throws InvalidCastException, which the handler below ends without a
                // message.
                LoaderCtl = (PortalModuleBase)Parent.Parent;
                AddInsertAtCursorScript();
                AddEditStyles();
                strOperationSuccess = Localization.GetString("OperationSuccess", LocalResourceFile);
                objFormSettings = Utility.GetFormSettings(base.ModuleId, 60.0);

                objFormCtl = new FormController(ModuleId);
                objFormInfo = objFormCtl.FormInfo;
                // The page number comes from __EVENTARGUMENT, then from lstFormPage, then from the
                // hidden field. The default of 1 applies only in that last branch. For example,
                // with no numeric argument, no selected page and an empty hidden field, TryParse
                // yields 0 and the page becomes 1.
                if (!int.TryParse(Request.Form["__EVENTARGUMENT"], out _curPage))
                {
                    if (!int.TryParse(lstFormPage.SelectedValue, out _curPage))
                    {
                        int.TryParse(currentPage.Value, out _curPage);
                        if (_curPage == 0)
                        {
                            _curPage = 1;
                        }
                    }
                }


                // Find returns null when no page has this number; the empty-form case is handled
                // just below.
                objFormInfo.CurrentPage = objFormCtl.Pages.Find(p => p.PageNum == _curPage);
                _controlCount = FormController.GetControlCount(objFormInfo);

                // A module with no pages gets page 1 created and saved at once, so the following
                // steps always have a layout to work on.
                if (objFormCtl.Pages.Count == 0)
                {
                    // New FormDefinition - Start off with page 1
                    xDoc = XDocument.Parse(AddFormPage(1).PageData);
                    SaveFormDefinition();
                }
                else
                {
                    // Depends on the Find above having matched a page; a null CurrentPage throws
                    // here and is reported by the general handler.
                    xDoc = XDocument.Parse(objFormInfo.CurrentPage.PageData);
                }

                // The localized confirmation text is placed inside a JavaScript string literal,
                // and returning false from confirm stops the reset postback.
                cmdResetForm.Attributes.Add("onclick",
                   "javascript:return confirm('" 
                   + Localization.GetString("ResetFormMessage", LocalResourceFile) + "');");

                // Restores the cell chosen by cmdAdd_Click or cmdEdit_Click, so later postbacks
                // from the field editor still know which cell they apply to.
                if (ViewState["ControlLocation"] != null)
                {
                    strLocation = Convert.ToString(ViewState["ControlLocation"]);
                    oCtlLoc = Utility.GetControlLocation(strLocation);
                }

                // On the first load the page number is stored in the hidden field, which later
                // postbacks can fall back to when no other source supplies a number.
                if (!Page.IsPostBack)
                {
                    currentPage.Value = _curPage.ToString();
                    BindDesignForm();
                    ctlImage.FileFilter = "jpg,jpeg,jpe,gif,bmp,png,swf";
                }

                // The designer grid and move targets are rebuilt on every load, postbacks
                // included, so their command buttons exist before ASP.NET raises the postback
                // events that call the handlers below.
                CreateForm();
                CreateMoveTo();

                if (!DotNetNuke.Framework.AJAX.IsEnabled())
                {
                    bAjaxDisabled = true;
                }

                // Counting starts at the list's current item count, so when the items are already
                // restored on a postback the loop adds nothing. For example, an empty list
                // receives "0" through "200", 201 items, while a list that already holds 201 items
                // is left as it is.
                for (int i = lstNumToInsert.Items.Count; i <= 200; i++)
                {
                    lstNumToInsert.Items.Add(i.ToString());
                    lstNumToDelete.Items.Add(i.ToString());
                }

            }
            catch (HttpException htex)
            {
                // Viewstate load failures are dropped without a message; every other HttpException
                // is shown as a red module message and logged.
                if (!htex.Message.StartsWith("Failed to load viewstate."))
                {
                    DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl,
                        htex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                    DotNetNuke.Services.Exceptions.Exceptions.LogException(htex);
                }
            }
            catch (InvalidCastException)
            {
                // Mono's form of .NET's "Failed to load viewstate." (the designer's cells changed since the last post)
            }
            catch (Exception exc)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl,
                    exc.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc);
            }

            // Runs after the try block, so focus goes to the label box even when loading failed.
            Globals.SetFormFocus(txtLabel);
        }

        
        /// <summary>
        /// The cmdUpdate_Click event saves the layout settings of the current page
        /// </summary>
        protected void cmdUpdate_Click(object sender, EventArgs e)
        {
            try
            {

                // Nothing is saved unless every validator on the page passes.
                if (Page.IsValid)
                {
                    // The page's size and label position come from the dropdowns; Convert.ToByte
                    // throws on a value above 255 or a non-numeric value, and the catch below
                    // passes that to ProcessModuleLoadException.
                    objFormInfo = objFormCtl.FormInfo;
                    objFormInfo.LastModifiedByID = this.UserId;
                    
                    objFormInfo.CurrentPage.TableColumns = Convert.ToByte(lstTableColumns.SelectedValue);
                    objFormInfo.CurrentPage.TableRows = Convert.ToByte(lstTableRows.SelectedValue);
                    objFormInfo.CurrentPage.LabelPosition = Convert.ToByte(lstLabelPosition.SelectedValue);
                    // The current layout XML is written into the page before validation, so
                    // ValidateTable receives the full page state it would save; when it returns
                    // false, nothing is stored or redrawn.
                    objFormInfo.CurrentPage.PageData = xDoc.ToString();
                    if (ValidateTable(objFormInfo))
                    {
                        objFormCtl.Update(objFormInfo);
                       
                        objFormInfo.CurrentPage.TableColumns = byte.Parse(lstTableColumns.SelectedValue);
                        objFormInfo.CurrentPage.TableRows = byte.Parse(lstTableRows.SelectedValue);
                        objFormInfo.CurrentPage.LabelPosition = byte.Parse(lstLabelPosition.SelectedValue);
                        objFormInfo.CurrentPage.ShortName = txtPageShortName.Text;
                        objFormInfo.CurrentPage.Title = txtPageTitle.Text;
                        objFormInfo.CurrentPage.UseTitle = chkUseTitle.Checked;

                        // The form is updated first, then the page record with its short name,
                        // title and title flag taken from the text boxes.
                        FormPageController objFormPageCtl = new FormPageController();
                        objFormPageCtl.UpdateFormPage(objFormInfo.CurrentPage);
                        // Removing and re-adding the page leaves the controller's cached Pages
                        // list holding this updated page object, now at the end of the list.
                        objFormCtl.Pages.Remove(objFormInfo.CurrentPage);
                        objFormCtl.Pages.Add(objFormInfo.CurrentPage);
                        
                        // Redraws the editor in the same order as Page_Load so the new dimensions
                        // show at once.
                        BindDesignForm();
                        CreateForm();
                        CreateMoveTo();
                    }
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        #region Button Events
        
        /// <summary>
        /// Occurs when the user selects the edit control link
        /// </summary>
        protected void cmdAdd_Click(object sender, CommandEventArgs e)
        {
            // The command argument is the clicked cell's location string; it is stored in
            // ViewState so Page_Load can restore oCtlLoc when the field editor later posts back.
            strLocation = Convert.ToString(e.CommandArgument);
            ViewState.Add("ControlLocation", strLocation);
            oCtlLoc = Utility.GetControlLocation(strLocation);
            
            BindControlForm();
        }

        /// <summary>
        /// Follows the same steps as cmdAdd_Click: it stores the cell location in ViewState, parses
        /// it and opens the field editor for that cell.
        /// </summary>
        protected void cmdEdit_Click(object sender, CommandEventArgs e)
        {
            strLocation = Convert.ToString(e.CommandArgument);
            ViewState.Add("ControlLocation", strLocation);
            oCtlLoc = Utility.GetControlLocation(strLocation);
            
            BindControlForm();
        }

        protected void cmdDelete_Click(object sender, CommandEventArgs e)
        {
            // This local variable hides the strLocation field and is not stored in ViewState, so
            // deleting does not change which cell the field editor refers to.
            string strLocation = Convert.ToString(e.CommandArgument);
            oCtlLoc = Utility.GetControlLocation(strLocation);

            try
            {
                List<FormFieldRulesInfo> rules = null;
                FormControlInfo controlInfo = GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
                // The field's ID is kept in m_fieldToFind because the Exists predicates below read
                // it from there.
                m_fieldToFind = controlInfo.ID;

                FormFieldRulesController rulesCtl = new FormFieldRulesController();
                rules = rulesCtl.GetByFormGeneric(objFormInfo.FormID);

                // Deletion is refused when any field rule uses the field, when any field mapping
                // uses it, or when the field belongs to a cascading list. Each refusal throws a
                // localized message that the catch below shows as a red module message, leaving
                // the layout unchanged.
                if (rules.Exists(FindRuleField))
                {
                    // do not allow deletion of fields used in the Field Rules
                    throw new Exception(Localization.GetString("RuleFieldDeleteViolation", LocalResourceFile));
                }

                FormMappingController map = new FormMappingController();
                List<FormMappingInfo> mappings = null;
                mappings = map.GetByFormGeneric(objFormInfo.FormID);

                if (mappings.Exists(FindFieldMapping))
                {
                    // do not allow deletion of fields used in the Field Mapping
                    throw new Exception(Localization.GetString("FieldMapDeleteViolation", LocalResourceFile));
                }
                
                if ((controlInfo.IsParentList || controlInfo.IsChildList))
                {
                    // do not allow deletion of fields that are part of an Cascading Drop Down
                    throw new Exception(Localization.GetString("FieldCascadeDeleteViolation", LocalResourceFile));
                }
                    
                // Only after every check passes is the cell removed from xDoc and the definition
                // saved, followed by the usual redraw.
                objFormCtl.DeleteControl(xDoc, oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
                SaveFormDefinition();
                
                BindDesignForm();
                CreateForm();
                CreateMoveTo();
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl,
                    ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
            }
        }

        /// <summary>
        /// Predicate for List.Exists that matches a mapping whose FormField equals m_fieldToFind,
        /// so that field must be set before this runs.
        /// </summary>
        private bool FindFieldMapping(FormMappingInfo mapping)
        {
            var mappingFound = false;
            if (mapping.FormField == m_fieldToFind)
            {
                mappingFound = true;
            }
            return mappingFound;
        }

        /// <summary>
        /// Predicate for List.Exists that matches a rule when m_fieldToFind is its source field or
        /// appears in its FormFields; the second test runs only when the first does not match.
        /// </summary>
        private bool FindRuleField(FormFieldRulesInfo rule)
        {
            var ruleFound = false;
            if (rule.SourceField == m_fieldToFind)
            {
                ruleFound = true;
            }
            if (!ruleFound && rule.FormFields.Contains(m_fieldToFind))
            {
                ruleFound = true;
            }
            return ruleFound;
        }

        protected void cmdMove_Click(object sender, CommandEventArgs e)
        {
            // The first part of the hidden value is passed to the controller as the third location
            // argument, and the command argument of the clicked target as the fourth.
            string[] strLocations = hdnMoveFrom.Value.Split('|');
            string strTo=strLocations[0];
            ControlLocation oCtlLocTo = Utility.GetControlLocation(strTo);
            
            strLocation = Convert.ToString(e.CommandArgument);
            oCtlLoc = Utility.GetControlLocation(strLocation);


            // A flag of "m" calls MoveControl and any other flag calls CopyControl; both change
            // xDoc, which is then saved.
            if (strLocations[1]=="m")
            {
                objFormCtl.MoveControl(xDoc, objFormInfo, oCtlLocTo, oCtlLoc);
            }
            else
            {
                objFormCtl.CopyControl(xDoc, objFormInfo, oCtlLocTo, oCtlLoc);
            }
            SaveFormDefinition();

            //Check if we should reload the page
            bool reloadPage = false;
            // A page of more than 500 cells is reloaded by redirecting to the same URL instead of
            // being redrawn in this response. For example, 25 columns by 21 rows gives 525 cells
            // and redirects, while 20 by 25 gives exactly 500 and is redrawn. Response.Redirect
            // ends the response, so the redraw below runs only in the smaller case.
            if ((objFormInfo.CurrentPage.TableColumns
                    * objFormInfo.CurrentPage.TableRows) > 500)
            {
                reloadPage = true;
            }
            if (reloadPage)
            {
                Response.Redirect(Request.Url.AbsoluteUri);
            }

            BindDesignForm();
            CreateForm();
            CreateMoveTo();
        }
        
        protected void cmdInsDelRowCol_Click(object sender, EventArgs e)
        {
            ControlLocation oCtlLocMgr = null;
            // The manager location comes from the hidden field; a row of 0 stands for a column
            // header cell, so columns are changed, and any other row changes rows.
            oCtlLocMgr = new ControlLocation(hdnManagerLoc.Value);
            if (oCtlLocMgr.Row==0)
            {
                ColumnMgr(oCtlLocMgr);
            }
            else
            {
                RowManager(oCtlLocMgr);
            }

            //Check if we should reload the page
            bool reloadPage = false;
            // Uses the same 500-cell threshold as cmdMove_Click: larger pages are reloaded through
            // a redirect, and smaller ones are redrawn in this response.
            if ((objFormInfo.CurrentPage.TableColumns
                    * objFormInfo.CurrentPage.TableRows) > 500)
            {
                reloadPage = true;
            }
            if (reloadPage)
            {
                Response.Redirect(Request.Url.AbsoluteUri);
            }

            BindDesignForm();
            CreateForm();
            CreateMoveTo();
        }
        #endregion
    }
}
