/*
 * Lets super users and portal administrators set the connection string and SQL query stored with
 * the form, test the query against the database and insert placeholder tokens into it. Page_Load
 * checks access and wires the token-insert button to a client script when the script file exists.
 * It then loads localized messages and settings, and on the first request fills the text boxes and
 * token list through BindData. Both Update and Test go through TestQuery: Update saves only when
 * the test passes, and Test only shows the results grid.
 */
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Data.OleDb;
using System.Data.SqlClient;
using DotNetNuke.Services.FileSystem;
using System.Data.Odbc;
using System.IO;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{
    public class FormQuery : DotNetNuke.Entities.Modules.PortalModuleBase
    {
        #region Web Form Designer generated code
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
        }
        #endregion

        private object designerPlaceholderDeclaration;

        private FormSettings objFormSettings;
        private string strOperationSuccess;
        private string strInvalidQuery;

        private DotNetNuke.Entities.Modules.PortalModuleBase _loaderCtl;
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
            set
            {
                _loaderCtl = value;
            }
        }

        #region Event Handlers

        private void Page_Init(System.Object sender, System.EventArgs e)
        {
            //CODEGEN: This method call is required by the Web Form Designer
            //Do not modify it using the code editor.
            InitializeComponent();
        }

        private void Page_Load(System.Object sender, System.EventArgs e)
        {
            try
            {
                // Anyone who is neither a super user nor in the Administrators role is redirected
                // to the site home page. The redirect ends the response, so the rest of Page_Load
                // does not run for them.
                DotNetNuke.Entities.Users.UserInfo objUsrInfo = DotNetNuke.Entities.Users.UserController.GetCurrentUserInfo();

                if (objUsrInfo.IsSuperUser == false && DotNetNuke.Security.PortalSecurity.IsInRole("Administrators") == false)
                {
                    Response.Redirect("~/Default.aspx");
                }

                LoaderCtl = (DotNetNuke.Entities.Modules.PortalModuleBase)this.Parent.Parent;

                // The insert button depends on InsertAtCursor.js under the control's folder;
                // without the file, the button is hidden instead of wired up.
                if (System.IO.File.Exists(Server.MapPath(this.ControlPath + "assets/js/InsertAtCursor.js")))
                {
                    // The script is keyed by this control's type name, so it is emitted once per
                    // page even if several instances load.
                    if (!Page.ClientScript.IsClientScriptBlockRegistered(this.GetType(), this.GetType().ToString()))
                    {
                        System.IO.StreamReader js = System.IO.File.OpenText(Server.MapPath(this.ControlPath + "assets/js/InsertAtCursor.js"));
                        Page.ClientScript.RegisterClientScriptBlock(this.GetType(), this.GetType().ToString(), js.ReadToEnd(), false);
                        js.Close();
                    }
                    // The client click calls PELNEREL_InsertAtCursor with the query box and token
                    // list client IDs and returns its result, so a false return stops the
                    // postback.
                    cmdInsertQueryToken.OnClientClick = "return PELNEREL_InsertAtCursor('" + txtQuery.ClientID + "','" + lstQueryTokens.ClientID + "');";
                }
                else
                {
                    cmdInsertQueryToken.Visible = false;
                }

                strOperationSuccess = DotNetNuke.Services.Localization.Localization.GetString("OperationSuccess", this.LocalResourceFile);
                strInvalidQuery = DotNetNuke.Services.Localization.Localization.GetString("InvalidQuery", this.LocalResourceFile);

                // store these settings in page so controls can access
                objFormSettings = Utility.GetFormSettings(ModuleId);

                if (!Page.IsPostBack)
                {
                    BindData();
                }

                // disable ajax when not IE
                // Firefox and some other browsers do not display the validation controls correctly with ajax.              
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
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
            }
        }


        protected void cmdUpdate_Click(object sender, System.EventArgs e)
        {
            try
            {

                // The settings are saved only when TestQuery passes, which means an empty query or
                // one that returns at least one row. A query with no rows, or one that fails,
                // leaves the stored values as they were.
                if (TestQuery(false))
                {
                    FormController objCtrl = new FormController(ModuleId);
                    FormInfo objFormInfo = objCtrl.FormInfo;

                    // The connection string and query are always stored together as one update.
                    objFormInfo.ConnectionString = txtConnection.Text;
                    objFormInfo.FormQuery = txtQuery.Text;
                    objCtrl.Update(objFormInfo);
                    DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, strOperationSuccess, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.GreenSuccess);
                }
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
            }


        }

        protected void cmdTestQuery_Click(object sender, System.EventArgs e)
        {
            TestQuery(true);
        }
        #endregion

        #region Database Methods
        #endregion

        #region Form Methods
        #endregion

        #region Helper Methods

        /// <summary>
        /// Fills the text boxes with the stored connection and query, then rebuilds the token list:
        /// first one entry per profile property, then the fixed user tokens and the URL and session
        /// placeholders.
        /// </summary>
        private void BindData()
        {
            try
            {
                FormController objCtrl = new FormController(ModuleId);
                FormInfo objFormInfo = objCtrl.FormInfo;

                txtConnection.Text = objFormInfo.ConnectionString;
                txtQuery.Text = objFormInfo.FormQuery;

                DotNetNuke.Entities.Profile.ProfilePropertyDefinitionCollection arDefs = objCtrl.GetProfileProperties();

                lstQueryTokens.Items.Clear();
                foreach (DotNetNuke.Entities.Profile.ProfilePropertyDefinition objPD in arDefs)
                {
                    // Each profile property shows as its category and name, with the name wrapped
                    // in # as the value. For example, category Basic and name City show "Basic:
                    // City" and insert #City#.
                    lstQueryTokens.Items.Add(new ListItem(objPD.PropertyCategory + ": " + objPD.PropertyName, "#" + objPD.PropertyName + "#"));
                }

                lstQueryTokens.Items.Add(new ListItem(DotNetNuke.Services.Localization.Localization.GetString("UserID", Utility.GetSharedResourceFile()), "#UserID#"));
                lstQueryTokens.Items.Add(new ListItem(DotNetNuke.Services.Localization.Localization.GetString("UserName", Utility.GetSharedResourceFile()), "#UserName#"));
                lstQueryTokens.Items.Add(new ListItem(DotNetNuke.Services.Localization.Localization.GetString("FullName", Utility.GetSharedResourceFile()), "#FullName#"));
                lstQueryTokens.Items.Add(new ListItem(DotNetNuke.Services.Localization.Localization.GetString("DisplayName", Utility.GetSharedResourceFile()), "#DisplayName#"));

                // The URL and session tokens carry placeholder parameter names that stay as
                // written until edited in the query box.
                lstQueryTokens.Items.Add(new ListItem(DotNetNuke.Services.Localization.Localization.GetString("URLToken", Utility.GetSharedResourceFile()), "#URL:YOURURLPARAMNAME#"));
                lstQueryTokens.Items.Add(new ListItem(DotNetNuke.Services.Localization.Localization.GetString("SessionToken", Utility.GetSharedResourceFile()), "#SESSION:YOURSESSIONPARAMNAME#"));
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
            }

        }

        /// <summary>
        /// Runs the query text against the connection text through FormController.GetQueryData. It
        /// returns true for an empty query or any result with rows. No rows adds a yellow warning
        /// and returns false, and an exception adds a red message and returns false.
        /// </summary>
        private bool TestQuery(bool showResults)
        {
            bool rtnVal = false;
            string strSql = null;


        

            strSql = txtQuery.Text;

            try
            {

                if (string.IsNullOrEmpty(strSql))
                {
                    rtnVal = true;
                }

                else
                {

                    FormController objCtrl = new FormController(ModuleId);
                    DataTable dt = objCtrl.GetQueryData(txtConnection.Text, strSql);
                    if (dt.Rows.Count > 0)
                    {
                        gvQueryResults.DataSource = dt;
                        gvQueryResults.DataBind();
                        gvQueryResults.Visible = true;
                        rtnVal = true;
                    }
                    else
                    {
                        DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, DotNetNuke.Services.Localization.Localization.GetString("NoResults", this.LocalResourceFile), DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.YellowWarning);
                    }
                    // This overrides the assignment above: on Update (showResults false) the grid
                    // is bound but hidden, and on Test it is shown whether or not rows came back.
                    gvQueryResults.Visible = showResults;
                }
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
            }

            return rtnVal;

        }
        #endregion

        protected System.Web.UI.WebControls.Label lblHeading;
        protected System.Web.UI.WebControls.LinkButton cmdUpdate;
        protected System.Web.UI.WebControls.LinkButton cmdTestQuery;
        protected System.Web.UI.WebControls.TextBox txtQuery;
        protected System.Web.UI.WebControls.TextBox txtConnection;
        protected System.Web.UI.WebControls.GridView gvQueryResults;
        protected System.Web.UI.WebControls.DropDownList lstQueryTokens;
        protected System.Web.UI.WebControls.LinkButton cmdInsertQueryToken;
        protected System.Web.UI.UserControl lblConnection;
        protected System.Web.UI.UserControl lblQuery;
        protected System.Web.UI.UserControl lblQueryTokens;

        protected System.Web.UI.UserControl dummy;
        protected System.Web.UI.WebControls.Label lblResults;
    }
}
