/*
 * Shows the module's About panel: the product title, a localized version line and, when present,
 * the HTML release notes file beside the control. Page_Load resolves the hosting module control,
 * which error messages attach to, and loads the form settings. On the first request only, it calls
 * BindData to fill the three labels. Errors in either step appear as a red module message, and
 * only Page_Load also logs them.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.WebControls.Expressions;
using System.IO;
using DotNetNuke.Services.Mail;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{
    public class FormAbout : DotNetNuke.Entities.Modules.PortalModuleBase
    {
        protected System.Web.UI.WebControls.Label lblProductName;
        protected System.Web.UI.WebControls.Label lblVersion;
        protected System.Web.UI.WebControls.Label lblReleaseNotes;

        #region Web Form Designer generated code
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
        }
        #endregion

        private object designerPlaceholderDeclaration;

        private FormSettings objFormSettings;

        private DotNetNuke.Entities.Modules.PortalModuleBase _loaderCtl;
        /// <summary>
        /// The module that error and status messages attach to. The getter falls back to this
        /// control when nothing was assigned, so callers always get a non-null target.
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
                // Assumes the grandparent control is the module that loaded this one. Any other
                // type makes the cast throw, which the catch below reports.
                LoaderCtl = (DotNetNuke.Entities.Modules.PortalModuleBase)this.Parent.Parent;

                // store these settings in page so controls can access
               objFormSettings = Utility.GetFormSettings(ModuleId);

                // Labels are filled only on the first request; on postbacks they keep their text
                // through view state by default.
                if (!Page.IsPostBack)
                {
                    BindData();
                }
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
            }

        }
        #endregion

        #region Database Methods

        #endregion

        #region Form Methods
        #endregion

        #region Helper Methods

        private void BindData()
        {
            try
            {

                FormController objCtrl = new FormController(ModuleId);
                FormInfo objFormInfo = objCtrl.FormInfo;

                lblProductName.Text = Utility.GetAppTitle();
                // The localized Version string is a format pattern whose placeholder receives the
                // application version.
                lblVersion.Text = string.Format(DotNetNuke.Services.Localization.Localization.GetString("Version", this.LocalResourceFile), Utility.GetAppVersion());

               // ReleaseNotes.htm is looked up in the control's own template directory and mapped
               // to a physical path; if the file doesn't exist, the label stays empty.
               string fileName = Path.Combine(this.TemplateSourceDirectory, "ReleaseNotes.htm");
               fileName = System.Web.HttpContext.Current.Server.MapPath(fileName);
               if (File.Exists(fileName))
               {
                   using (StreamReader input = File.OpenText(fileName))
                   {
                       // The file content goes into the label unchanged, so its HTML renders as
                       // markup.
                       lblReleaseNotes.Text = input.ReadToEnd();
                   }
               }
                
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
            }
        }
        #endregion

    }
}
