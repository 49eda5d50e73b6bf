/*
 * Builds the rendered form for one page as nested ASP.NET tables and queues that page's client
 * scripts. GetTableMatrix places FormControlInfo records onto a row-by-column grid of CellInfo and
 * marks the cells covered by row or column spans. CreateForm walks that grid to emit table cells,
 * then inserts the CC-me, captcha, validation summary, default submit and required-text rows. On
 * the last page it runs the captcha, wizard and field rule builders and finally
 * GeneratePageScripts, which emits whatever those builders and the per-cell cascade calls queued.
 * GenerateCalxScripts separately adds a loader that applies calx() to the form container.
 */
namespace VelsaLia.FormMaster.Business
{
    using System;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Text;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Xml.Linq;
    using DotNetNuke.Framework;
    using DotNetNuke.Services.Localization;
    using Mail = System.Net.Mail;

    /// <summary>
    /// Class FormController
    /// </summary>
    public partial class FormController
    {
        #region Public Methods
        /// <summary>
        /// Generate the script to build the calx parser.
        /// </summary>
        /// <param name="phForm">The ph form.</param>
        /// <param name="dynScripts">The dyn scripts.</param>
        public void GenerateCalxScripts(Control phForm, Control dynScripts)
        {
            // Wrapping the call in Sys.Application.add_load applies calx() on every ASP.NET AJAX
            // load, using the form container's client id as the selector.
            StringBuilder script = new StringBuilder();

            script.Append("<script type=\"text/javascript\">" + System.Environment.NewLine);
            script.Append("\tSys.Application.add_load(function() {" + System.Environment.NewLine);

            script.Append(string.Format("\t$('#{0}').calx();{1}", phForm.ClientID, System.Environment.NewLine));

            script.Append("});" + System.Environment.NewLine);
            script.Append("</script>" + System.Environment.NewLine);
            LiteralControl liScript = new LiteralControl();
            liScript.Text = script.ToString();

            if (dynScripts != null)
            {
                dynScripts.Controls.Add(liScript);
            }
        }

