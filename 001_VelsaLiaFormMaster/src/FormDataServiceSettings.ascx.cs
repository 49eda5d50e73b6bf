/*
 * A settings control for the module's web service that only super users and portal administrators
 * may use. On load it checks whether FormData.asmx exists in the module folder. If it does not,
 * the control shows a table that offers to rename FormData.asmx.config into place; if it does, it
 * shows the configuration table, where portal roles are picked and saved in the WsAccessRoles
 * module setting. Page_Load must run before the click handlers, because it sets objFormSettings,
 * the success text and LoaderCtl, which they use. Errors are passed to the platform's module
 * exception handling against LoaderCtl.
 */
using VelsaLia.FormMaster;

using System;
using System.IO;
using System.Web;
using System.Data;
using System.Data.SqlClient;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Web.Security;

namespace VelsaLia.FormMaster
{	
	public class FormDataServiceSettings : DotNetNuke.Entities.Modules.PortalModuleBase
	{
		#region " Controls "

		protected System.Web.UI.HtmlControls.HtmlTable tblFileRename;
		protected System.Web.UI.WebControls.Label lblMessage;
		protected System.Web.UI.WebControls.Button cmdRenameAsmx;
		protected System.Web.UI.UserControl lblAccessRoles;
		protected System.Web.UI.UserControl lblWsUrl;
		protected System.Web.UI.HtmlControls.HtmlTable tblWsConfig;
		protected System.Web.UI.WebControls.Label lblHeading;
		protected System.Web.UI.WebControls.CheckBoxList cblAccessRoles;
		protected System.Web.UI.WebControls.LinkButton cmdUpdate;
		protected System.Web.UI.WebControls.TextBox txtWsUrl;

		#endregion

		#region " Private Members " 
		
		/// <summary>
		/// Stays null until Page_Load sets it; the LoaderCtl getter falls back to this control.
		/// </summary>
		private DotNetNuke.Entities.Modules.PortalModuleBase _loaderCtl = null;
        private FormSettings objFormSettings;
        private string strOperationSuccess;
		#endregion
		
		#region " Private Methods "
                
         
		private void Page_Init(System.Object sender, System.EventArgs e)
		{
			//
			//CODEGEN: This method call is required by the Web Form Designer
			//Do not modify it using the code editor.
			//
			InitializeComponent();
			
		}
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary> 
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{  
		}
				
		private void Page_Load(System.Object sender, System.EventArgs e)
		{
			try 
			{
                DotNetNuke.Entities.Users.UserInfo currUserInfo = DotNetNuke.Entities.Users.UserController.GetCurrentUserInfo();
                // Users who are neither super users nor in the Administrators role are sent to the
                // home page before anything else is set up.
                if (!currUserInfo.IsSuperUser && !DotNetNuke.Security.PortalSecurity.IsInRole("Administrators")) { Response.Redirect("~/Default.aspx"); }

				// The hosting module is taken to be the grandparent control; if Parent.Parent is
				// not a PortalModuleBase, the cast throws and the catch below handles it.
				LoaderCtl = (DotNetNuke.Entities.Modules.PortalModuleBase)Parent.Parent;

                string appPath = Utility.GetAppPath();

                // The module folder path is built with backslashes and then turned into a physical
                // path by Server.MapPath.
                appPath += "DesktopModules\\VelsaLia_FormMaster";

                string newFileName = appPath + "\\FormData.asmx";

                newFileName = Server.MapPath(newFileName);

                // Whether the file exists decides which of the two tables is visible: when
                // FormData.asmx is present the configuration table shows, and when it is absent
                // the rename table shows.
                if (File.Exists(newFileName))
                {
                    tblFileRename.Visible = false;
                    tblWsConfig.Visible = true;
                }
                else
                {
                    tblFileRename.Visible = true;
                    tblWsConfig.Visible = false;  
                }

                strOperationSuccess = DotNetNuke.Services.Localization.Localization.GetString("OperationSuccess", this.LocalResourceFile);

                // Loads the module's settings, which BindData reads and cmdUpdate_Click changes.
                objFormSettings = VelsaLia.FormMaster.Utility.GetFormSettings(this.ModuleId, 60);

                lblHeading.Text = DotNetNuke.Services.Localization.Localization.GetString("HeadingMsg", this.LocalResourceFile);
                
                			
				// Binding only on the first request keeps the user's checkbox choices across a
				// postback, so cmdUpdate_Click sees what was checked.
				if (!Page.IsPostBack) 
				{
                    BindData();
                }

                // For browsers whose user agent lacks "MSIE", or whose platform contains "Mac",
                // AJAX is turned off for this control when it is installed.
                if (!Request.UserAgent.Contains("MSIE") || Request.Browser.Platform.Contains("Mac"))
                {
                    if (DotNetNuke.Framework.AJAX.IsInstalled())
                    {
                        VelsaLia.FormMaster.Utility.DisableAjax(this);
                    }        
                }   
                
                           
			} 
			catch (Exception exc)  
			{
				//Module failed to load
				DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(LoaderCtl, exc);
				
			}
		}
		
