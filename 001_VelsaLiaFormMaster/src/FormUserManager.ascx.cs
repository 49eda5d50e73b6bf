/*
 * Lets an editor decide whether a form submission also registers a portal user, which form fields
 * supply the username, password, first name, last name and email, and which portal roles that user
 * receives. Page_Load checks edit access and loads the module's form settings on every request,
 * but fills the lists only on the first load. BindData fills each dropdown with the module's form
 * controls and selects the saved field. cmdUpdate_Click writes the selections back into the shared
 * objFormSettings and saves each one as a module setting. The checkbox handler and BindData keep
 * the required-field validators enabled only while registration is on.
 */
using System;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.Security;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security.Roles;

namespace VelsaLia.FormMaster
{
    public class FormUserManager : PortalModuleBase
    {
        #region "Controls"
        protected UserControl lblRegisterUser;
        protected UserControl lblUserNameField;
        protected UserControl lblPassword;
        protected UserControl lblFirstNameField;
        protected UserControl lblLastNameField;
        protected UserControl lblEmailField;
        protected UserControl lblUserRoles;
        protected UserControl dummy;
        protected HtmlTable tblHeading;
        protected Label lblHeading;
        protected CheckBoxList cblUserRoles;
        protected LinkButton cmdUpdate;
        protected CheckBox chkRegisterUser;
        protected DropDownList lstUserNameField;
        protected DropDownList lstPasswordField;
        protected DropDownList lstFirstNameField;
        protected DropDownList lstLastNameField;
        protected DropDownList lstEmailField;
        protected RequiredFieldValidator rfvUserNameField;
        protected RequiredFieldValidator rfvPasswordField;
        protected RequiredFieldValidator rfvFirstNameField;
        protected RequiredFieldValidator rfvLastNameField;
        protected RequiredFieldValidator rfvEmailField;
        #endregion

        #region "Private Members"
        /// <summary>
        /// Module record for the loader's module id, used only for the edit-permission check.
        /// </summary>
        private ModuleInfo modInfo = null;
        /// <summary>
        /// Set in Page_Load on every request, including postbacks, so cmdUpdate_Click, which runs
        /// after Page_Load, can change and save it.
        /// </summary>
        private FormSettings objFormSettings;
        private string strOperationSuccess;
        #endregion

        #region "Public Properties"
        private PortalModuleBase _loaderCtl;
        /// <summary>
        /// Falls back to this control until Page_Load assigns the grandparent, so error reporting
        /// still has a target if that assignment fails.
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

        #region Web Form Designer generated code
        private void Page_Init(object sender, EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
        }

        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
        }
        #endregion

        #region Event Methods

        protected void Page_Load(System.Object sender, System.EventArgs e)
        {
            try
            {
                // Expects the control to sit two levels below a PortalModuleBase; any other parent
                // chain makes the cast throw, and the catch below reports it against this control
                // instead.
                LoaderCtl = (PortalModuleBase)this.Parent.Parent;

                ModuleController objModule = new ModuleController();
                modInfo = objModule.GetModule(LoaderCtl.ModuleId);

                UserInfo userInfo = UserController.GetCurrentUserInfo();

                // Superusers and members of Administrators skip the module check; everyone else
                // needs Edit access to the module or is redirected to the home page.
                if (!userInfo.IsSuperUser && (!PortalSecurity.IsInRole("Administrators")))
                {
                    if (!DotNetNuke.Security.Permissions.ModulePermissionController.HasModuleAccess(SecurityAccessLevel.Edit, "edit", modInfo))
                        Response.Redirect("~/Default.aspx",true);
                }

                strOperationSuccess = Localization.GetString("OperationSuccess", this.LocalResourceFile);
                objFormSettings = Utility.GetFormSettings(ModuleId, 60d);

                // Binding only on the first load keeps the lists and checkboxes from overwriting
                // the user's posted choices before cmdUpdate_Click reads them.
                if (!Page.IsPostBack)
                {
                    BindData();
                }

                // AJAX is turned off for any agent without "MSIE" and for any Mac platform, so IE
                // on Windows is the only case that keeps it.
                if (!Request.UserAgent.Contains("MSIE") || Request.Browser.Platform.Contains("Mac"))
                {
                    if (DotNetNuke.Framework.AJAX.IsInstalled())
                    {
                        Utility.DisableAjax(this);
                    }
                }
            }
            catch (Exception ex)
            {
                Exceptions.ProcessModuleLoadException(LoaderCtl, ex);
            }
        }