        /// <summary>
        /// Gets the form table array that represents all of the FormControlInfo objects and their
        /// respective co-ordinates or row/column relationships.
        /// </summary>
        /// <param name="objFormInfo">The obj form information.</param>
        /// <param name="pageNum">The page number.</param>
        /// <returns>two dimensional array of CellInfo</returns>
        public CellInfo[,] GetTableMatrix(FormInfo objFormInfo, int pageNum)
        {
            FormControlInfo objFormControl = null;
            CellInfo[,] grid = null;
            int colSpan = 0;
            int rowSpan = 0;
            CellInfo cell = null;
            XDocument xdoc = null;
            FormPageController objFormPageController = null;
            // A page with this PageNum must exist in Pages. CurrentPage on objFormInfo is replaced
            // here as a side effect, and CreateForm relies on that afterwards.
            objFormInfo.CurrentPage = Pages.Find(x => x.PageNum == pageNum);
            // Grid indexes start at 0 while rows and columns start at 1, hence the -1 offsets
            // below.
            grid = new CellInfo[objFormInfo.CurrentPage.TableRows, objFormInfo.CurrentPage.TableColumns];

            for (int row = 1; row <= objFormInfo.CurrentPage.TableRows; row++)
            {
                for (int col = 1; col <= objFormInfo.CurrentPage.TableColumns; col++)
                {
                    rowSpan = 1;
                    colSpan = 1;
                    // Controls are looked up by row and column numbers passed as strings.
                    objFormControl = GetFormControlInfo(objFormInfo, row.ToString(), col.ToString(), true);
                    if (objFormControl != null)
                    {
                        // A control with Page 0 is claimed by the current page: its Page is set,
                        // its values are written into the page XML, and the page is saved. The XML
                        // is parsed once per call and reused for later unclaimed controls.
                        if (objFormControl.Page == 0)
                        {
                            objFormControl.Page = objFormInfo.CurrentPage.PageNum;
                            if (xdoc == null)
                            {
                                xdoc = XDocument.Parse(objFormInfo.CurrentPage.PageData);
                            }

                            UpdateControlValues(xdoc, objFormControl);
                            objFormInfo.CurrentPage.PageData = xdoc.ToString();
                            if (objFormPageController == null)
                            {
                                objFormPageController = new FormPageController();
                            }

                            objFormPageController.UpdateFormPage(objFormInfo.CurrentPage);
                        }
                    }

                    if (objFormControl != null)
                    {
                        // RowSpan and ColSpan are stored as strings and parsed here; empty
                        // positions keep spans of 1.
                        rowSpan = int.Parse(objFormControl.RowSpan);
                        colSpan = int.Parse(objFormControl.ColSpan);
                    }

                    // A cell that is already filled was covered by an earlier span, so it is left
                    // as it is and any control stored at this position is not placed.
                    if (grid[row - 1, col - 1] != null)
                    {
                        cell = grid[row - 1, col - 1];
                    }
                    else
                    {
                        cell = null;
                    }

                    if (cell == null)
                    {
                        cell = new CellInfo();
                        cell.Row = row;
                        cell.Col = col;
                        cell.RowSpan = rowSpan;
                        cell.ColSpan = colSpan;
                        cell.FormControlInfo = objFormControl;
                        cell.IsEmpty = cell.FormControlInfo == null;
                        grid[row - 1, col - 1] = cell;
                        // For a block span, the rest of the first row gets covered cells, and then
                        // each further row gets covered cells across the full width. For example,
                        // a control at row 1, column 2 with RowSpan 2 and ColSpan 2 marks (1,3),
                        // (2,2) and (2,3), which are [0,2], [1,1] and [1,2] in the array.
                        if ((rowSpan > 1) && (colSpan > 1))
                        {
                            for (int i = col + 1; i <= (col + colSpan) - 1; i++)
                            {
                                grid[row - 1, i - 1] = new CellInfo(true, objFormControl, row, i);
                            }

                            for (int j = 0; j <= rowSpan - 2; j++)
                            {
                                for (int u = 0; u <= colSpan - 1; u++)
                                {
                                    grid[j + row, (u + col) - 1] = new CellInfo(true, objFormControl, (j + row) + 1, u + col);
                                }
                            }
                        }
                        else if (colSpan > 1)
                        {
                            for (int i = col + 1; i <= (col + colSpan) - 1; i++)
                            {
                                grid[row - 1, i - 1] = new CellInfo(true, objFormControl, row, i);
                            }
                        }
                        else if (rowSpan > 1)
                        {
                            for (int i = row + 1; i <= (row + rowSpan) - 1; i++)
                            {
                                grid[i - 1, col - 1] = new CellInfo(true, objFormControl, i, col);
                            }
                        }
                    }
                }
            }

            return grid;
        }