		#endregion
		
		#region " Event Methods"
		
			
		
		protected void cmdUpdate_Click(System.Object sender, System.EventArgs e)
		{
            try
            {
                // The role list is rebuilt from the checked items alone. For example, checking
                // "Registered Users" and "Editors" gives "Registered Users,Editors,", and the
                // trailing comma is cut off below. With nothing checked, an empty string is saved.
                objFormSettings.WsAccessRoles = "";
                foreach (ListItem item in this.cblAccessRoles.Items)
                {
                    if (item.Selected)
                    {
                        objFormSettings.WsAccessRoles += item.Text + ",";
                
                    }
                }
                if (objFormSettings.WsAccessRoles.Length > 0) { objFormSettings.WsAccessRoles = objFormSettings.WsAccessRoles.Substring(0, objFormSettings.WsAccessRoles.Length - 1); }
                
                DotNetNuke.Entities.Modules.ModuleController objMC = new DotNetNuke.Entities.Modules.ModuleController();
                // Stores the joined role names under this module's WsAccessRoles setting key.
                objMC.UpdateModuleSetting(this.ModuleId, "WsAccessRoles", objFormSettings.WsAccessRoles);
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.GreenSuccess);
            }
            catch (Exception exc)
            {
                DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(LoaderCtl, exc);
            }
		}

        /// <summary>
        /// Renames FormData.asmx.config to FormData.asmx only when the source exists and the target
        /// does not, so a second click does nothing. The tables switch only after a rename. There
        /// is no try/catch here, so a file system error is not routed through the module exception
        /// handling.
        /// </summary>
        protected void cmdRenameAsmx_Click(object sender, EventArgs e)
        {
            string appPath = Utility.GetAppPath();

            appPath += "DesktopModules\\VelsaLia_FormMaster";

            string currFileName = appPath + "\\FormData.asmx.config";
            string newFileName = appPath + "\\FormData.asmx";

            currFileName = Server.MapPath(currFileName);
            newFileName = Server.MapPath(newFileName);

            if (File.Exists(currFileName))
            {
                if (!File.Exists(newFileName))
                {
                    // Microsoft.VisualBasic FileSystem.Rename moves the file to the new name in
                    // the same folder.
                    Microsoft.VisualBasic.FileSystem.Rename(currFileName, newFileName);
                    tblFileRename.Visible = false;
                    tblWsConfig.Visible = true;  
                }
            }
        }

		#endregion
		
		#region " Methods "
                                       
        /// <summary>
        /// Fills the checklist with the portal's roles, then checks each stored role name that
        /// matches an item's text. Stored names that match no role are ignored, and because the
        /// split does not trim, a name must match the item text exactly.
        /// </summary>
        private void BindData()
        {
            DotNetNuke.Security.Roles.RoleController objRoles = new DotNetNuke.Security.Roles.RoleController();
            cblAccessRoles.DataSource = objRoles.GetPortalRoles(this.PortalId);
            cblAccessRoles.DataBind();

            string[] arRoles;

            if (objFormSettings.WsAccessRoles != string.Empty)
            {
                arRoles = objFormSettings.WsAccessRoles.Split(',');

                for (int i = 0; i <= arRoles.Length - 1; i++)
                {
                    if (cblAccessRoles.Items.FindByText(arRoles[i]) != null)
                    {
                        cblAccessRoles.Items.FindByText(arRoles[i]).Selected = true;
                    }                   
                }
            }
            // The shown URL is the portal alias followed by the module's FormData.asmx path,
            // written with forward slashes unlike the physical paths built above.
            txtWsUrl.Text = Utility.GetPortalAlias(PortalId) + "DesktopModules/Velsalia_FormMaster/FormData.asmx";
         }
		
		#endregion

        #region "Shared Properties"

        /// <summary>
        /// Returns the hosting module set in Page_Load, or this control itself if none was set, so
        /// error reporting and success messages always have a module control to attach to.
        /// </summary>
        public DotNetNuke.Entities.Modules.PortalModuleBase LoaderCtl
        {
            get
            {
                if (_loaderCtl == null)
                {
                    _loaderCtl = this;
                }
                return _loaderCtl;
            }
            set { _loaderCtl = value; }
        }
        #endregion
    }
	
}
