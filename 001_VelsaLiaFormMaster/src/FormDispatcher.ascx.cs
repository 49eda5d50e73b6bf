/*
 * Hosts the form module's administration area. On each request it shows either a create-form panel
 * or a role-filtered menu, plus one editor control chosen by the mctl request parameter. Page_Init
 * loads the form through FormController, sets the superuser and admin flags that AuthorizeMenuItem
 * reads, builds the menu from a per-portal XML file on first load, and adds the chosen child into
 * phMain with this module's configuration. When no form exists yet, btnCreateForm_Click stores a
 * default FormInfo and tops up the extension table mask list. It then navigates back to the
 * dispatcher or rebinds the menu in place.
 */
using System;
using System.Data;
using System.Collections;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.IO;
using System.Xml;

using DotNetNuke;
using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Common.Lists;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.UserControls;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;

using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{
    public class FormDispatcher : PortalModuleBase
	{
        #region Private Declarations
        private int itemId;
        private FormInfo _objFormInfo;
        /// <summary>
        /// Created per request for this module in Page_Init. Its FormInfo is null until a form has
        /// been added, which is why btnCreateForm_Click reads FormInfo again after adding one.
        /// </summary>
        private FormController _objFormCtl;
        private XmlDocument _objFormXmlDoc;
        /// <summary>
        /// These flags are set in Page_Init from the current user and read by AuthorizeMenuItem.
        /// They stay false when Page_Init returns early for a missing form, when the menu is hidden
        /// anyway.
        /// </summary>
        private Boolean bIsSuperUser = false;
        private Boolean bIsAdmin = false;
        #endregion

        #region Controls
        protected Menu mnuASPMenu;
        protected PlaceHolder phMain;
        protected HyperLink hlHelp;
        protected HtmlTableRow trDomainExceeds;
        protected Label lblConfDomainExceeds;
        /// <summary>
        /// Shown instead of the menu while the module has no form. BindNewForm and BindMenu toggle
        /// it against mnuASPMenu.
        /// </summary>
        protected PlaceHolder phNewForm;
        protected Label lblNewFormMsg;
        protected Button btnCreateForm;
        #endregion

        #region Page Event Handlers
        
        /// <summary>
        /// Runs on every request, postbacks included, so the dynamically loaded child editor is
        /// recreated each time and can restore its posted state and raise its events.
        /// </summary>
        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();

            //Add client-side handling for certain form controls
            System.Collections.IDictionary CustomAdapters = Context.Request.Browser.Adapters;
            string strCustomControlName = typeof(C5RadioButtonList).AssemblyQualifiedName;
            string strCustomControlAdapter = typeof(C5RadioButtonListAdapter).AssemblyQualifiedName;
            // Each custom control type is mapped to its adapter in the browser adapter table,
            // keyed by assembly-qualified name. The Contains check stops a repeated Page_Init from
            // adding a duplicate key, which IDictionary.Add rejects.
            if (!(CustomAdapters.Contains(strCustomControlName))) {
                    CustomAdapters.Add(strCustomControlName, strCustomControlAdapter);
            }
            strCustomControlName = typeof(C5CheckBoxList).AssemblyQualifiedName;
            strCustomControlAdapter = typeof(C5CheckBoxListAdapter).AssemblyQualifiedName;
            if (!(CustomAdapters.Contains(strCustomControlName))) {
                    CustomAdapters.Add(strCustomControlName, strCustomControlAdapter);
            }
            strCustomControlName = typeof(C5CheckBox).AssemblyQualifiedName;
            strCustomControlAdapter = typeof(C5CheckBoxAdapter).AssemblyQualifiedName;
            if (!(CustomAdapters.Contains(strCustomControlName))) {
                    CustomAdapters.Add(strCustomControlName, strCustomControlAdapter);
            }

            //Register jQuery on pages
            DotNetNuke.Framework.jQuery.RequestRegistration();

            _objFormCtl = new FormController(ModuleId);
            _objFormInfo = _objFormCtl.FormInfo;
            // Only a first-load request with no stored form stops here to show the create panel. A
            // postback carries on so that the create button's click event can still run
            // afterwards.
            if (!(Page.IsPostBack))
            {
                if (_objFormInfo == null)
                {
                    BindNewForm();
                    return;
                }
            }
            
            this.ModuleConfiguration.ModuleTitle = Localization.GetString("ControlTitle_edit", LocalResourceFile);
            try
            {
                // Gives the user behind this request; only its IsSuperUser flag is used here.
                UserInfo objUserInfo = UserController.GetCurrentUserInfo();

                //Dispatcher needs to make sure module had an exceeded domain warning
                trDomainExceeds.Visible = false;
                //Dispatcher needs to make sure non admin users see correct menu
                //items and in the correct sequence
                if (objUserInfo.IsSuperUser) bIsSuperUser = true;
                // Superusers get their own flag above, and AuthorizeMenuItem accepts either flag
                // for Admin items. Both flags must be set before BindMenu runs.
                if (DotNetNuke.Security.PortalSecurity.IsInRole("Administrators")) bIsAdmin = true;
                // The menu is built only on first load. btnCreateForm_Click rebuilds it itself
                // after a form is created.
                if (!(Page.IsPostBack)) BindMenu();
                
                AddScriptVars();

                //Load the right edit page based on query string variables
                PortalModuleBase ctlEdit = null;
                // Request.Params covers both query string and posted values. A missing or
                // unrecognised value, for example mctl=xyz, leaves ctlEdit null, so only the menu
                // is shown. Each control gets a fixed ID so that its child IDs, and with them its
                // posted values, match across requests.
                switch (Request.Params["mctl"])
                {
                    case "edit":
                        ctlEdit = (PortalModuleBase)LoadControl("FormMasterEdit.ascx");
                        ctlEdit.ID = "FormMasterEdit";
                        break;
                    case "head":
                        ctlEdit = (PortalModuleBase)LoadControl("FormHeadingEdit.ascx");
                        ctlEdit.ID = "FormHeadingEdit";
                        break;
                    case "thanks":
                        ctlEdit = (PortalModuleBase)LoadControl("FormThankYouEdit.ascx");
                        ctlEdit.ID = "FormThankYouEdit";
                        break;
                    case "auroresp":
                        ctlEdit = (PortalModuleBase)LoadControl("FormAutoRespMsg.ascx");
                        ctlEdit.ID = "FormAutoRespMsg";
                        break;
                    case "foptions":
                        ctlEdit = (PortalModuleBase)LoadControl("FormMasterFormOptions.ascx");
                        ctlEdit.ID = "FormMasterFormOptions";
                        break;
                    case "voptions":
                        ctlEdit = (PortalModuleBase)LoadControl("FormMasterOptions.ascx");
                        ctlEdit.ID = "FormMasterOptions";
                        break;
                    case "files":
                        ctlEdit = (PortalModuleBase)LoadControl("FormMasterFiles.ascx");
                        ctlEdit.ID = "FormMasterFiles";
                        break;
                    case "report":
                        ctlEdit = (PortalModuleBase)LoadControl("FormReport.ascx");
                        ctlEdit.ID = "FormReport";
                        break;
                    case "formquery":
                        ctlEdit = (PortalModuleBase)LoadControl("FormMasterFormQuery.ascx");
                        ctlEdit.ID = "FormMasterFormQuery";
                        break;
                    case "custemp":
                        ctlEdit = (PortalModuleBase)LoadControl("FormCustomTemplate.ascx");
                        ctlEdit.ID = "FormCustomTemplate";
                        break;
                    case "wsopt":
                        ctlEdit = (PortalModuleBase)LoadControl("FormDataServiceSettings.ascx");
                        ctlEdit.ID = "FormDataServiceSettings";
                        break;
                    case "dbmgr":
                        ctlEdit = (PortalModuleBase)LoadControl("FormMasterDBMgr.ascx");
                        ctlEdit.ID = "FormMasterDBMgr";
                        break;
                    case "usrmgr":
                        ctlEdit = (PortalModuleBase)LoadControl("FormUserManager.ascx");
                        ctlEdit.ID = "FormUserManager";
                        break;
                    case "rules":
                        ctlEdit = (PortalModuleBase)LoadControl("FormFieldRules.ascx");
                        ctlEdit.ID = "FormFieldRules";
                        break;
                    case "licmgr":
                        ctlEdit = (PortalModuleBase)LoadControl("FormLicenseMgr.ascx");
                        ctlEdit.ID = "FormLicenseMgr";
                        break;
                    case "about":
                        ctlEdit = (PortalModuleBase)LoadControl("FormAbout.ascx");
                        ctlEdit.ID = "FormAbout";
                        break;
                }
                if (ctlEdit != null)
                {
                    // Passing this module's configuration lets the child resolve the same ModuleId
                    // and settings. The child reaches back to this dispatcher as its grandparent
                    // through phMain.
                    ctlEdit.ModuleConfiguration = this.ModuleConfiguration;
                    phMain.Controls.Add(ctlEdit);
                }
            }
            catch (Exception exc)
            {
                // Shows the load error in place of the module and also writes it to the event log.
                Exceptions.ProcessModuleLoadException(this, exc);
                Exceptions.LogException(exc);
            }
        }

        private void Page_Load(System.Object sender, System.EventArgs e)
        {
        }
        #endregion

        #region Control Event Handlers

        /// <summary>
        /// Runs each time a child control is added to this module. Any user agent containing
        /// "Safari", in any letter case, switches the page to the uplevel client target before the
        /// control is added.
        /// </summary>
        protected override void AddedControl(Control control, int index)
        {
            //For Safari compatibility
            string strUserAgent = Request.ServerVariables["http_user_agent"];
            if (strUserAgent != null && !(strUserAgent.IndexOf("Safari", System.StringComparison.CurrentCultureIgnoreCase) == -1))
            {
                Page.ClientTarget = "uplevel";
            }

            base.AddedControl(control, index);
        }

        /// <summary>
        /// Creates the module's first form with default values and makes sure the extension table
        /// mask list holds each mask set. It then sends the browser back to the dispatcher or
        /// rebinds the menu.
        /// </summary>
        protected void btnCreateForm_Click(Object sender, EventArgs e)
        {
            Boolean bDoRedirect = false;

            //Need to check if this is being called from an Ajax response
            if (DotNetNuke.Framework.AJAX.IsEnabled())
            {
                // During an asynchronous postback this becomes true. Further down, that selects a
                // 201 response carrying a Location header instead of Response.Redirect.
                bDoRedirect = DotNetNuke.Framework.AJAX.GetScriptManager(this.Page).IsInAsyncPostBack;
            }

            // Runs only while no form is stored, so a second click after creation does nothing.
            if (_objFormInfo == null)
            {
                //Create the item in the database, redirect to the current tab to initialize the object properly
                _objFormInfo = new FormInfo();
                _objFormInfo.PortalID = PortalId;
                _objFormInfo.ModuleID = ModuleId;
                _objFormInfo.FormName = "New Form";
                _objFormInfo.FromAddress = PortalSettings.Email;
                _objFormInfo.EmailSendAction = FormInfo.SendActions.Always;
                _objFormInfo.SaveData = false;
                _objFormInfo.TableColumns = 1;
                _objFormInfo.TableRows = 1;
                _objFormInfo.LabelPosition = FormInfo.LabelPositionConsts.Left;

                // The starting form markup is the BaseForm entry of the shared resource file.
                _objFormInfo.FormDefinition = Localization.GetString("BaseForm", Utility.GetSharedResourceFile());
                _objFormInfo.CreatedByID = UserId;
                _objFormInfo.ExtTableForEachPage = false;
                _objFormInfo.CreatedDate = DateTime.Now;

                //Add the new form.  FormMaster controller will create the necessary lists if needed.
                _objFormCtl.Add(_objFormInfo);

                //Refresh the FormInfo object
                _objFormInfo = _objFormCtl.FormInfo;

                ModuleController objModules = new ModuleController();
                // Seeds the LastReportDate module setting with today's short date string.
                objModules.UpdateModuleSetting(ModuleId, "LastReportDate", (DateTime.Now).ToShortDateString());

                //Make sure the "FormMasterExtTableMask" list has the latest masks (some in DNN 5.1, some in 5.2)
                ListController objListCtl = new ListController();
                ListInfo objListInfo = objListCtl.GetListInfo("FormMasterExtTableMask");
                // When the list does not exist yet, it is created from the base mask set alone.
                if (objListInfo == null)
                {
                    _objFormCtl.CreateExtTableMaskList(FMGlobals.MaskTables);
                }
                else
                {
                    // Each later mask set is recognised by one marker entry. If the marker is
                    // present, that set was already added, so each set is appended at most once.
                    // Both searches read this collection, which is fetched before either append.
                    ListEntryInfoCollection objListCol = objListCtl.GetListEntryInfoCollection("FormMasterExtTableMask");
                    //Check for first DNN 5.2 masks added
                    Boolean bHas52Masks = false;
                    foreach (ListEntryInfo objListItem in objListCol)
                    {
                        if (objListItem.Text == "Dashboard_Controls")
                        {
                            bHas52Masks = true;
                            break;
                        }
                    }

                    if (!bHas52Masks)
                    {//Add the mask list
                        _objFormCtl.CreateExtTableMaskList(FMGlobals.MaskTablesDNN5_2);
                    }

                    //Check for first DNN 6 masks added
                    Boolean bHas6Masks = false;
                    foreach (ListEntryInfo objListItem in objListCol)
                    {
                        if (objListItem.Text == "PELNEREL_FormPage")
                        {
                            bHas6Masks = true;
                            break;
                        }
                    }

                    if (!bHas6Masks)
                    {//Add the mask list
                        _objFormCtl.CreateExtTableMaskList(FMGlobals.MaskTablesDNN6);
                    }
                }

                //Refresh
                if (DotNetNuke.Application.DotNetNukeContext.Current.Application.Version.Major > 5)
                {
                    // On platform major versions above 5, the browser goes to the dispatcher
                    // control for this module on the current tab, for example with ctl=Dispatcher
                    // and mid=412 for module 412. Earlier versions rebind the menu in the same
                    // response instead.
                    string strURL = Globals.NavigateURL(this.TabId, "", "ctl=Dispatcher", "mid=" + ModuleId);
                    if (bDoRedirect)
                    {
                        Response.StatusCode = 201;
                        Response.AddHeader("Location", strURL);
                    }
                    else
                        Response.Redirect(strURL);
                }
                else
                {
                    // Besides building the items, BindMenu hides the create panel and shows the
                    // menu.
                    BindMenu();
                }
            }
        }
        #endregion

        #region Utility Routines
        private new void InitializeComponent()
        {
        }
        #endregion

        #region Menu Methods
        /// <summary>
        ///Read the settings xml document to get the menu items
        ///IMPORTANT:
        ///The list of admin users will be sent to the client-side code, so this needs to be a valid array of strings
        /// </summary>
        private void BindMenu()
        {
            string strRole = null;
            string strXML = null;
            int intCount = 0;
            int intSubCount = 0;
            XmlNodeList objMenusNodes = null;
            XmlNodeList objSubMenusNodes = null;
            string strID = null;
            string strSubID = null;
            string strTitle = null;
            string strURL = null;
            Boolean bResourceLocalized = false;
            XmlDocument objDoc = new XmlDocument();

            mnuASPMenu.Visible = true;
            phNewForm.Visible = false;

            //Load the menu document.  Copy it to the portal specific folder if it doesn't exist
            string strMenuTemplatePath = Server.MapPath(ControlPath + "assets/xml/" + PortalId + "/DispatchMenu.xml");
            if (!System.IO.File.Exists(strMenuTemplatePath))
            {
                string strPortalFolder = Server.MapPath(ControlPath + "assets/xml/" + PortalId);
                if (!System.IO.Directory.Exists(strPortalFolder)) System.IO.Directory.CreateDirectory(strPortalFolder);
                string strGeneralMenuFile = Server.MapPath(ControlPath + "assets/xml/DispatchMenu.xml");
                if (System.IO.File.Exists(strGeneralMenuFile))
                    System.IO.File.Copy(strGeneralMenuFile, strMenuTemplatePath);
                else
                {
                    Skin.AddModuleMessage(this, Localization.GetString("FileLoad.ErrorMessage", this.LocalResourceFile) + " " + strGeneralMenuFile, ModuleMessage.ModuleMessageType.RedError);
                    return;
                }
            }
            //now bind it to the ASP menu
            MenuItem menu = null;
            MenuItem submItem = null;

            // Clearing first stops a rebind after form creation from duplicating items.
            mnuASPMenu.Items.Clear();

            objDoc.Load(strMenuTemplatePath);
            //get the string out, replace the moduleid and load the doc back in.
            strXML = objDoc.OuterXml;
            // Every [MODULEID] token anywhere in the file becomes this module's id before parsing,
            // so menu URLs can target this module. With ModuleId 412, mid=[MODULEID] becomes
            // mid=412.
            strXML = strXML.Replace("[MODULEID]", ModuleId.ToString());
            objDoc.LoadXml(strXML);
            // Each menuitem element needs Role, id, title and url attributes, because every
            // SelectSingleNode result is dereferenced directly.
            objMenusNodes = objDoc.SelectNodes("//root/menuitem");
            for (intCount = 0; intCount <= objMenusNodes.Count - 1; intCount++)
            {   //first level
                strRole = objMenusNodes[intCount].SelectSingleNode("@Role").Value;
                if (AuthorizeMenuItem(strRole))
                {
                    strID = objMenusNodes[intCount].SelectSingleNode("@id").Value;
                    strTitle = objMenusNodes[intCount].SelectSingleNode("@title").Value;
                    // The title attribute is a resource key. When the local resource file has no
                    // entry for it, GetString returns null and the raw attribute text is shown
                    // instead.
                    strTitle = Localization.GetString(strTitle, this.LocalResourceFile);
                    if (strTitle == null)
                    {
                        strTitle = objMenusNodes[intCount].SelectSingleNode("@title").Value;
                    }
                    strURL = objMenusNodes[intCount].SelectSingleNode("@url").Value;
                    // A comma-separated url becomes extra query parameters on the current tab;
                    // "mctl=edit,mid=412" yields two parameters. An empty url produces a heading
                    // item that cannot be selected.
                    if (strURL != string.Empty)
                        strURL = Globals.NavigateURL(this.TabId, "", strURL.Split(','));
                    menu = new MenuItem();
                    menu.Text = strTitle;
                    menu.NavigateUrl = strURL;
                    menu.Selectable = strURL != string.Empty;
                    mnuASPMenu.Items.Add(menu);

                    //second level
                    objSubMenusNodes = objMenusNodes[intCount].SelectNodes("menuitem");
                    for (intSubCount = 0; intSubCount <= objSubMenusNodes.Count - 1; intSubCount++)
                    {
                        strRole = objSubMenusNodes[intSubCount].SelectSingleNode("@Role").Value;
                        if (AuthorizeMenuItem(strRole))
                        {
                            strSubID = objSubMenusNodes[intSubCount].SelectSingleNode("@id").Value;
                            strTitle = objSubMenusNodes[intSubCount].SelectSingleNode("@title").Value;
                            strTitle = Localization.GetString(strTitle, this.LocalResourceFile);
                            if (strTitle == null)
                            {
                                strTitle = objSubMenusNodes[intSubCount].SelectSingleNode("@title").Value;
                            }
                            strURL = objSubMenusNodes[intSubCount].SelectSingleNode("@url").Value;
                            // Children with an empty url are skipped entirely rather than shown as
                            // labels.
                            if (strURL != string.Empty)
                            {
                                submItem = new MenuItem();
                                submItem.Text = strTitle;

                                // A full web address is kept as is and opens in a new window.
                                // Anything else is treated as comma-separated tab parameters, the
                                // same as at the top level.
                                if (Utility.IsValidWebAddress(strURL))
                                {
                                    submItem.Target = "_blank";
                                }
                                else
                                {
                                    strURL = Globals.NavigateURL(this.TabId, "", strURL.Split(','));
                                }

                                submItem.NavigateUrl = strURL;

                                menu.ChildItems.Add(submItem);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Shows the create panel and attaches a confirm dialog to the button, so the postback runs
        /// only if the user accepts the localized prompt.
        /// </summary>
        private void BindNewForm()
        {
            btnCreateForm.OnClientClick = "if(confirm('" + Localization.GetString("CreateFormMessage", LocalResourceFile) + "') == false) return false;";
            mnuASPMenu.Visible = false;
            phNewForm.Visible = true;
        }

        public void BindAspMenu()
        {
            string strRole = null;
            string strXML = null;
            int intCount = 0;
            XmlNodeList objMenusNodes = null;
            string strID = null;
            string strTitle = null;
            string strURL = null;
            XmlDocument objDoc = new XmlDocument();

            //Load the menu document.  Copy it to the portal specific folder if it doesn't exist
            string strMenuTemplatePath = Server.MapPath(ControlPath + "assets/xml/" + PortalId + "/DispatchMenu.xml");
            if (!System.IO.File.Exists(strMenuTemplatePath))
            {
                string strPortalFolder = Server.MapPath(ControlPath + "assets/xml/" + PortalId);
                if (!System.IO.Directory.Exists(strPortalFolder)) System.IO.Directory.CreateDirectory(strPortalFolder);
                string strGeneralMenuFile = Server.MapPath(ControlPath + "assets/xml/DispatchMenu.xml");
                if (System.IO.File.Exists(strGeneralMenuFile))
                    System.IO.File.Copy(strGeneralMenuFile, strMenuTemplatePath);
                else
                {
                    Skin.AddModuleMessage(this, Localization.GetString("FileLoad.ErrorMessage", this.LocalResourceFile) + " " + strGeneralMenuFile, ModuleMessage.ModuleMessageType.RedError);
                    return;
                }
            }

            objDoc.Load(strMenuTemplatePath);
            //get the string out, replace the moduleid and load the doc back in.
            strXML = objDoc.OuterXml;
            strXML = strXML.Replace("[MODULEID]", ModuleId.ToString());
            objDoc.LoadXml(strXML);
            objMenusNodes = objDoc.SelectNodes("//root/menuitem");
            for (intCount = 0; intCount <= objMenusNodes.Count - 1; intCount++)
            {   //first level
                strRole = objMenusNodes[intCount].SelectSingleNode("@Role").Value;
                if (AuthorizeMenuItem(strRole))
                {
                    strID = objMenusNodes[intCount].SelectSingleNode("@id").Value;
                    strTitle = objMenusNodes[intCount].SelectSingleNode("@title").Value;
                    strTitle = Localization.GetString(strTitle, this.LocalResourceFile);
                    if (strTitle == null)                    
                    {
                        strTitle = objMenusNodes[intCount].SelectSingleNode("@title").Value;
                    }
                    strURL = objMenusNodes[intCount].SelectSingleNode("@url").Value;
                    if (strURL != string.Empty)
                        strURL = Globals.NavigateURL(this.TabId, "", strURL.Split(','));
                }
            }
        }

        /// <summary>
        ///The settings xml may contain a Role attributes.  Determine if the menu
        ///item should be displayed to the current user
        /// </summary>
        /// <param name="role">Menu item role attribute</param>
        /// <returns>True - include item, False - don't include</returns>

        private Boolean AuthorizeMenuItem(string role)
        {
            // Role matching is exact and case-sensitive. SU admits superusers only, Admin admits
            // superusers or portal administrators, and All admits everyone. Any other value,
            // including an empty attribute, hides the item.
            switch (role)
            {
                case "SU":
                    if (bIsSuperUser)
                        return true;
                    else
                        return false;
                case "Admin":
                    if (bIsSuperUser)
                        return true;
                    else if (bIsAdmin)
                        return true;
                    else
                        return false;
                case "All":
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Declares global appPath and templatePath JavaScript variables for client scripts. The
        /// fixed key means the block is emitted once per page even if it is registered again.
        /// </summary>
        private void AddScriptVars()
        {
            string strScript = null;

            strScript = string.Format("var appPath = '{0}';{1}", Request.ApplicationPath, Environment.NewLine);
            strScript += string.Format("var templatePath = '{0}';{1}", TemplateSourceDirectory, Environment.NewLine);
            Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "PELNEREL_DispatcherAddScriptVars", strScript, true);
        }
        #endregion

    }
}