        /// <summary>
        /// Handle the creation of the form for the edit or submission mode
        /// This is the main method to handle the task of dynamically assembling
        /// the output.
        /// </summary>
        /// <param name="moduleId">The module id.</param>
        /// <param name="phForm">The ph form.</param>
        /// <param name="isEditMode">if set to <c>true</c> [is edit mode].</param>
        public void CreateForm(int moduleId, Control phForm, bool isEditMode)
        {
            FormInfo objFormInfo = null;
            FormSettings objSettings = null;

            Table mainTable = new Table();
            Table formTable = new Table();
            TableRow tabRow = null;
            TableCell tabCell = null;
            TableCell tabcellLabel = null;
            byte j = 0;
            CellInfo[,] objGrid = new CellInfo[2, 2];
            CellInfo currentCell = null;
            bool labelCell = false;
            bool showRow = true;
            string tabcss = string.Empty;
            string cntrlCss = string.Empty;

            int captchaRowPosition = -1;

            FormCreationSetup();

            objSettings = Utility.GetFormSettings(moduleId, 60d);

            if (objSettings.UseDefaultFieldFormatting)
            {
                formTable.Attributes.Add("class", "PELNEREL_FormItem");
            }

            // Add objects to Form
            objFormInfo = _formInfo;
            // IDs carry the page number, so each page's tables, rows and labels get distinct
            // server IDs.
            mainTable.ID = "PELNEREL_MainFormTable" + this.FormInfo.CurrentPage.PageNum.ToString();
            mainTable.Attributes.Add("class", "c5sFormMain");
            // With an HTML 4.0 doctype, width, height and alignment use the table properties.
            // Otherwise they become inline CSS, with alignment written as auto margins; for
            // example, Center gives margin: 0px auto; and a TableWidth of 600px gives width:
            // 600px;.
            if (Utility.GetPageDocType(phForm) == DocType.HTML40)
            {
                mainTable.HorizontalAlign = objSettings.TableAlignment;

                if (!string.IsNullOrEmpty(objSettings.TableWidth))
                {
                    mainTable.Width = Unit.Parse(objSettings.TableWidth);
                }

                formTable.HorizontalAlign = objSettings.FormTableAlignment;

                if (!string.IsNullOrEmpty(objSettings.FormTableWidth))
                {
                    formTable.Width = Unit.Parse(objSettings.FormTableWidth);
                }

                if (!string.IsNullOrEmpty(objSettings.FormTableHeight))
                {
                    formTable.Height = Unit.Parse(objSettings.FormTableHeight);
                }
            }
            else
            {
                if (!string.IsNullOrEmpty(objSettings.TableWidth))
                {
                    tabcss += string.Format("width: {0};", Unit.Parse(objSettings.TableWidth).ToString());
                }

                switch (objSettings.TableAlignment)
                {
                    case HorizontalAlign.Left:
                        tabcss += "margin: 0px auto 0px 0px;";
                        break;
                    case HorizontalAlign.Right:
                        tabcss += "margin: 0px 0px 0px auto;";
                        break;
                    case HorizontalAlign.Center:
                        tabcss += "margin: 0px auto;";
                        break;
                    default:
                        break;
                }

                if (!string.IsNullOrEmpty(tabcss))
                {
                    mainTable.Attributes.Add("style", tabcss);
                }

                switch (objSettings.FormTableAlignment)
                {
                    case HorizontalAlign.Left:
                        cntrlCss += "margin: 0px auto 0px 0px;";
                        break;
                    case HorizontalAlign.Right:
                        cntrlCss += "margin: 0px 0px 0px auto;";
                        break;
                    case HorizontalAlign.Center:
                        cntrlCss += "margin: 0px auto;";
                        break;
                    default:
                        break;
                }

                if (!string.IsNullOrEmpty(objSettings.FormTableWidth))
                {
                    cntrlCss += string.Format("width: {0};", Unit.Parse(objSettings.FormTableWidth).ToString());
                }

                if (!string.IsNullOrEmpty(objSettings.FormTableHeight))
                {
                    cntrlCss += string.Format("height: {0};", Unit.Parse(objSettings.FormTableHeight).ToString());
                }

                if (!string.IsNullOrEmpty(cntrlCss))
                {
                    formTable.Attributes.Add("style", cntrlCss);
                }
            }

            // The outer table takes its class from the form record, while the inner form table
            // takes its class from the module settings.
            if (!string.IsNullOrEmpty(objFormInfo.TableClass))
            {
                mainTable.CssClass = objFormInfo.TableClass;
            }

            if (!string.IsNullOrEmpty(objSettings.TableClass))
            {
                formTable.CssClass = objSettings.TableClass;
            }

// header
            tabRow = new TableRow();
            // The header row is left empty here, under an ID specific to the page.
            tabCell = new TableCell();
            tabCell.ID = "tdFormMasterHeaderCell" + this.FormInfo.CurrentPage.PageNum.ToString();
            tabRow.Cells.Add(tabCell);
            mainTable.Rows.Add(tabRow);

            // form contents
            tabRow = new TableRow();
            tabCell = new TableCell();
            tabCell.Controls.Add(formTable);
            tabRow.Cells.Add(tabCell);

            mainTable.Rows.Add(tabRow);

            // Add controls

            formTable.ID = Utility.GetValidControlID(objFormInfo.FormName) + this.FormInfo.CurrentPage.PageNum.ToString();
            formTable.CellPadding = 0;
            formTable.CellSpacing = 0;

            // Building the matrix also sets CurrentPage and may save page data for controls not
            // yet placed on a page.
            objGrid = GetTableMatrix(objFormInfo, objFormInfo.CurrentPage.PageNum);

            // The flag is cleared before the fixup runs, so a later CreateForm on the same
            // instance skips the fixup unless the flag is set again.
            if (_saveSerializationFixups)
            {
                _saveSerializationFixups = false;
                DoLegacySerializationFixup();
            }

            // Loop through each row
            // Loop through each cell
            // Get the control and add it
            for (int i = 1; i <= objFormInfo.CurrentPage.TableRows; i++)
            {
                showRow = true;
                tabRow = new TableRow();
                for (j = 1; j <= objFormInfo.CurrentPage.TableColumns; j++)
                {
                    labelCell = false;

                    try
                    {
                        // Every grid position is filled by GetTableMatrix, with a control cell, an
                        // empty cell or a covered cell.
                        if (objGrid[i - 1, j - 1] != null)
                        {
                            currentCell = objGrid[i - 1, j - 1];
                        }
                    }
                    catch (Exception ex)
                    {
                    }

                    // Covered cells emit nothing, because the spanning cell's RowSpan and
                    // ColumnSpan take their place.
                    if (!currentCell.IsSpanned)
                    {
                        tabCell = new TableCell();
                        tabCell.VerticalAlign = VerticalAlign.Top;
                        tabCell.RowSpan = currentCell.RowSpan;
                        tabCell.ColumnSpan = currentCell.ColSpan;
                        // With side labels, each grid column becomes two table columns, a label
                        // and then a control. A control spanning n grid columns therefore spans
                        // 2n-1 columns after its label, so a ColSpan of 3 gives 5.
                        if (objFormInfo.CurrentPage.LabelPosition == LabelPositionType.Side)
                        {
                            tabcellLabel = new TableCell();
                            tabcellLabel.VerticalAlign = VerticalAlign.Top;
                            if (currentCell.ColSpan > 1)
                            {
                                tabCell.ColumnSpan = currentCell.ColSpan * 2 - 1;
                            }

                            tabcellLabel.RowSpan = currentCell.RowSpan;
                        }

                        if (currentCell.FormControlInfo != null)
                        {
                            if (isEditMode)
                            {
                                if (currentCell.FormControlInfo.Type == ControlType.SubmitButton)
                                {
                                    currentCell.FormControlInfo.Enabled = false;
                                }
                            }

                            if (currentCell.FormControlInfo.Type == ControlType.HiddenField)
                            {
                                // A single hidden field anywhere in a row hides the whole row.
                                showRow = false;
                            }

                            // In side mode, a label or submit button with HideLabel uses only the
                            // label cell, stretched to 2n columns, and the control cell is
                            // dropped. Without HideLabel, the control cell keeps 2n-1 columns.
                            if (currentCell.FormControlInfo.Type == ControlType.Label || currentCell.FormControlInfo.Type == ControlType.SubmitButton)
                            {
                                if (objFormInfo.CurrentPage.LabelPosition == LabelPositionType.Side)
                                {
                                    if (currentCell.FormControlInfo.HideLabel)
                                    {
                                        tabcellLabel.ColumnSpan = currentCell.ColSpan * 2;
                                        labelCell = true;
                                    }
                                    else
                                    {
                                        tabCell.ColumnSpan = (currentCell.ColSpan * 2) - 1;
                                    }
                                }
                            }

                            if (currentCell.FormControlInfo.Type == ControlType.SubmitButton)
                            {
                                // The index of the submit button's row, counted from 0, becomes
                                // the insertion point for the CC-me and captcha rows, so they
                                // appear above it. When there are several submit buttons, the last
                                // one sets the position.
                                captchaRowPosition = i - 1;
                            }

                            if (tabcellLabel != null)
                            {
                                // The label cell takes ControlAlign when it holds the control
                                // itself and LabelAlign otherwise; NotSet falls back to Left in
                                // both cases.
                                if (labelCell)
                                {
                                    if (currentCell.FormControlInfo.ControlAlign == HorizontalAlign.NotSet)
                                    {
                                        tabcellLabel.HorizontalAlign = HorizontalAlign.Left;
                                    }
                                    else
                                    {
                                        tabcellLabel.HorizontalAlign = currentCell.FormControlInfo.ControlAlign;
                                    }
                                }
                                else
                                {
                                    if (currentCell.FormControlInfo.LabelAlign == HorizontalAlign.NotSet)
                                    {
                                        tabcellLabel.HorizontalAlign = HorizontalAlign.Left;
                                    }
                                    else
                                    {
                                        tabcellLabel.HorizontalAlign = currentCell.FormControlInfo.LabelAlign;
                                    }
                                }
                            }

                            if (currentCell.FormControlInfo.ControlAlign == HorizontalAlign.NotSet)
                            {
                                tabCell.HorizontalAlign = HorizontalAlign.Left;
                            }
                            else
                            {
                                tabCell.HorizontalAlign = currentCell.FormControlInfo.ControlAlign;
                            }
                        }

                        if (labelCell)
                        {
                            // In label-only mode, the control is placed into the label cell and no
                            // separate label cell is passed.
                            AddCellControls(currentCell.FormControlInfo, null, tabcellLabel, i.ToString(), j.ToString(), moduleId, phForm);
                        }
                        else
                        {
                            AddCellControls(currentCell.FormControlInfo, tabcellLabel, tabCell, i.ToString(), j.ToString(), moduleId, phForm);
                        }

                        if (tabcellLabel != null)
                        {
                            tabRow.Cells.Add(tabcellLabel);
                        }

                        if (!labelCell)
                        {
                            tabRow.Cells.Add(tabCell);
                        }

                        if (!currentCell.IsEmpty)
                        {
                            // Cascade script is queued only for parent or child lists, which also
                            // sets the flag that GeneratePageScripts reads.
                            if (currentCell.FormControlInfo.IsParentList || currentCell.FormControlInfo.IsChildList)
                            {
                                GetCascadedControlScript(objFormInfo.CurrentPage.PageNum, currentCell.FormControlInfo);
                            }
                        }
                    }
                }

                tabRow.Visible = showRow;
                formTable.Rows.Add(tabRow);
            }

            // Add CC Me
            if (objFormInfo.ShowCcMe && !isEditMode)
            {
                // CC-me appears only on the last page and only outside edit mode. In side mode an
                // empty leading cell fills the label column, and the checkbox spans 2n-1 columns.
                if (objFormInfo.CurrentPage.PageNum == Pages.Count)
                {
                    tabRow = new TableRow();
                    tabCell = new TableCell();
                    if (objFormInfo.CurrentPage.LabelPosition == LabelPositionType.Side)
                    {
                        tabCell.ColumnSpan = (objFormInfo.CurrentPage.TableColumns * 2) - 1;
                        tabRow.Cells.Add(new TableCell());
                    }
                    else
                    {
                        tabCell.ColumnSpan = objFormInfo.CurrentPage.TableColumns;
                    }

                    CheckBox ccMeBox = new CheckBox();
                    ccMeBox.ID = "chkCcMe";
                    ccMeBox.CssClass = "SubHead";
                    ccMeBox.Text = Localization.GetString("ControlCcMe", _sharedResourceFile);
                    tabCell.Controls.Add(ccMeBox);
                    tabRow.Cells.Add(tabCell);
                    if (captchaRowPosition >= 0)
                    {
                        // Inserting at the submit row pushes that row down. The post-increment
                        // then makes a following captcha row land right after CC-me, still above
                        // the submit row.
                        formTable.Rows.AddAt(captchaRowPosition++, tabRow);
                    }
                    else
                    {
                        formTable.Rows.Add(tabRow);
                    }
                }
            }

            // add captcha row
            if (!isEditMode)
            {
                if (objFormInfo.UseCaptcha)
                {
                    switch (objSettings.CaptchaType)
                    {
                        case CaptchaType.DefaultCaptcha:
                            if (objFormInfo.CurrentPage.PageNum == Pages.Count)
                            {
                                tabRow = new TableRow();
                                tabRow.ID = "trC5SCaptcha";

                                tabCell = new TableCell();
                                tabCell.ID = "tdC5SCaptcha";
                                // The default captcha cell spans the full width, 2n columns in
                                // side mode, and starts hidden with display:none.
                                tabCell.ColumnSpan = objFormInfo.CurrentPage.LabelPosition == LabelPositionType.Side ? objFormInfo.CurrentPage.TableColumns * 2 : objFormInfo.CurrentPage.TableColumns;
                                tabCell.HorizontalAlign = HorizontalAlign.Center;
                                tabCell.Attributes.Add("style", "padding:5px;display:none;");
                                tabCell.Attributes.Add("class", "C5SCaptchaCell");

                                tabRow.Cells.Add(tabCell);
                                if (captchaRowPosition >= 0)
                                {
                                    formTable.Rows.AddAt(captchaRowPosition, tabRow);
                                }
                                else
                                {
                                    formTable.Rows.Add(tabRow);
                                }
                            }

                            break;
                        case CaptchaType.GoogleReCaptcha:
                            if (objFormInfo.CurrentPage.PageNum == Pages.Count)
                            {
                                tabRow = new TableRow();
                                tabRow.ID = "trC5SReCaptcha";

                                tabCell = new TableCell();
                                tabCell.ID = "tdC5SReCaptcha";
                                tabCell.ColumnSpan = objFormInfo.CurrentPage.LabelPosition == LabelPositionType.Side ? objFormInfo.CurrentPage.TableColumns * 2 : objFormInfo.CurrentPage.TableColumns;
                                tabCell.HorizontalAlign = HorizontalAlign.Center;

                                // The reCAPTCHA placeholder is a div.g-recaptcha carrying the site
                                // key; the callback registered by GetReCaptchaControlScript
                                // renders it.
                                HtmlGenericControl div = new HtmlGenericControl("div");
                                div.Attributes.Add("class", "g-recaptcha");
                                div.Attributes.Add("data-sitekey", objSettings.SiteKey);

                                tabCell.Controls.Add(div);

                                tabRow.Cells.Add(tabCell);
                                if (captchaRowPosition >= 0)
                                {
                                    formTable.Rows.AddAt(captchaRowPosition, tabRow);
                                }
                                else
                                {
                                    formTable.Rows.Add(tabRow);
                                }
                            }

                            break;
                        default:
                            break;
                    }
                }
            }

            if (_hasRequiredFieldValidators)
            {
                if (objSettings.UseValidationSummary)
                {
                    tabRow = new TableRow();
                    tabCell = new TableCell();
                    tabCell.ColumnSpan = objFormInfo.CurrentPage.LabelPosition == LabelPositionType.Side ? objFormInfo.CurrentPage.TableColumns * 2 : objFormInfo.CurrentPage.TableColumns;
                    tabCell.HorizontalAlign = objSettings.ValidationSummaryHorzAlign;
                    tabCell.VerticalAlign = VerticalAlign.Middle;
                    tabCell.Attributes.Add("style", "padding:5px;");

                    ValidationSummary summary = new ValidationSummary();
                    // The summary ID includes the current time in sortable format plus the page
                    // number, passed through GetValidControlID, so the ID changes between requests
                    // made in different seconds.
                    summary.ID = "c5svalsmry" + Utility.GetValidControlID(DateTime.Now.ToString("s") + this.FormInfo.CurrentPage.PageNum.ToString());
                    summary.ValidationGroup = objFormInfo.ValidationGroup;
                    summary.ShowMessageBox = objSettings.ShowValidationSummaryMessageBox;
                    summary.ShowSummary = objSettings.ShowValidationSummary;
                    summary.DisplayMode = objSettings.ValidationSummaryMode;
                    summary.CssClass = objSettings.ValidationSummaryCssClass;
                    summary.HeaderText = objSettings.ValidationSummaryHeading;

                    tabCell.Controls.Add(summary);
                    tabRow.Cells.Add(tabCell);
                    // int.MinValue puts the summary first and int.MaxValue puts it last. Any other
                    // value is an insertion index, and the row is appended when that index is
                    // greater than FormInfo.TableRows.
                    if (objSettings.ValidationSummaryInsertAtRow == int.MinValue)
                    {
                        formTable.Rows.AddAt(0, tabRow);
                    }
                    else if (objSettings.ValidationSummaryInsertAtRow == int.MaxValue)
                    {
                        formTable.Rows.Add(tabRow);
                    }
                    else
                    {
                        if (objSettings.ValidationSummaryInsertAtRow > this.FormInfo.TableRows)
                        {
                            formTable.Rows.Add(tabRow);
                        }
                        else
                        {
                            formTable.Rows.AddAt(objSettings.ValidationSummaryInsertAtRow, tabRow);
                        }
                    }
                }
            }

            // A hidden default submit row with page-specific IDs is always appended; nothing in
            // this method makes it visible.
            tabRow = new TableRow();
            tabRow.ID = "trDefaultSubmitButton" + this.FormInfo.CurrentPage.PageNum.ToString();
            tabRow.Visible = false;
            tabCell = new TableCell();
            tabCell.ID = "tdDefaultSubmitButton" + this.FormInfo.CurrentPage.PageNum.ToString();
            tabCell.ColumnSpan = objFormInfo.CurrentPage.LabelPosition == LabelPositionType.Side ? objFormInfo.CurrentPage.TableColumns * 2 : objFormInfo.CurrentPage.TableColumns;
            tabCell.HorizontalAlign = HorizontalAlign.Center;
            tabCell.Attributes.Add("style", "padding:5px;");
            tabRow.Cells.Add(tabCell);
            formTable.Rows.Add(tabRow);

            // add required fields caption if needed
            if (_hasRequiredFieldValidators && !objSettings.SuppressReqFldText)
            {
                tabRow = new TableRow();
                tabCell = new TableCell();
                tabCell.ColumnSpan = objFormInfo.CurrentPage.LabelPosition == LabelPositionType.Side ? objFormInfo.CurrentPage.TableColumns * 2 : objFormInfo.CurrentPage.TableColumns;
                tabCell.HorizontalAlign = HorizontalAlign.Center;
                tabCell.VerticalAlign = VerticalAlign.Middle;
                tabCell.Attributes.Add("style", "padding:5px;");
                Label lblReq = new Label();
                lblReq.ID = "lblRequired" + this.FormInfo.CurrentPage.PageNum.ToString();
                lblReq.CssClass = "normal";
                lblReq.Text = objSettings.RequiredFieldSymbol + Localization.GetString("Required.Text", _sharedResourceFile);
                tabCell.Controls.Add(lblReq);
                tabRow.Cells.Add(tabCell);
                formTable.Rows.Add(tabRow);
            }

            phForm.Controls.Add(mainTable);

            // The hidden field holds the client ids of _disabledValidators as CSV and is added to
            // the form only for single-page forms. It is still passed to GetFieldRuleScripts,
            // which writes its ClientID into the common template.
            var ctl = new HtmlInputHidden();
            ctl.ID = "ctl_ceb1ad59b2864732a1e4814ab87a5360";
            if (Pages.Count() == 1)
            {
                var ctls = new List<string>();
                foreach (BaseValidator validator in _disabledValidators)
                {
                    ctls.Add(validator.ClientID);
                }

                ctl.Value = ctls.ToCsv();
                phForm.Controls.Add(ctl);
            }

            // The script builders run only on the last page. The captcha type chooses the captcha
            // builder, wizard scripts are added only for forms with more than one page, and
            // GeneratePageScripts runs last so it includes everything queued. The AJAX state
            // decides whether PageLoad items are emitted.
            if (this.FormInfo.CurrentPage.PageNum == Pages.Count())
            {
                if (objFormInfo.UseCaptcha)
                {
                    switch (objSettings.CaptchaType)
                    {
                        case CaptchaType.DefaultCaptcha:
                            GetCaptchaControlScript(phForm);
                            break;
                        case CaptchaType.GoogleReCaptcha:
                            GetReCaptchaControlScript(phForm);
                            break;
                        default:
                            break;
                    }
                }

                if (Pages.Count() > 1)
                {
                    GetWizardScripts(phForm);
                }

                GetFieldRuleScripts(phForm, ctl);

                GeneratePageScripts(phForm, _pageScripts, isEditMode, DotNetNuke.Framework.AJAX.IsEnabled());
            }
        }
        #endregion
    }
}
