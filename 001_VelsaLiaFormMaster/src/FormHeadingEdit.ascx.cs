/*
 * Edits the HTML heading stored in one page of the module's form. Each page keeps its content as
 * an XML string in PageData. Page_Load picks the current page, from the form's own current page on
 * first load or from the page dropdown on postback, and parses it into _xDoc. Saving writes the
 * editor text into a Heading element as CDATA and stores the serialized document through
 * FormPageController. Success messages and errors are reported against LoaderCtl.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using DotNetNuke;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.UserControls;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;

using System.Xml.Linq;

using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{
    public class FormHeadingEdit : PortalModuleBase
    {
        #region Controls

        protected HtmlTable tblHeading;
        protected TextEditor htmlEditor;
        protected LinkButton cmdUpdate;
        protected UserControl lblFormPage;
        protected DropDownList lstFormPage;

        #endregion

        #region Private Declarations

        private PortalModuleBase _loaderCtl;
        private FormInfo objFormInfo = null;
        private XDocument _xDoc;
        private FormController objFormCtl;
        private FormSettings objFormSettings;
        private string strOperationSuccess;
        private UpdatePanel _updatePanel = null;

        /// <summary>
        /// Page number chosen in lstFormPage; it stays 0 when the selected value is not an integer.
        /// </summary>
        private int _curPage = 0;

        #endregion

        #region Page Event Handlers
        
        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(System.Object sender, System.EventArgs e)
        {
            try
            {
                // The grandparent is the hosting dispatcher, because this control sits in that
                // dispatcher's placeholder. If the cast throws, the catch below still has a
                // target, since LoaderCtl falls back to this control.
                LoaderCtl = (PortalModuleBase)this.Parent.Parent;  //Grand parent of this control is the host

                strOperationSuccess = Localization.GetString("OperationSuccess", this.LocalResourceFile);
                objFormSettings = Utility.GetFormSettings(ModuleId, 60);
                objFormCtl = new FormController(ModuleId);
                objFormInfo = objFormCtl.FormInfo;

                if (!(Page.IsPostBack))
                {
                    // On first load the form's current page supplies the XML, and the dropdown is
                    // filled.
                    _xDoc = XDocument.Parse(objFormInfo.CurrentPage.PageData);
                    BindData();
                }
                else
                {
                    Int32.TryParse(lstFormPage.SelectedValue, out _curPage);
                    // Rebuilding CurrentPage from the posted dropdown value on every postback
                    // makes cmdUpdate_Click save to the page the user is viewing. If no page has
                    // that number, Find returns null and reading PageData throws into the catch
                    // below.
                    objFormInfo.CurrentPage = objFormCtl.Pages.Find(p => p.PageNum == _curPage);
                    _xDoc = XDocument.Parse(objFormInfo.CurrentPage.PageData);
                }

                //Hook up support for ajax calls
                if (DotNetNuke.Framework.AJAX.IsInstalled() && DotNetNuke.Framework.AJAX.IsEnabled()) { }

            }
            catch (Exception exc) //Module failed to load
            {
                Exceptions.ProcessModuleLoadException(LoaderCtl, exc);
            }
        }
        #endregion

        #region Control Event Handlers

        protected void cmdUpdate_Click(object sender, System.EventArgs e)
        {
            XElement xel = null;
            try
            {
                xel = _xDoc.Root.Element("Heading");
                // A page without a Heading element gets one, so the first save still works.
                if (xel == null) { _xDoc.Root.Add(xel = new XElement("Heading")); }
                if (xel != null)
                {
                    // RemoveAll drops the old content and attributes, so a single CDATA node holds
                    // the new HTML unescaped inside the XML.
                    xel.RemoveAll();
                    xel.Add(new XCData(htmlEditor.Text));
                    FormPageController pc = new FormPageController();
                    objFormInfo.CurrentPage.LastModifiedByID = this.UserId;
                    objFormInfo.CurrentPage.PageData = _xDoc.ToString();
                    pc.UpdateFormPage(objFormInfo.CurrentPage);
                }
                Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, ModuleMessage.ModuleMessageType.GreenSuccess);
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(LoaderCtl, exc);
            }
        }

        #endregion

        #region Utility Routines

        private new void InitializeComponent()
        {
        }

        private void BindData()
        {
            // The page list is sorted in place by PageNum, so the dropdown lists pages in order.
            objFormCtl.Pages.Sort(
                delegate(FormPageInfo p1, FormPageInfo p2) { return p1.PageNum.CompareTo(p2.PageNum); }
            );
            lstFormPage.Items.Clear();
            lstFormPage.DataSource = objFormCtl.Pages;
            lstFormPage.DataBind();

            SetEditorText();
        }

        private void SetEditorText()
        {
            XElement xel = null;
            xel = _xDoc.Root.Element("Heading");
            if (xel != null)
            {
                // An empty heading puts a single space in the editor. A page with no Heading
                // element leaves the editor text unchanged.
                if (string.IsNullOrEmpty(xel.Value))
                {
                    htmlEditor.Text = " ";
                }
                else
                {
                    htmlEditor.Text = xel.Value;
                }
            }

        }

        #endregion
        #region Public Properties

        /// <summary>
        /// Control used for messages and error display. It falls back to this control until
        /// Page_Load assigns the host.
        /// </summary>
        public PortalModuleBase LoaderCtl
        {
            get
            {
                if (this._loaderCtl == null)
                {
                    this._loaderCtl = this;
                }
                return this._loaderCtl;
            }
            set
            {
                this._loaderCtl = value;
            }
        }

        #endregion
        #region ASPX Page Event Handlers

        /// <summary>
        /// Page_Load has already switched CurrentPage on this postback; this handler reloads the
        /// editor text from the newly selected page.
        /// </summary>
        protected void lstFormPage_SelectedIndexChanged(object sender, EventArgs e)
        {
            //Set the .CurrentPage object to the selected page
            Int32.TryParse(lstFormPage.SelectedValue, out _curPage);
            objFormInfo.CurrentPage = objFormCtl.Pages.Find(p => p.PageNum == _curPage);
            _xDoc = XDocument.Parse(objFormInfo.CurrentPage.PageData);
            SetEditorText();
        }
        #endregion
    }
}