        protected void cmdUpdate_Click(object sender, EventArgs e)
        {
            try
            {
                // Rebuilds the role list from scratch; with "Editors" and "Members" checked it
                // becomes "Editors,Members,", and the trailing comma is then cut to give
                // "Editors,Members".
                objFormSettings.UserRoles = "";

                foreach (ListItem li in cblUserRoles.Items)
                {
                    if (li.Selected)
                    {
                        objFormSettings.UserRoles = objFormSettings.UserRoles + li.Text + ",";
                    }
                }

                // Skips trimming when no role is checked, since Substring(0, -1) on the empty
                // string would throw.
                if (objFormSettings.UserRoles.Length > 0)
                {
                    objFormSettings.UserRoles = objFormSettings.UserRoles.Substring(0, objFormSettings.UserRoles.Length - 1);
                }

                ModuleController objModules = new ModuleController();

                // A dropdown left on its placeholder saves "-1" as the field name.
                objFormSettings.RegisterUser = chkRegisterUser.Checked;
                objFormSettings.UserNameField = lstUserNameField.SelectedValue;
                objFormSettings.PasswordField = lstPasswordField.SelectedValue;
                objFormSettings.FirstNameField = lstFirstNameField.SelectedValue;
                objFormSettings.LastNameField = lstLastNameField.SelectedValue;
                objFormSettings.EmailField = lstEmailField.SelectedValue;

                objModules.UpdateModuleSetting(ModuleId, "UserRoles", objFormSettings.UserRoles);
                // Stored through bool.ToString, so the saved text is "True" or "False".
                objModules.UpdateModuleSetting(ModuleId, "RegisterUser", objFormSettings.RegisterUser.ToString());
                objModules.UpdateModuleSetting(ModuleId, "UserNameField", objFormSettings.UserNameField);
                objModules.UpdateModuleSetting(ModuleId, "PasswordField", objFormSettings.PasswordField);
                objModules.UpdateModuleSetting(ModuleId, "FirstNameField", objFormSettings.FirstNameField);
                objModules.UpdateModuleSetting(ModuleId, "LastNameField", objFormSettings.LastNameField);
                objModules.UpdateModuleSetting(ModuleId, "EmailField", objFormSettings.EmailField);

                Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, ModuleMessage.ModuleMessageType.GreenSuccess);
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(LoaderCtl, exc);
            }
        }

        /// <summary>
        /// Fires when the checkbox posts back and applies the same enabled state that BindData sets
        /// from the saved setting.
        /// </summary>
        protected void chkRegisterUser_CheckedChanged(object sender, EventArgs e)
        {
            rfvUserNameField.Enabled = chkRegisterUser.Checked;
            rfvPasswordField.Enabled = chkRegisterUser.Checked;
            rfvFirstNameField.Enabled = chkRegisterUser.Checked;
            rfvLastNameField.Enabled = chkRegisterUser.Checked;
            rfvEmailField.Enabled = chkRegisterUser.Checked;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Binds data. 
        /// </summary>
        private void BindData()
        {
            // Controller scoped to this module; the same instance fills all five dropdowns with
            // identical option lists.
            Business.FormController objFormCtl = new Business.FormController(ModuleId);

            chkRegisterUser.Checked = objFormSettings.RegisterUser;

            //Username field
            objFormCtl.BindDynamicControls(lstUserNameField, ModuleId, false, true, true, true, true);
            // A "-1" placeholder goes first so that a list with no saved or matching field still
            // shows a neutral choice.
            lstUserNameField.Items.Insert(0, new ListItem(Localization.GetString("Select.Text", Utility.GetSharedResourceFile()), "-1"));
            // When the saved field no longer exists, FindByValue returns null and IndexOf gives
            // -1, which clears the selection and leaves the placeholder showing.
            lstUserNameField.SelectedIndex = lstUserNameField.Items.IndexOf(lstUserNameField.Items.FindByValue(objFormSettings.UserNameField));

            //Password field
            objFormCtl.BindDynamicControls(lstPasswordField, ModuleId, false, true, true, true, true);
            lstPasswordField.Items.Insert(0, new ListItem(Localization.GetString("Select.Text", Utility.GetSharedResourceFile()), "-1"));
            lstPasswordField.SelectedIndex = lstPasswordField.Items.IndexOf(lstPasswordField.Items.FindByValue(objFormSettings.PasswordField));

            //First name field
            objFormCtl.BindDynamicControls(lstFirstNameField, ModuleId, false, true, true, true, true);
            lstFirstNameField.Items.Insert(0, new ListItem(Localization.GetString("Select.Text", Utility.GetSharedResourceFile()), "-1"));
            lstFirstNameField.SelectedIndex = lstFirstNameField.Items.IndexOf(lstFirstNameField.Items.FindByValue(objFormSettings.FirstNameField));

            //Last name field
            objFormCtl.BindDynamicControls(lstLastNameField, ModuleId, false, true, true, true, true);
            lstLastNameField.Items.Insert(0, new ListItem(Localization.GetString("Select.Text", Utility.GetSharedResourceFile()), "-1"));
            lstLastNameField.SelectedIndex = lstLastNameField.Items.IndexOf(lstLastNameField.Items.FindByValue(objFormSettings.LastNameField));

            //Email field
            objFormCtl.BindDynamicControls(lstEmailField, ModuleId, false, true, true, true, true);
            lstEmailField.Items.Insert(0, new ListItem(Localization.GetString("Select.Text", Utility.GetSharedResourceFile()), "-1"));
            lstEmailField.SelectedIndex = lstEmailField.Items.IndexOf(lstEmailField.Items.FindByValue(objFormSettings.EmailField));

            // Sets the validators from the saved value here because the checkbox handler runs only
            // when the box changes, not on the first load.
            if (objFormSettings.RegisterUser)
            {
                rfvUserNameField.Enabled = true;
                rfvPasswordField.Enabled = true;
                rfvFirstNameField.Enabled = true;
                rfvLastNameField.Enabled = true;
                rfvEmailField.Enabled = true;
            }
            else
            {
                rfvUserNameField.Enabled = false;
                rfvPasswordField.Enabled = false;
                rfvFirstNameField.Enabled = false;
                rfvLastNameField.Enabled = false;
                rfvEmailField.Enabled = false;
            }

            RoleController objRoles = new RoleController();
            // Offers every role of the current portal as a checkbox.
            cblUserRoles.DataSource = objRoles.GetPortalRoles(PortalId);
            cblUserRoles.DataBind();

            // Walks backward so that removing an item does not shift the items still to be
            // checked; items whose value is "0" or "1" are dropped.
            for (int i = cblUserRoles.Items.Count - 1; i >= 0; i--)
            {
                if (cblUserRoles.Items[i].Value == "0" || cblUserRoles.Items[i].Value == "1")
                {
                    cblUserRoles.Items.Remove(cblUserRoles.Items[i]);
                }
            }

            string[] userRolesList = null;

            //Select the User Roles inside the CheckboxList
            if (objFormSettings.UserRoles != string.Empty)
            {
                userRolesList = objFormSettings.UserRoles.Split(',');
                for (int idx = 0; idx <= userRolesList.Length - 1; idx++)
                {
                    // FindByText returns null for a missing name, which is why the match is tested
                    // before it is selected.
                    if (cblUserRoles.Items.FindByText(userRolesList[idx]) != null)
                        cblUserRoles.Items.FindByText(userRolesList[idx]).Selected = true;
                }
            }

       }

        #endregion
    }

}
