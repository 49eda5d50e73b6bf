/*
 * Lists the submitted records of one module's form in a Telerik RadGrid, either for a chosen date
 * range or as a single record named by the fdid query string. It exports those records to Excel,
 * CSV, tab-delimited text, PDF or Word, and deletes them one at a time or by date range. It can
 * also reopen one record in the rebuilt form so it can be changed and saved again. Page_Init
 * rebuilds the form controls on every request, and BindGrid and BindFormData fill the grid and the
 * form from FormDataController. The record being edited is carried between postbacks in view state
 * under "FormDataID".
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using DotNetNuke.Entities.Host;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using System.Data;
using System.IO;
using VelsaLia.FormMaster.Business;
using System.Globalization;
using Telerik.Web.UI;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Data.SqlClient;
using DotNetNuke.UI.UserControls;
using System.Web;
using Telerik.Web.Apoc.Render.Pdf;

#endregion

namespace VelsaLia.FormMaster
{
    /// <summary>
    /// Loads the form definition, its settings and its controller for the current ModuleId in
    /// Page_Init. The grid handlers, BindGrid and BindFormData share _intFormDataId and _fdid, so a
    /// handler that changes one of them changes what the others bind to later in the same request.
    /// </summary>
    public class FormReport : PortalModuleBase
    {
        /// <summary>
        /// Hidden input that CreateForm finds or creates. A new one starts at "0" and gets a class
        /// ending in the form ID, so each form instance gets its own class.
        /// </summary>
        private HtmlInputHidden _hdnWzrdStart = null;
        /// <summary>
        /// The page's "Head" control, or null when the page has no control with that ID. The wizard
        /// script tag is only added when this is found.
        /// </summary>
        private HtmlGenericControl _head = null;
        /// <summary>
        /// Holds the last page definition parsed by CreateForm while it scans pages for file-upload
        /// controls.
        /// </summary>
        private XDocument _xDoc = null;
        /// <summary>
        /// Backing field for LoaderCtl. While it is null, the getter substitutes this control.
        /// </summary>
        private PortalModuleBase _loaderCtl;
        private FormInfo _objFormInfo;
        /// <summary>
        /// Validation group given to the wizard's Next and Finish buttons. For multi-page forms it
        /// starts as FormInfo.ValidationGroup, and it is later replaced by the group of the first
        /// validator found in the active step.
        /// </summary>
        private string _validationGroup;
        private FormController _objFormCtl;
        private FormSettings _objFormSettings;

        protected LinkButton cmdView;
        protected LinkButton cmdExcel;
        protected LinkButton cmdExcel2007;
        protected LinkButton cmdDelete;
        protected LinkButton cmdCsv;
        protected HyperLink cmdStartCalendar;
        protected HyperLink cmdEndCalendar;
        protected RadDatePicker txtStartDate;
        protected RadGrid dgFormReport;
        protected RequiredFieldValidator rfvStartDate;
        protected CompareValidator cvStartDate;
        protected RequiredFieldValidator rfvEndDate;
        protected CompareValidator cvEndDate;
        protected RadDatePicker txtEndDate;
        protected LabelControl lblStartCalendar;
        protected LabelControl lblEndCalendar;
        protected Panel pnlReport;
        protected Label lblHeading;
        protected Panel phForm;
        protected LinkButton cmdSubmit;
        protected Panel pnlForm;
        protected HtmlTable tblForm;
        protected LinkButton cmdCancel;
        protected Label lblDownload;
        protected Label lblSingleDataModeMsg;
        protected LinkButton cmdPDF;
        protected LinkButton cmdWord;
        protected LinkButton cmdTab;
        protected Wizard formWizard;
        protected Panel pnlDynScripts;

        #region Control Properties

        /// <summary>
        /// Set to true in CreateForm when the form has more than one page and is built as fieldset
        /// steps.
        /// </summary>
        private bool _isMultiPage = false;
        /// <summary>
        /// Becomes true once any page definition contains a FileUpload control. After that,
        /// CreateForm stops parsing pages for this check.
        /// </summary>
        private bool _hasFileUploadControls = false;
        /// <summary>
        /// ID of the record open for editing; -1 means none is open. Page_Load restores it from
        /// view state "FormDataID" on each request, so the submit and wizard handlers know which
        /// record to save after a postback.
        /// </summary>
        private int _intFormDataId = -1;
        /// <summary>
        /// Record ID taken from the fdid query string. Any value above 0 switches BindGrid and
        /// dgFormReport_NeedDataSource to single-record mode. It stays 0 when the parameter is
        /// missing or is not an integer, because a failed Int32.TryParse writes 0.
        /// </summary>
        private int _fdid = 0;
        /// <summary>
        /// List passed to GetFormResults when an edited record is saved.
        /// </summary>
        private List<string> _disabledValidators = new List<string>();
        /// <summary>
        /// Set to true in Page_Load once a positive fdid has been bound as a single record.
        /// </summary>
        private bool _singleRecordMode = false;
        /// <summary>
        /// Using this to determine if we are printing or exporting to TAB delimited
        /// </summary>
        private bool IsTab = false;

        /// <summary>
        /// Target control for module messages and exception processing. Page_Load points it at
        /// this.Parent.Parent; until then, the getter returns this control itself.
        /// </summary>
        public PortalModuleBase LoaderCtl
        {
            get
            {
                // First read while the field is null stores this control, so later reads return
                // the same instance.
                if(_loaderCtl == null) { _loaderCtl = this; }
                return _loaderCtl;
            }
            set { _loaderCtl = value; }
        }

        protected string StepCssClass
        {
            // Reads the wizard step class from the settings loaded in Page_Init. Reading it before
            // Page_Init has run would dereference a null _objFormSettings.
            get { return _objFormSettings.WizardStepClass; }
        }
        #endregion

        #region Event Handlers

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
        }

        /// <summary>
        /// Init event handler for the module
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
            // Buffers the response, so output is held until the request ends or is flushed.
            Response.Buffer = true;
            // Settings and controller must exist before CreateForm runs, because it reads layout,
            // width and alignment from _objFormSettings and pages from _objFormCtl.
            _objFormSettings = Utility.GetFormSettings(ModuleId, 60);
            _objFormCtl = new FormController(ModuleId);
            _objFormInfo = _objFormCtl.FormInfo;
            // The form is rebuilt in Init on every request, postbacks included, so the dynamic
            // controls exist before ASP.NET restores view state and posted values into them.
            // Building them later in the page life cycle would lose the values a user edited.
            CreateForm();
        }

        /// <summary>
        /// Dynamically Create the form
        /// </summary>
        private void CreateForm()
        {
            // May be null. Only the multi-page branch uses it, and that branch checks for null
            // before adding the script.
            _head = Page.FindControl("Head") as HtmlGenericControl;
            _hdnWzrdStart = pnlForm.FindControl("hdnWzrdStart") as HtmlInputHidden;
            if (_hdnWzrdStart == null)
            {
                _hdnWzrdStart = new HtmlInputHidden { ID = "hdnWzrdStart", Value = "0" };
                _hdnWzrdStart.Attributes.Add("class", string.Format("DRAMETEC_wzrdstart_{0}", _objFormInfo.FormID));
                phForm.Controls.Add(_hdnWzrdStart);
            }

            // A one-page form is rendered straight into phForm with the wizard hidden. With two or
            // more pages, each page becomes a fieldset step.
            if (_objFormCtl.Pages.Count == 1)
            {
                if (_objFormSettings.ResponsiveLayout)
                {
                    _objFormCtl.CreateFormRwd(ModuleId, phForm, false);
                }
                else
                {
                    _objFormCtl.CreateForm(ModuleId, phForm, false);
                }
                formWizard.Visible = false;
                phForm.Visible = true;
                cmdSubmit.Visible = true;
                // Hides every Button, LinkButton and ImageButton found at any depth under phForm,
                // so buttons generated with the form do not appear in the editing view.
                foreach (Button b in Utility.GetChildsRecursive(phForm).OfType<Button>())
                {
                    b.Visible = false;
                }
                foreach (LinkButton b in Utility.GetChildsRecursive(phForm).OfType<LinkButton>())
                {
                    b.Visible = false;
                }
                foreach (ImageButton b in Utility.GetChildsRecursive(phForm).OfType<ImageButton>())
                {
                    b.Visible = false;
                }
            }
            else
            {
                // The ID lookup keeps the head from getting a second copy of the wizard script
                // when one with this ID is already there.
                if (_head != null && _head.FindControl("PELNEREL_wizard") == null)
                {
                    var oJsFW = new HtmlGenericControl("script");
                    oJsFW.ID = "PELNEREL_wizard";
                    oJsFW.Attributes.Add("type", "text/javascript");
                    oJsFW.Attributes.Add("src", string.Format("{0}DesktopModules/VelsaLia_FormMaster/assets/js/jquery-formToWizard.js", Utility.GetAppPath()));
                    _head.Controls.Add(oJsFW);
                }
                _validationGroup = _objFormCtl.FormInfo.ValidationGroup;

                _isMultiPage = true;
                // The class ends in the form ID, so each form's wizard panel gets its own class.
                // Alignment classes are appended to it just below.
                phForm.CssClass = string.Format("C5SLLC_wizard_{0}", _objFormInfo.FormID);

                // Set the width of the panel that contains the wizard
                if (!string.IsNullOrWhiteSpace(_objFormSettings.TableWidth))
                {
                    // Unit.Parse accepts values such as "600", "600px" or "80%". A value it cannot
                    // parse throws here, during Init.
                    phForm.Width = Unit.Parse(_objFormSettings.TableWidth);
                }

                // Set the alignment of the panel that contains the wizard
                switch (_objFormSettings.TableAlignment)
                {
                    case HorizontalAlign.Left:
                        phForm.CssClass = phForm.CssClass + " PELNEREL_left";
                        break;
                    case HorizontalAlign.Center:
                        phForm.CssClass = phForm.CssClass + " PELNEREL_center";
                        break;
                    case HorizontalAlign.Right:
                        phForm.CssClass = phForm.CssClass + " PELNEREL_right";
                        break;
                }

                // Builds one fieldset step per FormPageInfo. The controller's FormInfo.CurrentPage
                // is moved to each page before that page's controls are created into its fieldset.
                foreach (FormPageInfo oFormPageInfo in _objFormCtl.Pages)
                {
                    _objFormCtl.FormInfo.CurrentPage = oFormPageInfo;
                    // Once one page is found to contain a file upload, later pages are not parsed
                    // for this check. The query counts Control elements whose Type attribute
                    // equals the FileUpload enum name, and a count above zero sets the flag. A
                    // Control element without a Type or TableRow attribute makes First() throw.
                    if (!_hasFileUploadControls)
                    {
                        _xDoc = XDocument.Parse(oFormPageInfo.PageData);
                        _hasFileUploadControls = (from s in _xDoc.Root.Elements("Controls").Elements("Control")
                                                  where s.Attributes("Type").First().Value == ControlType.FileUpload.ToString()
                                                  orderby s.Attributes("TableRow").First().Value
                                                  select s.Attributes("TableRow").First().Value).Count() > 0;
                    }
                    HtmlGenericControl fsSteps = new HtmlGenericControl("fieldset");
                    // For example, FormTableWidth "70%" gives the style "width:70%;", while "500"
                    // gives "width:500px;".
                    if (!string.IsNullOrWhiteSpace(_objFormSettings.FormTableWidth))
                    {
                        if (_objFormSettings.FormTableWidth.EndsWith("%"))
                        {
                            fsSteps.Attributes.Add("style", string.Format("width:{0};", _objFormSettings.FormTableWidth));
                        }
                        else
                        {
                            fsSteps.Attributes.Add("style", string.Format("width:{0}px;", _objFormSettings.FormTableWidth));
                        }
                    }
                    HtmlGenericControl newLegend = new HtmlGenericControl("legend");
                    newLegend.InnerText = oFormPageInfo.ShortName;
                    // Step IDs are "PELNEREL_Step" followed by the page number, so page 2 becomes
                    // "PELNEREL_Step2".
                    fsSteps.ID = "PELNEREL_Step" + oFormPageInfo.PageNum;
                    // Left, Center and Right put an alignment class in front of WizardLegendClass.
                    // Any other alignment, such as NotSet, uses WizardStepClass alone, without
                    // WizardLegendClass.
                    switch (_objFormSettings.WizardLegendAlign)
                    {
                        case HorizontalAlign.Left:
                            newLegend.Attributes.Add("class", "textleft " + _objFormSettings.WizardLegendClass);
                            break;
                        case HorizontalAlign.Center:
                            newLegend.Attributes.Add("class", "textcenter " + _objFormSettings.WizardLegendClass);
                            break;
                        case HorizontalAlign.Right:
                            newLegend.Attributes.Add("class", "textright " + _objFormSettings.WizardLegendClass);
                            break;
                        default:
                            newLegend.Attributes.Add("class", _objFormSettings.WizardStepClass);
                            break;
                    }
                    fsSteps.Controls.Add(newLegend);

                    if (_objFormCtl.FormInfo.CurrentPage.UseTitle)
                    {
                        var newDiv = new HtmlGenericControl("div");
                        // The page title is assigned as InnerHtml, so any markup in it renders as
                        // HTML rather than as text.
                        newDiv.InnerHtml = oFormPageInfo.Title;
                        var titleClass = "frmwizardheader " + _objFormSettings.WizardStepTitleClass;
                        switch (_objFormSettings.WizardTitleAlign)
                        {
                            case HorizontalAlign.Left:
                                titleClass = titleClass + " textleft";
                                break;
                            case HorizontalAlign.Center:
                                titleClass = titleClass + " textcenter";
                                break;
                            case HorizontalAlign.Right:
                                titleClass = titleClass + " textright";
                                break;
                        }
                        newDiv.Attributes.Add("class", titleClass);
                        fsSteps.Controls.Add(newDiv);
                    }
                    // The fieldset is attached to phForm before the controller fills it with that
                    // page's controls.
                    phForm.Controls.Add(fsSteps);
                    if (_objFormSettings.ResponsiveLayout)
                    {
                        _objFormCtl.CreateFormRwd(ModuleId, fsSteps, false);
                    }
                    else
                    {
                        _objFormCtl.CreateForm(ModuleId, fsSteps, false);
                    }
                    // Called once per page inside the loop, always with the same pnlDynScripts
                    // panel.
                    _objFormCtl.SetWizardCallScripts(pnlDynScripts);
                }

                // Set the width of the panel that contains the form
                if (_objFormSettings.ResponsiveLayout)
                {
                    //Set FormTableWidth
                    if (!string.IsNullOrWhiteSpace(_objFormSettings.TableWidth))
                    {
                        // In responsive layout the width goes on pnlForm instead. For example,
                        // "80%" becomes "80" and then Unit.Percentage(80), and "700" becomes
                        // Unit.Pixel(700). A value such as "700px" fails int.TryParse, so the
                        // width stays unset while the class below is still applied.
                        if (_objFormSettings.TableWidth.Contains("%"))
                        {
                            //percentage
                            double width;
                            if (double.TryParse(_objFormSettings.TableWidth.Replace("%", ""), out width))
                            {
                                pnlForm.Width = Unit.Percentage(width);
                            }
                        }
                        else
                        {
                            int width;
                            if (int.TryParse(_objFormSettings.TableWidth, out width))
                            {
                                pnlForm.Width = Unit.Pixel(width);
                            }
                        }
                        pnlForm.CssClass = "PELNEREL_width";
                    }

                    //Set FormTableAlign
                    if (_objFormSettings.TableAlignment != HorizontalAlign.NotSet)
                    {
                        // Each branch assigns the whole class string, replacing the
                        // "PELNEREL_width" set above, so each one repeats it. This runs even when
                        // TableWidth is empty.
                        switch (_objFormSettings.TableAlignment)
                        {
                            case HorizontalAlign.Center:
                                pnlForm.CssClass = "PELNEREL_width PELNEREL_center";
                                break;
                            case HorizontalAlign.Left:
                                pnlForm.CssClass = "PELNEREL_width PELNEREL_left";
                                break;
                            case HorizontalAlign.Right:
                                pnlForm.CssClass = "PELNEREL_width PELNEREL_right";
                                break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Load event handler for the module
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        private void Page_Load(Object sender, EventArgs e)
        {
            // Any exception during load is passed to ProcessModuleLoadException with LoaderCtl.
            // That includes a failed cast of the grandparent control, in which case LoaderCtl
            // still falls back to this control.
            try
            {
                //This is needed so we can correctly process the loader controls
                LoaderCtl = (PortalModuleBase)this.Parent.Parent;

                // Restores the edited record ID during Load, before postback event handlers run,
                // so cmdSubmit_Click and the wizard finish handler see the ID stored when Edit was
                // clicked.
                if (ViewState["FormDataID"] != null)
                {
                    _intFormDataId = Convert.ToInt32(ViewState["FormDataID"]);
                }
                if (!Page.IsPostBack)
                {
                    // Register the submit button as a PostBack trigger when AJAX is installed
                    if (AJAX.IsInstalled())
                    {
                        AJAX.RegisterPostBackControl(cmdSubmit);
                    }

                    // With custom paging, the grid receives one page of rows per query and uses
                    // VirtualItemCount to count pages. Natural sort is off, so clicking a column
                    // header switches only between ascending and descending order.
                    dgFormReport.AutoGenerateColumns = true;
                    dgFormReport.AllowPaging = true;
                    dgFormReport.AllowCustomPaging = true;
                    dgFormReport.AllowSorting = true;
                    dgFormReport.MasterTableView.AllowNaturalSort = false;
                    //Localize Grid Buttons

                    cmdExcel.ToolTip = Localization.GetString("cmdExcelToolTip", LocalResourceFile);
                    cmdExcel2007.ToolTip = Localization.GetString("cmdExcel2007ToolTip", LocalResourceFile);
                    cmdWord.ToolTip = Localization.GetString("cmdWordToolTip", LocalResourceFile);
                    cmdPDF.ToolTip = Localization.GetString("cmdPDFToolTip", LocalResourceFile);
                    cmdCsv.ToolTip = Localization.GetString("cmdCsvToolTip", LocalResourceFile);
                    cmdTab.ToolTip = Localization.GetString("cmdTabToolTip", LocalResourceFile);
                    cmdView.ToolTip = Localization.GetString("cmdViewToolTip", LocalResourceFile);
                    cmdDelete.ToolTip = Localization.GetString("cmdDeleteToolTip", LocalResourceFile);

                    // Export and delete buttons start disabled. They are enabled only once a bind
                    // returns data.
                    SetReportButtons(false);
                    LocalizeGrid();
                }
                if (!Page.IsPostBack)
                {
                    // initial page load
                    pnlReport.Visible = true;
                    pnlForm.Visible = false;
                    CultureInfo ci = Utility.GetUserCulture();
                    // The default range runs from 30 days ago up to now. The end date is widened
                    // to the end of its day whenever the range is queried.
                    txtStartDate.SelectedDate = DateTime.Now.AddDays(-30);
                    txtEndDate.SelectedDate = DateTime.Now;
                    // For the hu-HU and bg-BG cultures, both compare validators are turned off,
                    // leaving only the required-field checks on the two dates.
                    if (ci.Name == "hu-HU" || ci.Name == "bg-BG")
                    {
                        this.cvStartDate.Enabled = false;
                        this.cvEndDate.Enabled = false;
                    }
                }
                // Register the export buttons as PostBack triggers when AJAX is enabled
                if (AJAX.IsEnabled())
                {
                    // The export buttons are registered on every request, not only the first. With
                    // AJAX enabled, a click then makes a full postback, so the exported file
                    // reaches the browser instead of going into a partial update.
                    AJAX.RegisterPostBackControl(cmdCsv);
                    AJAX.RegisterPostBackControl(cmdExcel);
                    AJAX.RegisterPostBackControl(cmdExcel2007);
                    AJAX.RegisterPostBackControl(cmdPDF);
                    AJAX.RegisterPostBackControl(cmdTab);
                    AJAX.RegisterPostBackControl(cmdWord);
                }
                // The single-record message is hidden by default and shown only when a positive
                // fdid is present.
                lblSingleDataModeMsg.Visible = false;
                if (!string.IsNullOrWhiteSpace(Request.QueryString["fdid"]))
                {
                    // For example, "?fdid=15" binds only record 15 and disables View and Delete.
                    // "fdid=abc" or "fdid=0" leaves _fdid at 0, so the date-range report stays in
                    // place.
                    if (Int32.TryParse(Request.QueryString["fdid"], out _fdid))
                    {
                        if (_fdid > 0)
                        {
                            // Single Data Record to report
                            BindGrid();
                            // BindGrid runs before this flag is set; BindGrid itself tests _fdid,
                            // not _singleRecordMode.
                            _singleRecordMode = true;
                            lblSingleDataModeMsg.Visible = true;
                            cmdView.Enabled = false;
                            cmdDelete.Enabled = false;
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(LoaderCtl, exc);
            }
        }

        /// <summary>
        /// Changes only CSV exports, and only when cmdTab_Click set IsTab earlier in the same
        /// request. Every double quote is removed from the output, including quotes that were part
        /// of a value, and then the flag is reset.
        /// </summary>
        protected void dgFormReport_GridExporting(object source, GridExportingArgs e)
        {
            switch (e.ExportType)
            {
                case ExportType.Csv:
                    if (this.IsTab)
                    {
                        e.ExportOutput = e.ExportOutput.Replace("\"", "");
                        this.IsTab = false;
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Raised for PDF exports; it leaves the export arguments unchanged.
        /// </summary>
        protected void dgFormReport_PdfExporting(object source, GridPdfExportingArgs e)
        {
        }

        /// <summary>
        /// View the report for the current date settings...this is done in this way so the user can select 
        /// a different criteria and not update until they click the view button
        /// 
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void cmdView_Click(Object sender, EventArgs e)
        {
            // Jumps back to the first page before binding, because the new date range may have
            // fewer pages than the page currently shown.
            Page.Validate();
            if (Page.IsValid)
            {
                dgFormReport.CurrentPageIndex = 0;
                BindGrid();
            }
        }

        /// <summary>
        /// Export the data to Excel
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void cmdExcel_Click(Object sender, EventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                // Hides the edit and delete command columns so they are not written into the file.
                // GetColumn expects columns with these unique names to exist.
                dgFormReport.MasterTableView.GetColumn("DeleteColumn1").Visible = false;
                dgFormReport.MasterTableView.GetColumn("EditColumn1").Visible = false;
                // Setting PageSize to the total record count, together with IgnorePaging, makes
                // the export's data request fetch the whole range as one page, because the data
                // query passes PageSize on. For example, 250 matching records export as a single
                // page of 250 rows.
                dgFormReport.PageSize = dgFormReport.MasterTableView.VirtualItemCount;
                dgFormReport.ExportSettings.ExportOnlyData = true;
                dgFormReport.ExportSettings.IgnorePaging = true;
                dgFormReport.ExportSettings.OpenInNewWindow = true;
                dgFormReport.ExportSettings.FileName = GetExportFileName();
                // The Html format writes the grid as an HTML table, saved with an xls extension.
                dgFormReport.ExportSettings.Excel.Format = GridExcelExportFormat.Html;
                dgFormReport.ExportSettings.Excel.FileExtension = "xls";
                dgFormReport.MasterTableView.ExportToExcel();
            }
        }

        protected void cmdExcel2003_Click(Object sender, EventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                // Same preparation as the Html export: command columns hidden and every record
                // placed on one page.
                dgFormReport.MasterTableView.GetColumn("DeleteColumn1").Visible = false;
                dgFormReport.MasterTableView.GetColumn("EditColumn1").Visible = false;
                dgFormReport.PageSize = dgFormReport.MasterTableView.VirtualItemCount;
                dgFormReport.ExportSettings.ExportOnlyData = true;
                dgFormReport.ExportSettings.IgnorePaging = true;
                dgFormReport.ExportSettings.OpenInNewWindow = true;
                dgFormReport.ExportSettings.FileName = GetExportFileName();
                // ExcelML format, still saved with the xls extension.
                dgFormReport.ExportSettings.Excel.Format = GridExcelExportFormat.ExcelML;
                dgFormReport.ExportSettings.Excel.FileExtension = "xls";
                dgFormReport.MasterTableView.ExportToExcel();
            }
        }

        /// <summary>
        /// Export the data to CSV
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void cmdCsv_Click(Object sender, EventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                dgFormReport.MasterTableView.GetColumn("DeleteColumn1").Visible = false;
                dgFormReport.MasterTableView.GetColumn("EditColumn1").Visible = false;
                dgFormReport.PageSize = dgFormReport.MasterTableView.VirtualItemCount;
                dgFormReport.ExportSettings.ExportOnlyData = true;
                dgFormReport.ExportSettings.IgnorePaging = true;
                dgFormReport.ExportSettings.OpenInNewWindow = true;
                dgFormReport.ExportSettings.FileName = GetExportFileName();
                // Uses the grid's default CSV delimiters. IsTab is false here, so
                // dgFormReport_GridExporting keeps the quotes.
                dgFormReport.ExportSettings.Csv.FileExtension = "csv";
                dgFormReport.MasterTableView.ExportToCSV();
            }
        }

        /// <summary>
        /// Export the data to PDF
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void cmdPDF_Click(Object sender, EventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                // Same column hiding and one-page sizing as the other exports.
                dgFormReport.MasterTableView.GetColumn("DeleteColumn1").Visible = false;
                dgFormReport.MasterTableView.GetColumn("EditColumn1").Visible = false;
                dgFormReport.PageSize = dgFormReport.MasterTableView.VirtualItemCount;
                // The page width is larger than the height, so pages are landscape, with 20-pixel
                // margins on all four sides.
                dgFormReport.ExportSettings.Pdf.PageWidth = Unit.Pixel(1056);
                dgFormReport.ExportSettings.Pdf.PageHeight = Unit.Pixel(816);
                dgFormReport.ExportSettings.Pdf.PageBottomMargin = Unit.Pixel(20);
                dgFormReport.ExportSettings.Pdf.PageLeftMargin = Unit.Pixel(20);
                dgFormReport.ExportSettings.Pdf.PageRightMargin = Unit.Pixel(20);
                dgFormReport.ExportSettings.Pdf.PageTopMargin = Unit.Pixel(20);
                // Unlike the Excel, CSV and tab exports, this keeps the grid's formatting rather
                // than exporting data only.
                dgFormReport.ExportSettings.ExportOnlyData = false;
                dgFormReport.ExportSettings.IgnorePaging = true;
                dgFormReport.ExportSettings.OpenInNewWindow = true;
                dgFormReport.ExportSettings.Pdf.Title = GetExportFileName();
                dgFormReport.ExportSettings.Pdf.PageTitle = GetExportFileName();
                dgFormReport.ExportSettings.Pdf.AllowAdd = true;
                dgFormReport.ExportSettings.Pdf.AllowCopy = true;
                dgFormReport.ExportSettings.Pdf.AllowModify = true;
                dgFormReport.ExportSettings.Pdf.AllowPrinting = true;
                // Author, creator and producer are all set to the current user's first and last
                // name joined by a space.
                dgFormReport.ExportSettings.Pdf.Author = string.Format("{0} {1}", UserInfo.FirstName, UserInfo.LastName);
                dgFormReport.ExportSettings.Pdf.Creator = string.Format("{0} {1}", UserInfo.FirstName, UserInfo.LastName);
                dgFormReport.ExportSettings.Pdf.FontType = FontType.Link;
                dgFormReport.ExportSettings.Pdf.Producer = string.Format("{0} {1}", UserInfo.FirstName, UserInfo.LastName);

                dgFormReport.ExportSettings.FileName = GetExportFileName();
                dgFormReport.ExportSettings.Excel.FileExtension = "pdf";
                dgFormReport.MasterTableView.ExportToPdf();
            }
        }

        /// <summary>
        /// Export the data to MS Word
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void cmdWord_Click(Object sender, EventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                dgFormReport.MasterTableView.GetColumn("DeleteColumn1").Visible = false;
                dgFormReport.MasterTableView.GetColumn("EditColumn1").Visible = false;
                dgFormReport.PageSize = dgFormReport.MasterTableView.VirtualItemCount;
                // The Word export sets only paging and naming; its other export settings keep the
                // grid's current values.
                dgFormReport.ExportSettings.IgnorePaging = true;
                dgFormReport.ExportSettings.OpenInNewWindow = true;
                dgFormReport.ExportSettings.FileName = GetExportFileName();

                dgFormReport.MasterTableView.ExportToWord();
            }
        }

        /// <summary>
        /// Export the data to tab delimited text
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void cmdTab_Click(Object sender, EventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                // The flag is set before ExportToCSV so that dgFormReport_GridExporting, raised
                // during the export, strips quotes from this tab-delimited output.
                this.IsTab = true;
                dgFormReport.MasterTableView.GetColumn("DeleteColumn1").Visible = false;
                dgFormReport.MasterTableView.GetColumn("EditColumn1").Visible = false;
                dgFormReport.PageSize = dgFormReport.MasterTableView.VirtualItemCount;
                dgFormReport.ExportSettings.ExportOnlyData = true;
                dgFormReport.ExportSettings.IgnorePaging = true;
                dgFormReport.ExportSettings.OpenInNewWindow = true;
                dgFormReport.ExportSettings.FileName = GetExportFileName();

                // Columns are separated by tabs and rows by new lines, and the file is saved with
                // a txt extension.
                dgFormReport.ExportSettings.Csv.FileExtension = "txt";
                dgFormReport.ExportSettings.Csv.ColumnDelimiter = GridCsvDelimiter.Tab;
                dgFormReport.ExportSettings.Csv.RowDelimiter = GridCsvDelimiter.NewLine;

                dgFormReport.MasterTableView.ExportToCSV();
            }
        }
        /// <summary>
        /// Delete Records
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void cmdDelete_Click(Object sender, EventArgs e)
        {

            Page.Validate();
            if (Page.IsValid)
            {

                try
                {
                    var dc = new FormDataController();
                    // For an end day D, D at midnight plus one day minus one second gives D at
                    // 23:59:59, so records from the whole last day are included.
                    // SelectedDate.Value throws if no date is selected.
                    DateTime dtEnd = txtEndDate.SelectedDate.Value.Date.AddDays(1).AddSeconds(-1);
                    // Removes every record of this form in the date range, not only the rows on
                    // the current grid page, and then rebinds so the grid shows the result.
                    dc.DeleteRange(_objFormInfo, ModuleId, txtStartDate.SelectedDate.Value, dtEnd, ControlPath);
                    BindGrid();
                }
                catch (IOException ioexc)
                {
                    // File and database errors appear as red module messages. Any other exception
                    // goes through ProcessModuleLoadException.
                    Skin.AddModuleMessage(LoaderCtl, ioexc.Message, ModuleMessage.ModuleMessageType.RedError);
                }
                catch (SqlException exc)
                {
                    Skin.AddModuleMessage(LoaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                }
                catch (Exception exc)
                {
                    Exceptions.ProcessModuleLoadException(LoaderCtl, exc);
                }
            }

        }

        /// <summary>
        /// Add localization tooltips to each grid button
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void dgFormReport_ItemDataBound(object sender, GridItemEventArgs e)
        {
            LinkButton l = null;

            //Edit Link
            var links = Utility.GetChildsRecursive(e.Item).OfType<LinkButton>();
            // Finds the grid's default "Edit" link in each bound item and replaces its text with
            // the "Edit.Grid" resource. SingleOrDefault expects at most one such link per item.
            l = links.Where(c => c.Text == "Edit").SingleOrDefault();
            if (l != null) { l.Text = Localization.GetString("Edit.Grid", LocalResourceFile); }

            //Delete Link
            l = links.Where(c => c.Text == "Delete").SingleOrDefault();
            if (l != null)
            {
                // The delete link takes part in page validation and asks for confirmation in the
                // browser. If the user answers no, confirm returns false and the postback is
                // cancelled.
                l.CausesValidation = true;
                l.Text = Localization.GetString("Delete.Grid", LocalResourceFile);
                l.Attributes.Add("onclick", "javascript:return confirm('" + Localization.GetString("DeleteDataMessage", LocalResourceFile) + "');");
            }

            //Pager Buttons
            Button b = null;
            // Pager buttons are matched by their default English tooltip or text. Items without
            // them, such as data rows, are left unchanged.
            var buttons = Utility.GetChildsRecursive(e.Item).OfType<Button>();
            //first
            b = buttons.Where(c => c.ToolTip == "First Page").SingleOrDefault();
            if (b != null) { b.ToolTip = Localization.GetString("FirstPageText.Grid", LocalResourceFile); }
            //previous
            b = buttons.Where(c => c.ToolTip == "Previous Page").SingleOrDefault();
            if (b != null) { b.ToolTip = Localization.GetString("PrevPageText.Grid", LocalResourceFile); }
            //next
            b = buttons.Where(c => c.ToolTip == "Next Page").SingleOrDefault();
            if (b != null) { b.ToolTip = Localization.GetString("NextPageText.Grid", LocalResourceFile); }
            //last
            b = buttons.Where(c => c.ToolTip == "Last Page").SingleOrDefault();
            if (b != null) { b.ToolTip = Localization.GetString("LastPageText.Grid", LocalResourceFile); }
            //go
            b = buttons.Where(c => c.Text == "Go").SingleOrDefault();
            if (b != null)
            {
                b.Text = Localization.GetString("GoToPageButton.Grid", LocalResourceFile);
                b.ToolTip = Localization.GetString("GoToPageButtonToolTip.Grid", LocalResourceFile);
            }
            //change
            b = buttons.Where(c => c.Text == "Change").SingleOrDefault();
            if (b != null)
            {
                b.Text = Localization.GetString("ChangePageSizeButton.Grid", LocalResourceFile);
                b.ToolTip = Localization.GetString("ChangePageSizeButtonToolTip.Grid", LocalResourceFile);
            }
        }

        /// <summary>
        /// Report Grid Item Command Event
        /// </summary>
        /// <param name="source">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void dgFormReport_ItemCommand(object source, System.Web.UI.WebControls.DataGridCommandEventArgs e)
        {

            TableCell oCellResult = null;
            string strCommandName = null;
            FormDataController dc = null;
            // CommandSource is cast to LinkButton, so a command raised by any other control type
            // throws here.
            strCommandName = ((LinkButton)(e.CommandSource)).CommandName;
            switch (strCommandName)
            {
                case "Edit":
                    // The record ID is read from the text of the row's third cell (index 2).
                    oCellResult = e.Item.Cells[2];
                    if (oCellResult != null)
                    {
                        _intFormDataId = Convert.ToInt32(oCellResult.Text);
                        // Stored in view state so Page_Load restores it on the postback that saves
                        // or cancels the edit.
                        ViewState.Add("FormDataID", _intFormDataId.ToString());
                        pnlForm.Visible = true;
                        pnlReport.Visible = false;
                        BindFormData();
                        // The wizard is reset to its first step only when the form has wizard
                        // steps.
                        if (formWizard.WizardSteps.Count > 0)
                        {
                            formWizard.ActiveStepIndex = 0;
                        }
                    }
                    break;
                case "Delete":
                    // Get the ID of the record that is going to be deleted
                    oCellResult = e.Item.Cells[2];
                    if (oCellResult != null)
                    {
                        dc = new FormDataController();
                        _intFormDataId = Convert.ToInt32(oCellResult.Text);
                        // Deletes the single record and rebinds the grid.
                        dc.Delete(ModuleId, _intFormDataId, _objFormInfo);
                        BindGrid();
                    }
                    break;
            }
            return;
        }

        /// <summary>
        /// Grid Item Editing
        /// </summary>
        /// <param name="source">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void dgFormReport_EditCommand(object source, GridCommandEventArgs e)
        {
            TableCell oCellResult = null;
            // Here the record ID is read from the fifth cell (index 4) of the grid item.
            oCellResult = e.Item.Cells[4];
            if (oCellResult != null)
            {
                _intFormDataId = Convert.ToInt32(oCellResult.Text);
                ViewState.Add("FormDataID", _intFormDataId.ToString());
                pnlForm.Visible = true;
                pnlReport.Visible = false;
                // Cancelling stops the grid from entering its own inline edit mode; the record is
                // edited in pnlForm instead.
                e.Canceled = true;
                BindGrid();
                BindFormData();
                if (formWizard.WizardSteps.Count > 0)
                {
                    formWizard.ActiveStepIndex = 0;
                }

            }
            return;
        }

        /// <summary>
        /// Delete Grid Item
        /// </summary>
        /// <param name="source">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void dgFormReport_DeleteCommand(object source, GridCommandEventArgs e)
        {
            TableCell oCellResult = null;
            FormDataController dc = null;
            oCellResult = e.Item.Cells[4];
            if (oCellResult != null)
            {
                dc = new FormDataController();
                _intFormDataId = Convert.ToInt32(oCellResult.Text);
                // Deletes the record whose ID is in cell index 4, then rebinds the grid so the row
                // disappears.
                dc.Delete(ModuleId, _intFormDataId, _objFormInfo);
                BindGrid();
            }
            return;
        }

        /// <summary>
        /// Sorting Grid Item
        /// </summary>
        /// <param name="source">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void dgFormReport_SortCommand(object source, GridSortCommandEventArgs e)
        {
            // Adds an ascending sort only for a field that is not already in the sort list. For a
            // field already in the list, nothing is added here.
            if (!e.Item.OwnerTableView.SortExpressions.ContainsExpression(e.SortExpression))
            {
                GridSortExpression sortExpr = new GridSortExpression();
                sortExpr.FieldName = e.SortExpression;
                sortExpr.SortOrder = GridSortOrder.Ascending;
                e.Item.OwnerTableView.SortExpressions.AddSortExpression(sortExpr);
            }
        }

        /// <summary>
        /// Displays grid items per page
        /// </summary>
        /// <param name="source">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void dgFormReport_PageIndexChanged(object source, GridPageChangedEventArgs e)
        {
            // Set current page index to the index the user clicked
            dgFormReport.CurrentPageIndex = e.NewPageIndex;
        }

        /// <summary>
        /// Grid Need Data Source
        /// </summary>
        /// <param name="source">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void dgFormReport_NeedDataSource(object source, GridNeedDataSourceEventArgs e)
        {
            // When a record was requested through fdid, the grid is always filled through BindGrid
            // with that one record.
            if (_fdid > 0)
            {
                BindGrid();
            }
            else if (e.RebindReason != GridRebindReason.ExplicitRebind)
            {
                // For any rebind reason except an explicit one, one page of rows is fetched. The
                // page number sent is CurrentPageIndex + 1, so index 0 asks for page 1, and
                // PageSize rows are requested.
                FormDataController dc = new FormDataController();
                DataSet ds;
                DateTime dtEnd = txtEndDate.SelectedDate.Value.Date.AddDays(1).AddSeconds(-1);
                try { ds = dc.List(ModuleId, txtStartDate.SelectedDate.Value, dtEnd, dgFormReport.CurrentPageIndex + 1, dgFormReport.PageSize, ControlPath, true); }
                catch (ArgumentException) { ds = new DataSet(); }
                // Exactly two tables are expected: rows in the first, and a "Records" table whose
                // first row holds RecordCount. RecordCount becomes the total used for custom
                // paging.
                if (ds.Tables.Count == 2)
                {
                    dgFormReport.DataSource = ds.Tables[0];
                    dgFormReport.VirtualItemCount = Convert.ToInt32(ds.Tables["Records"].Rows[0]["RecordCount"]);
                    SetReportButtons(true);
                }
                else
                {
                    dgFormReport.DataSource = new DataTable();
                    dgFormReport.VirtualItemCount = 0;
                    SetReportButtons(false);
                }
            }
            else
            {
                // For an explicit rebind the grid is given an empty table rather than running a
                // query.
                dgFormReport.DataSource = new DataTable();
            }
        }
        /// <summary>
        /// Handle the Submit Button event
        /// </summary>
        /// <param name="sender">Event generator</param>
        /// <param name="e">Event parameters</param>
        protected void cmdSubmit_Click(Object sender, EventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                try
                {
                    // Collects the edited values from pnlForm through GetFormResults for record
                    // _intFormDataId, which Page_Load restored from view state. If that call
                    // throws, the steps that clear the view state and switch back are skipped, so
                    // the form stays open and a warning is shown.
                    FormDataController dc = new FormDataController();
                    // Get the info for the existing record
                    FormDataInfo oFormDataInfo = dc.Get(_intFormDataId, ModuleId);

                    // Call function to create an XML Document object that we can pass directly to the Form Data Controller
                    XDocument oFormResult = dc.GetFormResults(ModuleId, pnlForm, ControlPath, _disabledValidators, PortalId, UserId, _intFormDataId);
                    //Hide the form panel & show the report panel
                    ViewState.Remove("FormDataID");
                    pnlForm.Visible = false;
                    pnlReport.Visible = true;
                    BindGrid();
                }
                catch (IOException ioexc)
                {
                    // File and database errors on save appear as yellow warnings, not the red
                    // errors used when deleting.
                    Skin.AddModuleMessage(LoaderCtl, ioexc.Message, ModuleMessage.ModuleMessageType.YellowWarning);
                }
                catch (SqlException exc)
                {
                    Skin.AddModuleMessage(LoaderCtl, exc.Message, ModuleMessage.ModuleMessageType.YellowWarning);
                }
                catch (Exception exc)
                {
                    Exceptions.ProcessModuleLoadException(LoaderCtl, exc);
                }
            }
        }

        /// <summary>
        /// Discards the edit without saving: drops the stored record ID, returns to the report view
        /// and rebinds the grid.
        /// </summary>
        protected void cmdCancel_Click(Object sender, EventArgs e)
        {
            ViewState.Remove("FormDataID");
            pnlForm.Visible = false;
            pnlReport.Visible = true;
            BindGrid();
        }
        /// <summary>
        /// Sets the controller's current page from the wizard step index, which relies on the steps
        /// being in the same order as _objFormCtl.Pages.
        /// </summary>
        protected void formReportWizard_ActiveStepChanged(object sender, EventArgs e)
        {
            //Set the FormInfo.CurrentPage object to the active page
            _objFormCtl.FormInfo.CurrentPage = _objFormCtl.Pages[formWizard.ActiveStepIndex];
            //when we change steps then clear out the header from the previous one
            formWizard.HeaderText = string.Empty;
            //Set the Header to the title if the Title is to be used
            if (_objFormCtl.FormInfo.CurrentPage.UseTitle)
            {
                formWizard.HeaderText = _objFormCtl.FormInfo.CurrentPage.Title;
            }
            //set the correct validation groups
            _validationGroup = string.Empty;

            // Takes the validation group of the first validator found in the new step. If the step
            // has no validators, the group stays empty.
            foreach (var vldtr in Utility.GetChildsRecursive(formWizard.ActiveStep).OfType<BaseValidator>())
            {
                _validationGroup = vldtr.ValidationGroup;
                break;
            }

            // Next and Finish buttons that cause validation get that group, so only the active
            // step's validators run when moving on. Every other Button renders with
            // UseSubmitBehavior off, so it posts back through script instead of acting as a submit
            // input.
            foreach (var b in Utility.GetChildsRecursive(formWizard).OfType<Button>())
            {
                if (b.CausesValidation && (b.CommandName == "MoveNext" || b.CommandName == "MoveComplete"))
                {
                    b.ValidationGroup = _validationGroup;
                }
                if (b.CommandName != "MoveNext" && b.CommandName != "MoveComplete")
                {
                    b.UseSubmitBehavior = false;
                }
            }
            foreach (var b in Utility.GetChildsRecursive(formWizard).OfType<LinkButton>())
            {
                if (b.CausesValidation && (b.CommandName == "MoveNext" || b.CommandName == "MoveComplete"))
                {
                    b.ValidationGroup = _validationGroup;
                }
            }
            foreach (var b in Utility.GetChildsRecursive(formWizard).OfType<ImageButton>())
            {
                if (b.CausesValidation && (b.CommandName == "MoveNext" || b.CommandName == "MoveComplete"))
                {
                    b.ValidationGroup = _validationGroup;
                }
            }
        }
        protected void formWizard_FinishButtonClick(object sender, WizardNavigationEventArgs e)
        {
            // Finishing the wizard saves through the same path as cmdSubmit. Null is passed
            // because cmdSubmit_Click does not read its event arguments.
            this.cmdSubmit_Click(sender, null);
        }
        protected void formWizard_NextButtonClick(object sender, WizardNavigationEventArgs e)
        {
            // Same lookup as on a step change. If the active step has no validator,
            // _validationGroup keeps the value it already had in this request.
            foreach (var vldtr in Utility.GetChildsRecursive(formWizard.ActiveStep).OfType<BaseValidator>())
            {
                _validationGroup = vldtr.ValidationGroup;
                break;
            }

            // Only forward moves are validated, so the user can step back past invalid fields. A
            // failed check cancels the move and keeps the current step.
            if (e.NextStepIndex > e.CurrentStepIndex)
            {
                Page.Validate(_validationGroup);
                if (!Page.IsValid)
                {
                    e.Cancel = true;
                }
            }

        }
        protected void LoadSideBar(object sender, EventArgs e)
        {
            // The sender is cast to DataList, so this handler may only be attached to a DataList
            // event.
            DataList oDL = (DataList)(sender);
            oDL.RepeatDirection = RepeatDirection.Horizontal;
            oDL.RepeatLayout = RepeatLayout.Flow;
            oDL.Attributes.Add("style", "display:none;");// we are now going to show it through the css code
            oDL.Attributes.Add("class", "fmwizardsteps");
        }
        #endregion

        #region Methods

        /// <summary>
        /// Bind the report grid to the selected record or to the records of the selected date range
        /// </summary>
        private void BindGrid()
        {
            DataSet ds = null;
            FormDataController dc;
            FormDataInfo oFormDataInfo;

            try
            {
                // Clearing the edit indexes and the data source first drops any inline edit state
                // and the rows from the previous bind.
                dgFormReport.EditIndexes.Clear();
                dgFormReport.DataSource = null;
                dc = new FormDataController();
                if (_fdid > 0)
                {
                    // Single-record mode reads record _fdid. Forms stored in an external table
                    // fetch it from that table; other forms rebuild it from the stored XML.
                    oFormDataInfo = dc.Get(_fdid, ModuleId);
                    if (_objFormInfo.UseExtTable)
                    {
                        ds = dc.GetExternalData(_objFormInfo, oFormDataInfo);
                    }
                    else
                    {
                        var sbXML = new System.Text.StringBuilder();
                        // For example, _fdid 42 produces
                        // "<Report><Post><FormDataID>42</FormDataID><FormData>", then the stored
                        // FormData, then the closing tags. BindFormData builds the same wrapper
                        // around one record.
                        sbXML = sbXML.Append("<Report><Post><FormDataID>" + _fdid.ToString() + "</FormDataID><FormData>");
                        sbXML = sbXML.Append(oFormDataInfo.FormData);
                        sbXML = sbXML.Append("</FormData></Post></Report>");
                        ds = dc.GetDataSetFromFormResults(sbXML.ToString(), ControlPath, true);
                    }
                }
                else
                {
                    // Same end-of-day widening as the delete path: the end date's midnight plus
                    // one day minus one second.
                    DateTime dtEnd = txtEndDate.SelectedDate.Value.Date.AddDays(1).AddSeconds(-1);
                    ds = dc.List(ModuleId, txtStartDate.SelectedDate.Value, dtEnd, dgFormReport.CurrentPageIndex + 1, dgFormReport.PageSize, ControlPath, true);
                }
                dgFormReport.AutoGenerateColumns = true;
                if (ds.Tables.Count > 0)
                {
                    dgFormReport.DataSource = ds.Tables[0];
                    // The record total comes from the "Records" table only in range mode. A single
                    // record, or a result with only one table, sets the total to 1.
                    if (ds.Tables.Count == 2 && _fdid == 0)
                    {
                        dgFormReport.VirtualItemCount = Convert.ToInt32(ds.Tables["Records"].Rows[0]["RecordCount"]);
                    }
                    else
                    {
                        dgFormReport.VirtualItemCount = 1;
                    }
                    SetReportButtons(true);
                }
                else
                {
                    dgFormReport.DataSource = new DataTable();
                    dgFormReport.VirtualItemCount = 0;
                    SetReportButtons(false);
                }
                // DataBind is called directly here, and the grid's columns are generated
                // automatically from the bound table's columns.
                dgFormReport.DataBind();

                if (_objFormSettings.HidePostedBy)
                {
                    try
                    {
                        // Hides the column whose unique name equals the localized "SubmittedBy"
                        // text. Any failure, for example when no such column exists, is ignored so
                        // that binding still completes.
                        var col = dgFormReport.MasterTableView.GetColumn(Localization.GetString("SubmittedBy", Utility.GetSharedResourceFile()));
                        if (col != null) col.Visible = false;
                    }
                    catch (Exception) { }
                }

                LocalizeGrid();
            }
            catch (ArgumentException argExc)
            {
                // The exception message is used as a resource key, and the raw message is shown if
                // the lookup returns null. The grid is then bound to an empty table.
                string locSkinText = Localization.GetString(argExc.Message, LocalResourceFile);
                if (locSkinText == null)
                {
                    locSkinText = argExc.Message;
                }
                Skin.AddModuleMessage(LoaderCtl, locSkinText, ModuleMessage.ModuleMessageType.YellowWarning);
                dgFormReport.DataSource = new DataTable();
                dgFormReport.VirtualItemCount = 0;
                dgFormReport.DataBind();
            }
            catch (SqlException exc)
            {
                Skin.AddModuleMessage(LoaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
            }
            catch (Exception exc)
            {
                // An unexpected error is both shown as a module message and passed to exception
                // processing.
                Skin.AddModuleMessage(LoaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                Exceptions.ProcessModuleLoadException(LoaderCtl, exc);
            }
        }

        /// <summary>
        /// Bind form data
        /// </summary>
        private void BindFormData()
        {
            WebControl oWC = null;
            HtmlControl oHTMLC = null;
            HtmlInputHidden oHDN = null;
            TextEditor oDNNEditor = null;
            FormDataInfo oFormDataInfo;
            FormDataController dc;
            string strColumnHeader = null;
            string strColValue = null;
            string strSelectedItem = null;
            ListItem oResultItem = null;
            DataSet ds = null;
            string strXML = null;
            FormMappingController oMC = null;
            List<FormMappingInfo> oMappingInfoList = null;
            Dictionary<string, string> dicFields = new Dictionary<string, string>();
            List<FormControlInfo> oControls = null;
            XDocument xDoc = null;
            oWC = null;
            oHTMLC = null;
            oHDN = null;
            oDNNEditor = null;
            FormControlInfo oFormControlInfo = null;
            oFormDataInfo = null;
            dc = new FormDataController();
            strColumnHeader = string.Empty;
            strColValue = null;
            strSelectedItem = null;
            ds = null;
            strXML = null;
            oMC = null;
            oMappingInfoList = null;
            dicFields = new Dictionary<string, string>();
            oControls = null;
            xDoc = null;
            //Get the Selected Form Data
            oFormDataInfo = dc.Get(_intFormDataId, ModuleId);
            if (_objFormInfo.UseExtTable)
            {
                ds = dc.GetExternalData(_objFormInfo, oFormDataInfo);
                oMC = new FormMappingController();
                // Maps each form field to its table column, keyed by FormField. Dictionary.Add
                // throws if two mappings share the same FormField.
                oMappingInfoList = oMC.GetByForm(_objFormCtl.FormInfo.FormID);
                foreach (FormMappingInfo item in oMappingInfoList)
                {
                    dicFields.Add(item.FormField, item.TableField);
                }
            }
            else
            {
                strXML = "<Report><Post><FormDataID>" + _intFormDataId.ToString() + "</FormDataID><FormData>";
                strXML = strXML + oFormDataInfo.FormData;
                strXML = strXML + "</FormData></Post></Report>";
                ds = dc.GetDataSetFromFormResults(strXML, ControlPath, true);
            }
            var dt = ds.Tables[0];
            var strSubmittedName = "";
            // When the data has a Submitted_By column, the submitter's name is kept in a hidden
            // label "lblSubmittedBy" added to phForm.
            if (dt.Columns["Submitted_By"] != null) strSubmittedName = Convert.ToString(dt.Rows[0]["Submitted_By"]);
            var oSubmitBy = new Label();
            oSubmitBy.ID = "lblSubmittedBy";
            oSubmitBy.Text = strSubmittedName;
            oSubmitBy.Visible = false;
            phForm.Controls.Add(oSubmitBy);

            foreach (FormPageInfo oFormPageInfo in _objFormCtl.Pages)
            {
                // Each page definition is parsed, sorted through SortControls and turned into
                // control descriptions, which are then matched to the record's columns.
                xDoc = XDocument.Parse(oFormPageInfo.PageData);
                xDoc = dc.SortControls(xDoc, ControlPath);
                oControls = _objFormCtl.GetFormControlArray(xDoc);
                foreach (FormControlInfo item in oControls)
                {
                    oFormControlInfo = item;
                    if (_objFormInfo.UseExtTable)
                    {
                        // With an external table, the column name is taken from the field mapping,
                        // looked up by the control's ID.
                        if (dicFields.ContainsKey(oFormControlInfo.ID))
                        {
                            strColumnHeader = dicFields[oFormControlInfo.ID];
                        }
                    }
                    else
                    {
                        // Otherwise the column name is derived from the field name. For example,
                        // if GetValidControlID returns "First_Name", the column looked up is
                        // "First Name".
                        strColumnHeader = Utility.GetValidControlID(oFormControlInfo.FieldName);
                        strColumnHeader = strColumnHeader.Replace("_", " ").Trim();
                    }
                    // File upload controls are skipped, so their values are not put back into the
                    // form.
                    if (oFormControlInfo.Type != ControlType.FileUpload)
                    {
                        if (dt.Columns[strColumnHeader] != null)
                        {
                            // Guid columns are converted with ToString, DBNull becomes an empty
                            // string, and other values use their own ToString.
                            if (dt.Columns[strColumnHeader].DataType == typeof(System.Guid))
                            {
                                strColValue = ((System.Guid)dt.Rows[0][strColumnHeader]).ToString();
                            }
                            else
                            {
                                if (dt.Rows[0][strColumnHeader] == DBNull.Value)
                                {
                                    strColValue = string.Empty;
                                }
                                else
                                {
                                    strColValue = dt.Rows[0][strColumnHeader].ToString();
                                }
                            }
                            if (oFormControlInfo.EncryptField)
                            {
                                // Encrypted fields are decrypted before the value is placed in the
                                // control.
                                strColValue = Utility.DecryptString(strColValue);
                            }
                            //control may not exist anymore
                            switch (oFormControlInfo.Type)
                            {
                                case ControlType.FileUpload:
                                    oHTMLC = (from s in Utility.GetChildsRecursive(pnlForm).OfType<HtmlControl>()
                                              where s.ID == oFormControlInfo.ID
                                              select s).SingleOrDefault();
                                    break;
                                case ControlType.HiddenField:
                                    // A hidden field named "datarecordid", in any letter case, is
                                    // looked up by the fixed ID "DataRecordID". Other hidden
                                    // fields are looked up by their own ID.
                                    if (oFormControlInfo.FieldName.ToLower() == "datarecordid")
                                    {
                                        oHDN = (from s in Utility.GetChildsRecursive(pnlForm).OfType<HtmlInputHidden>()
                                                where s.ID == "DataRecordID"
                                                select s).SingleOrDefault();
                                    }
                                    else
                                    {
                                        oHDN = (from s in Utility.GetChildsRecursive(pnlForm).OfType<HtmlInputHidden>()
                                                where s.ID == oFormControlInfo.ID
                                                select s).SingleOrDefault();
                                    }

                                    break;
                                case ControlType.HTMLEditor:
                                    oDNNEditor = (from s in Utility.GetChildsRecursive(pnlForm).OfType<TextEditor>()
                                                  where s.ID == oFormControlInfo.ID
                                                  select s).SingleOrDefault();
                                    break;

                                default:
                                    // Controls are looked up by ID anywhere under pnlForm.
                                    // SingleOrDefault yields null when no control has that ID, for
                                    // example when a field no longer exists in the form.
                                    oWC = (from s in Utility.GetChildsRecursive(pnlForm).OfType<WebControl>()
                                           where s.ID == oFormControlInfo.ID
                                           select s).SingleOrDefault();
                                    break;
                            }
                            // The assignment switch below runs when any of the three lookup
                            // results is non-null.
                            if (!(oWC == null) | (oDNNEditor != null) | (oHDN != null))
                            {
                                switch (oFormControlInfo.Type)
                                {
                                    case ControlType.CheckBox:
                                        CheckBox oCtl = null;
                                        oCtl = (CheckBox)oWC;
                                        if (oCtl != null)
                                        {
                                            oCtl.Checked = false;
                                            // The box is checked when the value equals the
                                            // localized "Yes" or "True" text, or "TG". Otherwise
                                            // the value is parsed as a boolean: "true" in any
                                            // letter case checks it, and anything that does not
                                            // parse leaves it unchecked.
                                            if (strColValue == Localization.GetString("Yes", Utility.GetSharedResourceFile()) || strColValue == Localization.GetString("True", Utility.GetSharedResourceFile()) | strColValue == "TG")
                                            {
                                                oCtl.Checked = true;
                                            }
                                            else
                                            {
                                                bool blnTemp = false;
                                                Boolean.TryParse(strColValue, out blnTemp);
                                                oCtl.Checked = blnTemp;
                                            }
                                        }
                                        break;
                                    case ControlType.TextBox:
                                        // A calendar text box holds a RadDatePicker. The date is
                                        // parsed with the current culture and assigned only when
                                        // parsing succeeds.
                                        if (oFormControlInfo.UseCalendar)
                                        {
                                            DateTime dtTemp;
                                            if (DateTime.TryParse(strColValue, out dtTemp))
                                            {
                                                RadDatePicker c = oWC as RadDatePicker;
                                                c.SelectedDate = dtTemp;
                                            }
                                        }
                                        else
                                        {
                                            TextBox oTB = null;
                                            oTB = (TextBox)oWC;
                                            if (oTB != null)
                                            {
                                                oTB.Text = strColValue;
                                            }
                                        }
                                        break;
                                    case ControlType.RadioButtonList:
                                        RadioButtonList oRBL = null;
                                        oRBL = (RadioButtonList)oWC;
                                        if (oRBL != null)
                                        {
                                            oRBL.SelectedIndex = -1;
                                            // The stored value is matched against item text or
                                            // item value, depending on ListItemToSave.
                                            // SelectedIndex was cleared first, so with no match
                                            // nothing is selected.
                                            if (oFormControlInfo.ListItemToSave == FormController.ListItemToSave.Text)
                                            {
                                                oResultItem = oRBL.Items.FindByText(strColValue);
                                            }
                                            else
                                            {
                                                oResultItem = oRBL.Items.FindByValue(strColValue);
                                            }
                                            if (!(oResultItem == null))
                                            {
                                                oResultItem.Selected = true;
                                            }
                                        }
                                        break;
                                    case ControlType.DropDownList:
                                        DropDownList oDDL = null;
                                        oDDL = (DropDownList)oWC;
                                        if (oDDL != null)
                                        {
                                            // Same text-or-value matching as the radio list. An
                                            // unmatched value leaves the drop-down with its
                                            // selection cleared.
                                            oDDL.SelectedIndex = -1;
                                            if (oFormControlInfo.ListItemToSave == FormController.ListItemToSave.Text)
                                            {
                                                oResultItem = oDDL.Items.FindByText(strColValue);
                                            }
                                            else
                                            {
                                                oResultItem = oDDL.Items.FindByValue(strColValue);
                                            }
                                            if (!(oResultItem == null))
                                            {
                                                oResultItem.Selected = true;
                                            }
                                        }
                                        break;
                                    case ControlType.CheckBoxList:
                                        CheckBoxList oCBL = null;
                                        oCBL = (CheckBoxList)oWC;
                                        if (oCBL != null)
                                        {
                                            foreach (ListItem item2 in oCBL.Items)
                                            {
                                                oResultItem = item2;
                                                oResultItem.Selected = false;
                                            }
                                            // Multiple selections are stored comma-separated. For
                                            // example, "a,b" selects the items matching "a" and
                                            // "b" after every item was cleared, so an item whose
                                            // own text contains a comma is never matched.
                                            foreach (var strItem in strColValue.Split(','))
                                            {
                                                strSelectedItem = strItem;
                                                if (oFormControlInfo.ListItemToSave == FormController.ListItemToSave.Text)
                                                {
                                                    oResultItem = oCBL.Items.FindByText(strSelectedItem);
                                                }
                                                else
                                                {
                                                    oResultItem = oCBL.Items.FindByValue(strSelectedItem);
                                                }
                                                if (!(oResultItem == null))
                                                {
                                                    oResultItem.Selected = true;
                                                }
                                            }
                                        }
                                        break;
                                    case ControlType.ListBox:
                                        ListBox oLB = null;
                                        oLB = (ListBox)oWC;
                                        if (oLB != null)
                                        {
                                            foreach (ListItem item2 in oLB.Items)
                                            {
                                                oResultItem = item2;
                                                oResultItem.Selected = false;
                                            }
                                            // Same comma-separated matching as the check box list,
                                            // after all list box items are deselected.
                                            foreach (var strItem in strColValue.Split(','))
                                            {
                                                strSelectedItem = strItem;
                                                if (oFormControlInfo.ListItemToSave == FormController.ListItemToSave.Text)
                                                {
                                                    oResultItem = oLB.Items.FindByText(strSelectedItem);
                                                }
                                                else
                                                {
                                                    oResultItem = oLB.Items.FindByValue(strSelectedItem);
                                                }
                                                if (!(oResultItem == null))
                                                {
                                                    oResultItem.Selected = true;
                                                }
                                            }
                                        }
                                        break;
                                    case ControlType.Label:
                                        Label oLBL = null;
                                        oLBL = (Label)oWC;
                                        if (oLBL != null)
                                        {
                                            // Labels take their text from the control definition,
                                            // not from the stored record value.
                                            oLBL.Text = oFormControlInfo.Text;
                                        }
                                        break;
                                    case ControlType.HiddenField:
                                        if (oHDN != null)
                                        {
                                            oHDN.Value = strColValue;
                                        }
                                        break;
                                    case ControlType.HTMLEditor:
                                        // The editor found by ID receives the stored value as its
                                        // text.
                                        oDNNEditor.Text = strColValue;
                                        break;
                                }
                            }
                        }
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Applies localized sort tooltips, status bar texts and the empty-grid message. It runs on
        /// first load and again after every BindGrid.
        /// </summary>
        private void LocalizeGrid()
        {
            //Grid Header tooltips
            dgFormReport.SortingSettings.SortToolTip = Localization.GetString("ClickToSort.Grid", LocalResourceFile);
            dgFormReport.SortingSettings.SortedAscToolTip = Localization.GetString("SortedAscToolTip.Grid", LocalResourceFile);
            dgFormReport.SortingSettings.SortedDescToolTip = Localization.GetString("SortedDescToolTip.Grid", LocalResourceFile);
            //Grid Footer Text
            dgFormReport.StatusBarSettings.LoadingText = Localization.GetString("LoadingText.Grid", LocalResourceFile);
            dgFormReport.StatusBarSettings.ReadyText = Localization.GetString("ReadyText.Grid", LocalResourceFile);
            //DataGrid
            dgFormReport.MasterTableView.NoMasterRecordsText = Localization.GetString("NoMasterRecordsText.Grid", LocalResourceFile);
        }

        /// <summary>
        /// Enable or disable report download buttons
        /// </summary>
        /// <param name="enabled"></param>
        private void SetReportButtons(bool enabled)
        {
            // Enables or disables the delete and export buttons together. The delete confirmation
            // script is attached only while the buttons are enabled and removed when they are
            // disabled.
            cmdDelete.Enabled = enabled;
            cmdExcel.Enabled = enabled;
            cmdExcel2007.Enabled = enabled;
            cmdWord.Enabled = enabled;
            cmdPDF.Enabled = enabled;
            cmdCsv.Enabled = enabled;
            cmdTab.Enabled = enabled;
            if (enabled)
            {
                cmdDelete.Attributes.Add("onclick", "javascript:return confirm('" + Localization.GetString("DeleteDataMessage", LocalResourceFile) + "');");
            }
            else
            {
                cmdDelete.Attributes.Remove("onclick");
            }

        }

        /// <summary>
        /// Build the export file name from the form name and the user's local time
        /// </summary>
        /// <returns></returns>
        private string GetExportFileName()
        {
            // Local time is UTC plus the user's preferred zone's base offset, with one hour added
            // when that time falls in daylight saving. For example, a base offset of -5 hours
            // during daylight saving gives UTC-4.
            var tzi = UserInfo.Profile.PreferredTimeZone;
            var dtFileName = DateTime.UtcNow.Add(tzi.BaseUtcOffset);
            if (tzi.IsDaylightSavingTime(dtFileName))
            {
                dtFileName = dtFileName.AddHours(1);
            }
            // Spaces in the form name become hyphens, and each date part is zero-padded. For a
            // form named "Contact Us" exported at 09:05:07, the name is "Contact-Us-", then the
            // year, month and day as "YYYY-MM-DD", then "-090507".
            return string.Format("{0}-{1:D4}-{2:D2}-{3:D2}-{4:D2}{5:D2}{6:D2}",
                _objFormInfo.FormName.Replace(" ", "-"),
                dtFileName.Year,
                dtFileName.Month,
                dtFileName.Day,
                dtFileName.Hour,
                dtFileName.Minute,
                dtFileName.Second);
        }
        /// <summary>
        /// Builds a download.aspx URL under ControlPath with the module, portal, tab, type and both
        /// dates. Dates use the user culture's short date pattern ("d") and are URL-encoded, so
        /// separators such as "/" are escaped. SelectedDate.Value throws if either picker has no
        /// date.
        /// </summary>
        private string GetDownloadUrl(string type)
        {
            CultureInfo ci = Utility.GetUserCulture();
            string url = null;
            url = ControlPath + "download.aspx?mid=" + ModuleId + "&portid=" + PortalId + "&tabid=" + TabId;
            url = url + "&type=" + type;
            url = url + "&sdate=" + Server.UrlEncode(txtStartDate.SelectedDate.Value.ToString("d", ci));
            url = url + "&edate=" + Server.UrlEncode(txtEndDate.SelectedDate.Value.ToString("d", ci));
            return url;
        }
    }
}
