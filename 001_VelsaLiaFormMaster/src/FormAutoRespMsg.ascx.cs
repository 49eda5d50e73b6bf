/*
 * Lets an editor change a form's auto-response message, which is stored as CDATA in an
 * AutoResponse element under the root of the form definition XML, and shows the tokens that
 * message can use. Page_Load parses the definition and rebuilds the token list on every request,
 * but fills the editor only on the first load, so posted text survives until cmdUpdate_Click saves
 * it. Saving rewrites the whole definition through FormController. Errors in either step are shown
 * as a red module message on LoaderCtl and logged.
 */
using System;
using System.Xml.Linq;
using System.Web.UI.WebControls;
using System.Xml.Xsl;
using System.Xml.XPath;
using System.Linq;
using System.Collections.Generic;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Log.EventLog;
using DotNetNuke.Services.Localization;
using DotNetNuke.Security.Roles;

namespace VelsaLia.FormMaster
{
    public class FormAutoRespMsg : DotNetNuke.Entities.Modules.PortalModuleBase
    {
        #region "Members"
        protected DotNetNuke.UI.UserControls.TextEditor htmlEditor;
        protected LinkButton cmdUpdate;
        protected Xml xmlTokens;
        protected System.Web.UI.UserControl lblPageHeader;
        protected System.Web.UI.UserControl lblTokenHeader;
        private object designerPlaceholderDeclaration;

        /// <summary>
        /// Target for module messages: Page_Load sets it to the grandparent control, and the getter
        /// falls back to this control when nothing has been set.
        /// </summary>
        private DotNetNuke.Entities.Modules.PortalModuleBase _loaderCtl;
        private VelsaLia.FormMaster.Business.FormInfo objFormInfo;
        private XDocument xDoc;
        private VelsaLia.FormMaster.Business.FormController objFormCtl;
        private FormSettings objFormSettings;
        string strOperationSuccess;
        #endregion
        #region "Public Properties"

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
        #endregion
        #region "Page Events"

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
        }

        protected void Page_Init(object sender, System.EventArgs e)
        {
            //CODEGEN: This method call is required by the Web Form Designer
            //Do not modify it using the code editor.
            InitializeComponent();
        }

        void Page_Load(object sender, System.EventArgs e)
        {
            try
            {

                // If the cast throws, the assignment never happens, so the error is reported
                // against this control through the LoaderCtl fallback.
                LoaderCtl = (DotNetNuke.Entities.Modules.PortalModuleBase)(this.Parent.Parent);
                strOperationSuccess = DotNetNuke.Services.Localization.Localization.GetString("OperationSuccess", this.LocalResourceFile);
                objFormSettings = Utility.GetFormSettings(ModuleId, 60);
                objFormCtl = new VelsaLia.FormMaster.Business.FormController(ModuleId);
                objFormInfo = objFormCtl.FormInfo;
                // xDoc is kept for cmdUpdate_Click, which edits and saves this same parsed copy on
                // postback.
                xDoc = XDocument.Parse(objFormInfo.FormDefinition);

                BindTokens();


                // On postback the editor keeps the posted text; rebinding here would replace it
                // with the saved message before the click handler reads it.
                if (!Page.IsPostBack)
                {
                    BindData();
                }

            }
            catch (Exception ex)
            {
                Skin.AddModuleMessage(LoaderCtl, ex.Message, ModuleMessage.ModuleMessageType.RedError);
                Exceptions.LogException(ex);
            }

        }
        protected void cmdUpdate_Click(object sender, System.EventArgs e)
        {
            XElement xElement = null;

            try
            {
                // A missing AutoResponse element is created under the root, and RemoveAll clears
                // old content and attributes, so the element ends up holding only the new CDATA.
                xElement = xDoc.Root.Element("AutoResponse");
                if (xElement == null)
                {
                    xElement = new XElement("AutoResponse");
                    xDoc.Root.Add(xElement);
                }

                if (xElement != null)
                {
                    xElement.RemoveAll();
                    xElement.Add(new XCData(htmlEditor.Text));

                }

             
                // The full serialized definition is saved, not just the message.
                objFormCtl.UpdateFormDefinition(this.ModuleId, xDoc.ToString(), this.UserId);
                Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, ModuleMessage.ModuleMessageType.GreenSuccess);

            }

            catch (Exception exc)
            {

                Skin.AddModuleMessage(LoaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                Exceptions.LogException(exc);
            }
        }

        #endregion
        #region "Private Methods"
        private void BindData()
        {
            XElement xElement = null;

            xElement = xDoc.Root.Element("AutoResponse");
            if (xElement != null)
            {
                // The stored text is HTML-decoded before it goes into the editor.
                htmlEditor.Text = Server.HtmlDecode(xElement.Value);
            }
        }

        /// <summary>
        /// Builds one XML tree for the tokens transform by appending the Control elements of every
        /// page numbered above 1 to page 1's first Controls element. Pages[0] is taken as page 1,
        /// and when later pages exist page 1 must have a Controls element, or the add fails and
        /// Page_Load reports the error.
        /// </summary>
        private void BindTokens()
        {
            XsltArgumentList xslArg = new XsltArgumentList();

            XDocument xPageDoc = null;
            var xPage1 = XDocument.Parse(objFormCtl.Pages[0].PageData);
            
            XElement pageCtls = xPage1.Root.Elements("Controls").ElementAtOrDefault(0); //first is page 1


            foreach (VelsaLia.FormMaster.Business.FormPageInfo page in objFormCtl.Pages)
            {
                if (page.PageNum > 1)
                {
                    xPageDoc = XDocument.Parse(page.PageData);

                    IEnumerable<XElement> ctls;

                    ctls =
                       from ctl in xPageDoc.Root.Elements("Controls").Elements("Control")
                       select ctl;
                    foreach (XElement node in ctls)
                    {
                        pageCtls.Add(node);
                    }
                }
            }

   
            // The merged page-1 document is serialized and reloaded as an XPathDocument because
            // the Xml control takes an XPathNavigator; the transform receives no parameters.
            System.IO.TextReader txtReader = new System.IO.StringReader(xPage1.ToString());
            XPathDocument xpathDoc = new XPathDocument(txtReader);
          
            xmlTokens.XPathNavigator = xpathDoc.CreateNavigator();
            xmlTokens.TransformArgumentList = xslArg;

            xmlTokens.TransformSource = "assets/xslt/tokens.xslt";

        }
        #endregion

    }
}
