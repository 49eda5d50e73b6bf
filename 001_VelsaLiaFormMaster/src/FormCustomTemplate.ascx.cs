/*
 * Lets an editor view and replace the custom HTML template stored in the form definition, next to
 * a list of tokens drawn from the form's controls. Page_Load parses the definition into xFormDoc
 * and keeps the controller in objFormCtl. Both must be set before cmdUpdate_Click runs, and they
 * are, because click events are raised after Load. BindTokens runs on every request and merges all
 * pages' controls into one document for the tokens XSLT, while BindData fills the editor only on
 * the first request. Saving swaps the CustomTemplate element in xFormDoc and writes the whole
 * definition back.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.Linq;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Xml;
using VelsaLia.FormMaster.Business;
using Telerik.Web.UI;
using DotNetNuke.Security.Profile;
using DotNetNuke.Security;
using System.Security;
using System.IO;
using System.Web.UI.WebControls.Expressions;
using DotNetNuke.Entities.Users;


namespace VelsaLia.FormMaster
{
    public class FormCustomTemplate : DotNetNuke.Entities.Modules.PortalModuleBase
    {
        #region Web Form Designer generated code
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
        }
        #endregion

        private object designerPlaceholderDeclaration;

        private FormInfo objFormInfo;
        /// <summary>
        /// The parsed form definition, rebuilt from the stored text on every request;
        /// cmdUpdate_Click edits it in place before saving.
        /// </summary>
        private XDocument xFormDoc;
        private FormController objFormCtl;
        private FormSettings objFormSettings;
        private string strOperationSuccess;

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
                LoaderCtl = (DotNetNuke.Entities.Modules.PortalModuleBase)this.Parent.Parent;
                strOperationSuccess = DotNetNuke.Services.Localization.Localization.GetString("OperationSuccess", this.LocalResourceFile);

                // store these settings in page so controls can access
                objFormSettings = Utility.GetFormSettings(ModuleId);

                objFormCtl = new FormController(ModuleId);
                objFormInfo = objFormCtl.FormInfo;

                // load definition so we can extract existing custom template
                xFormDoc = XDocument.Parse(objFormInfo.FormDefinition);

                // Tokens are bound on postbacks too, not only on the first request.
                BindTokens();

                if (!Page.IsPostBack)
                {
                    BindData();
                }

                if (DotNetNuke.Framework.AJAX.IsInstalled())
                {
                    Utility.DisableAjax(this);
                }

            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(LoaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
            }

        }

        protected void cmdUpdate_Click(object sender, System.EventArgs e)
        {
            XElement xOldTemplate = null;
            try
            {
                // delete previous template data
                xOldTemplate = xFormDoc.Root.Elements("CustomTemplate").ElementAtOrDefault(0);
                if (xOldTemplate != null)
                {
                    xOldTemplate.Remove();
                }
                // store the new custom template
                xFormDoc.Root.Add(
                         new XElement("CustomTemplate", new XCData(htmlEditor.Text)));

                // The whole definition document is serialized and saved with the current user's
                // id.
                objFormCtl.UpdateFormDefinition(ModuleId, xFormDoc.ToString(), UserId);

                DotNetNuke.UI.Skins.Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.GreenSuccess);
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(LoaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
            }
        }
        #endregion

        #region Database Methods
        #endregion


        #region Form Methods
        private void BindData()
        {
           XElement xCustomTemplate = null;

           // The definition's own template wins; page 1's data is only the fallback.
           xCustomTemplate = xFormDoc.Root.Elements("CustomTemplate").ElementAtOrDefault(0);
            // if custom template is blank, copy default template
            if (xCustomTemplate == null)
            {
                XDocument xPage1 = XDocument.Parse(objFormCtl.Pages[0].PageData);
                xCustomTemplate = xPage1.Root.Elements("CustomTemplate").ElementAtOrDefault(0);
            }

            if (xCustomTemplate != null)
            {
                // Note: automatic decode of the custom template did not work, 
                // so we need to decode it manually to display it correctly. 
                htmlEditor.Text = Server.HtmlDecode(xCustomTemplate.Value);
            }
        }
        #endregion

        #region Helper Methods

       

       private void BindTokens()
        {
            XsltArgumentList xslArg = new XsltArgumentList();
            XDocument xmlDoc = null;

            // Page 1's document is the base of the merged token source. It is parsed fresh here,
            // so the changes below never touch the stored page data.
            XDocument xPage1 = XDocument.Parse(objFormCtl.Pages[0].PageData);

            // Page 1's data must contain a Controls element whenever later pages exist, since
            // pageCtls is the target of every Add below.
            System.Xml.Linq.XElement pageCtls = xPage1.Root.Elements("Controls").ElementAtOrDefault(0);
            IEnumerable<XElement> ctls;
            // All control templates are same for all pages with distinct ids, so we can just merge all controls together.
            foreach (FormPageInfo page in objFormCtl.Pages)
            {
                // Page 1's controls are already in the base, so only later pages are merged. With
                // pages 1, 2 and 3, the Control elements of page 2 and then page 3 are appended
                // after page 1's, in the order of objFormCtl.Pages.
                if (page.PageNum > 1)
                {
                    xmlDoc = XDocument.Parse(page.PageData);
                    ctls = xmlDoc.Root.Elements("Controls").Elements("Control");
                    foreach (XElement node in ctls)
                    {
                        // The node still belongs to its own page document, so LINQ to XML adds a
                        // copy and leaves that document unchanged.
                        pageCtls.Add(node);
                    }
                }
            }

            // The merged XDocument is serialized and reloaded as an XPathDocument because the Xml
            // control takes an XPathNavigator. The transform gets an empty argument list and the
            // tokens.xslt stylesheet.
            TextReader tr = new StringReader((xPage1).ToString());
            XPathDocument document = new XPathDocument(tr);   
            xmlTokens.XPathNavigator = document.CreateNavigator();
            xmlTokens.TransformArgumentList = xslArg;
            xmlTokens.TransformSource = "assets/xslt/tokens.xslt";
        
        }
       
        #endregion

        protected System.Web.UI.HtmlControls.HtmlTable tblCustomTemplate;
        protected DotNetNuke.UI.UserControls.TextEditor htmlEditor;
        protected System.Web.UI.WebControls.LinkButton cmdUpdate;
        protected System.Web.UI.WebControls.Xml xmlTokens;
        protected System.Web.UI.UserControl lblPageHeader;
        protected System.Web.UI.UserControl lblTokenHeader;
    }
}
