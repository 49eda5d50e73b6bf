/*
 * Builds the responsive, div-based layout for the current page of a form and adds it to a given
 * container. It reads the form's settings, then walks the form's row and column cell matrix,
 * wrapping each control in a group panel. On the last page it adds extras: the CC-me checkbox, the
 * captcha area, the default submit button row and the required-field note. A validation summary is
 * inserted at the top of the form when required-field validators exist. Once the layout is
 * attached, the last page also emits the captcha, wizard, field-rule and page scripts, in that
 * order, from state gathered during the build.
 */
using System;
using System.Data;
using System.Text;
using System.Collections.Generic;
using System.Linq;
using System.Security.Permissions;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using DotNetNuke;
using DotNetNuke.Security;
using DotNetNuke.Common;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Common.Utilities;
using DotNetNuke.UI.Utilities;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.FileSystem;
using Telerik.Web.UI;
using System.Web;
using System.Xml.Linq;
using DotNetNuke.Security.Roles;

namespace VelsaLia.FormMaster.Business
{
    public partial class FormController
    {
        private string _sharedResourceFile;
        private FormInfo _formInfo;
        private int _moduleId;
        private List<FieldRulesScriptInfo> _fieldRules;
        private List<FormFieldRulesInfo> _sourceFields;
        private List<FormPageInfo> _pages;
        private List<string> _targetFields;
        private FormSettings _formSettings;
        /// <summary>
        /// Script fragments grouped by string key; on the last page the whole dictionary is handed
        /// to GeneratePageScripts.
        /// </summary>
        private Dictionary<string, List<string>> _pageScripts;
        /// <summary>
        /// Validators whose ClientIDs are written, comma separated, into the hidden validator store
        /// input on single-page forms.
        /// </summary>
        private List<BaseValidator> _disabledValidators;
        private List<WebControl> _buttons;
        private bool _hasCalculation;
        private bool _hasValidators;

        /// <summary>
        /// Renders the current page of the form into phForm. moduleId selects the settings to load.
        /// isEditMode suppresses the CC-me checkbox and the captcha row, but not the scripts
        /// emitted at the end.
        /// </summary>
        public void CreateFormRwd(int moduleId, Control phForm, bool isEditMode)
        {
            FormInfo oForm = null;
            FormSettings oSettings = null;
            HtmlGenericControl trMain = new HtmlGenericControl("div");
            HtmlGenericControl tableForm = new HtmlGenericControl("div");
            HtmlGenericControl tr = null;

            Panel cntrlGroup = new Panel();
            cntrlGroup.Attributes.Add("class", "C5SLLC_control-group");

            HtmlGenericControl tdControls = null;
            // Byte loop counters hold one-based row and column numbers; they are shifted by one
            // when indexing the zero-based matrix.
            Byte c = 0;
            Byte r = 0;
            CellInfo[,] matrix = new CellInfo[2, 2];
            CellInfo ci = null;

            string controlWrapperClass = "C5LLC_controls";
            
            // Runs before _formInfo and _formSettings are read below, so the rest of the method
            // sees the values it leaves behind.
            FormCreationSetup();
            oSettings = Utility.GetFormSettings(moduleId, 60);

            if (oSettings.UseDefaultFieldFormatting)
            {
                controlWrapperClass += " C5SLLC_FormItem";
            }
            oForm = _formInfo;

            var tableStyle = string.Empty;

            // Appending the page number keeps the outer div's ID distinct for each page of a
            // multi-page form.
            trMain.ID = "C5SLLC_MainFormTable" + FormInfo.CurrentPage.PageNum;

            if (!string.IsNullOrWhiteSpace(_formSettings.TableClass))
            {
                // The base class c5sFormMain is always present; a configured table class is placed
                // in front of it.
                trMain.Attributes.Add("class", $"{_formSettings.TableClass} c5sFormMain");
            }
            else
            {
                trMain.Attributes.Add("class", $"c5sFormMain");
            }

            // Form Table Style
            if (!string.IsNullOrWhiteSpace(oSettings.FormTableWidth))
            {
                // A width that already contains a percent sign is used as is, otherwise it is
                // taken as pixels: "80%" gives "width:80%;" and "600" gives "width:600px;".
                if (oSettings.FormTableWidth.Contains("%"))
                {
                    tableStyle += $"width:{oSettings.FormTableWidth};";
                }
                else
                {
                    tableStyle += $"width:{oSettings.FormTableWidth}px;";
                }
            }
            if (!string.IsNullOrWhiteSpace(tableStyle)) {
                trMain.Attributes.Add("style", tableStyle);
            }

            // Alignment and the settings' table class are collected separately and then appended
            // to the class set above. For example, with no table classes and Center alignment, the
            // outer div ends up with "c5sFormMain C5SLLC_width C5SLLC_center".
            string tableClass = string.Empty;
            if (oSettings.FormTableAlignment != HorizontalAlign.NotSet) {
                if (oSettings.FormTableAlignment == HorizontalAlign.Center) {
                    tableClass += $"C5SLLC_width C5SLLC_center";
                }
                else if (oSettings.FormTableAlignment == HorizontalAlign.Left) {
                    tableClass += $"C5SLLC_width C5SLLC_left";
                }
                else if (oSettings.FormTableAlignment == HorizontalAlign.Right) {
                    tableClass += $"C5SLLC_width C5SLLC_right";
                }
            }

            if (!string.IsNullOrEmpty(oSettings.TableClass)) {
                tableClass += $" {oSettings.TableClass}";
            }

            if (!string.IsNullOrWhiteSpace(tableClass)) {
                // The existing class value is read back and extended rather than written fresh, so
                // c5sFormMain and any earlier class survive.
                trMain.Attributes.Add("class", $"{trMain.Attributes["class"]} {tableClass}");
            }

            if (!string.IsNullOrEmpty(oForm.TableClass))
            {
                tableForm.Attributes.Add("class", oForm.TableClass);
            }

            // A header row with a page-specific cell ID is placed above the form div inside the
            // outer div.
            tr = new HtmlGenericControl("div");
            tr.Attributes.Add("class", "C5LLC_row-fluid");
            var tdHeader = new HtmlGenericControl("div");
            tdHeader.ID = "tdFormMasterHeaderCell" + FormInfo.CurrentPage.PageNum;
            tr.Controls.Add(tdHeader);
            trMain.Controls.Add(tr);

            var cellStyle = string.Empty;
            tableForm.ID = Utility.GetValidControlID(oForm.FormName) + FormInfo.CurrentPage.PageNum;
            if (_formInfo.CurrentPage.TableColumns > 1)
            {
                // Multi-column pages get the horizontal-form class. Trim drops the leading space
                // when no form table class was set, giving "C5LLC_form-horizontal" alone.
                tableForm.Attributes.Add("class", $"{tableForm.Attributes["class"]} C5LLC_form-horizontal".Trim());
            }                

            // Replaces the placeholder 2x2 matrix with the page's real cell layout, indexed
            // [row-1, column-1].
            matrix = GetTableMatrix(oForm, oForm.CurrentPage.PageNum);

            if (_saveSerializationFixups)
            {
                // The flag is cleared before the fixup runs, so each time it is set the fixup
                // happens once for this build.
                _saveSerializationFixups = false;
                DoLegacySerializationFixup();
            }


            for (r = 1; r <= oForm.CurrentPage.TableRows; r++)
            {
                // Row 1 always opens a row div. Later rows open a new one only with HardRowBreaks;
                // otherwise every cell keeps going into the same row div and wraps by width.
                if (r == 1)
                {
                    tr = new HtmlGenericControl("div");
                    tr.Attributes.Add("class", "C5LLC_row-fluid C5LLC_controls-row");
                    tableForm.Controls.Add(tr);
                }
                else
                {
                    if (oSettings.HardRowBreaks)
                    {
                        tr = new HtmlGenericControl("div");
                        tr.Attributes.Add("class", "C5LLC_row-fluid C5LLC_controls-row");
                        tableForm.Controls.Add(tr);
                    }
                }

                for (c = 1; c <= oForm.CurrentPage.TableColumns; c++)
                {
                    try
                    {
                        // An out-of-range or null matrix entry is ignored here and ci keeps its
                        // current value.
                        if (matrix[r - 1, c - 1] != null)
                        {
                            ci = matrix[r - 1, c - 1];
                        }
                    }
                    catch (Exception)
                    {
                    }

                    if (ci.FormControlInfo == null) continue;
                    // On multi-page forms, submit-button cells are skipped entirely and never
                    // rendered inline.
                    if (Pages.Count > 1 && ci.FormControlInfo.Type == ControlType.SubmitButton) continue;

                    // Spanned cells are covered by another cell, so they get no group of their
                    // own.
                    if (!ci.IsSpanned)
                    {
                        cntrlGroup = new Panel();
                        cntrlGroup.Attributes.Add("class", $"C5LLC_control-group {cellStyle}");

                        // An own-row control takes the full width; other controls use the
                        // configured group width. For example, CellHeight 40 and GroupWidth 300
                        // give "min-height:40px;width:300px;".
                        if (ci.FormControlInfo.ShowOnOwnRow)
                        {
                            cntrlGroup.Attributes.Add("style", $"min-height:{oSettings.CellHeight}px;width:100%;");
                        }
                        else
                        {
                            cntrlGroup.Attributes.Add("style", $"min-height:{oSettings.CellHeight}px;width:{oSettings.GroupWidth}px;");
                        }
                        
                        tdControls = new HtmlGenericControl("div");
                        tdControls.Attributes.Add("class", $"{controlWrapperClass}");

                        // Row and column numbers are passed as strings; phForm is passed too, so
                        // the call has the page's output container.
                        AddCellControlsRwd(ci.FormControlInfo, cntrlGroup, tdControls, r.ToString(), c.ToString(), moduleId, phForm);

                        // Hidden fields still go through AddCellControlsRwd, but their group panel
                        // is not placed in the visible row.
                        if (ci.FormControlInfo.Type != ControlType.HiddenField)
                        {
                            tr.Controls.Add(cntrlGroup);
                        }

                        if (!ci.IsEmpty)
                        {
                            // Cascading parent and child lists register their script for this page
                            // number, while the cell is being rendered.
                            if (ci.FormControlInfo.IsParentList || ci.FormControlInfo.IsChildList)
                            {
                                GetCascadedControlScript(oForm.CurrentPage.PageNum, ci.FormControlInfo);
                            }
                        }

                    }
                }
            }

            //cc me checkbox
            if (oForm.ShowCcMe && !isEditMode && oForm.CurrentPage.PageNum == Pages.Count)
            {
                tr = new HtmlGenericControl("div");
                tr.Attributes.Add("class", "C5LLC_row-fluid");
                tr.ID = "trC5SCCMe";

                cntrlGroup = new Panel();
                cntrlGroup.Attributes.Add("class", $"C5LLC_control-group {cellStyle}");
                cntrlGroup.Attributes.Add("style", $"float:none;text-align:center;padding-bottom:5px;");

                tdControls = new HtmlGenericControl("div");
                tdControls.Attributes.Add("class", $"{controlWrapperClass}");

                var chkCcMe = new CheckBox();
                chkCcMe.ID = "chkCcMe";
                chkCcMe.CssClass = "SubHead";
                chkCcMe.Attributes.Add("style", "display:inline-block;");
                chkCcMe.Text = Localization.GetString("ControlCcMe", _sharedResourceFile);

                tdControls.Controls.Add(chkCcMe);
                cntrlGroup.Controls.Add(tdControls);
                tr.Controls.Add(cntrlGroup);

                tableForm.Controls.Add(tr);
            }

            //captcha
            if (!isEditMode)
            {
                if (oForm.UseCaptcha)
                {
                    switch (oSettings.CaptchaType)
                    {
                        case CaptchaType.DefaultCaptcha:
                            // Both captcha types render only on the last page. The default type
                            // leaves an empty cell with a fixed ID, and the captcha script added
                            // near the end is emitted alongside it.
                            if (Pages.Count >= 1 && oForm.CurrentPage.PageNum == Pages.Count)
                            {
                                tr = new HtmlGenericControl("div");
                                tr.Attributes.Add("class", "C5LLC_row-fluid");
                                tr.ID = "trC5SCaptcha";
                                tdControls = new HtmlGenericControl("div");

                                tdControls.Attributes.Add("class", "C5LLC_controls C5SCaptchaCell");
                                tdControls.ID = "tdC5SCaptcha";

                                tr.Controls.Add(tdControls);
                                tableForm.Controls.Add(tr);
                            }
                            break;

                        case CaptchaType.GoogleReCaptcha:
                            if (Pages.Count >= 1 && oForm.CurrentPage.PageNum == Pages.Count)
                            {
                                tr = new HtmlGenericControl("div");
                                tr.Attributes.Add("class", "C5LLC_row-fluid");
                                tr.ID = "trC5SCaptcha";
                                tdControls = new HtmlGenericControl("div");

                                // The g-recaptcha class and data-sitekey attribute follow Google
                                // reCAPTCHA's markup for rendering its widget into this div.
                                tdControls.Attributes.Add("class", "g-recaptcha C5SreCaptchaCell");
                                tdControls.Attributes.Add("data-sitekey", oSettings.SiteKey);

                                tr.Controls.Add(tdControls);
                                tableForm.Controls.Add(tr);
                            }
                            break;
                    }
                }
            }

            if (_hasRequiredFieldValidators)
            {
                if (oSettings.UseValidationSummary)
                {
                    tr = new HtmlGenericControl("div");
                    tr.Attributes.Add("class", "C5LLC_row-fluid");
                    tr.ID = "trC5SValSmry" + FormInfo.CurrentPage.PageNum;

                    ValidationSummary vs = new ValidationSummary();
                    // The ID combines a sortable "s" timestamp with the page number and passes it
                    // through GetValidControlID, so it changes from second to second.
                    vs.ID = "c5svalsmry" + Utility.GetValidControlID(DateTime.Now.ToString("s") + FormInfo.CurrentPage.PageNum);

                    vs.ValidationGroup = oForm.ValidationGroup;
                    vs.ShowMessageBox = oSettings.ShowValidationSummaryMessageBox;
                    vs.ShowSummary = oSettings.ShowValidationSummary;
                    vs.DisplayMode = oSettings.ValidationSummaryMode;
                    vs.CssClass = oSettings.ValidationSummaryCssClass;
                    vs.HeaderText = oSettings.ValidationSummaryHeading;

                    tdControls = new HtmlGenericControl("div");
                    tdControls.Attributes.Add("class", $"{controlWrapperClass}");
                    tdControls.ID = "tdC5SValSmry" + FormInfo.CurrentPage.PageNum;

                    tdControls.Controls.Add(vs);
                    tr.Controls.Add(tdControls);
                    // Inserted at index 0 so the summary appears above all field rows in the form
                    // div.
                    tableForm.Controls.AddAt(0, tr);
                }
            }

            // The default submit row exists on the last page but stays hidden unless a form button
            // is found to move into it.
            if (Pages.Count >= 1 && oForm.CurrentPage.PageNum == Pages.Count)
            {
                tr = new HtmlGenericControl("div");
                tr.Attributes.Add("class", "C5LLC_row-fluid");
                tr.ID = "trDefaultSubmitButton" + FormInfo.CurrentPage.PageNum;
                tr.Visible = false;
                tdControls = new HtmlGenericControl("div");

                tdControls.Attributes.Add("class", $"C5LLC_controls C5LLC_button-cell");
                tdControls.ID = "tdDefaultSubmitButton" + FormInfo.CurrentPage.PageNum;

                if (FormButtons.Count > 0)
                {
                    // The last collected button is detached from its parent and re-homed in this
                    // row. The emptied former parent is then passed to
                    // Utility.RemoveControlRecursive, and the row is made visible.
                    var btn = FormButtons.Last();
                    if (btn != null)
                    {
                        var formControl = btn.Parent;
                        formControl.Controls.Remove(btn);
                        tdControls.Controls.Add(btn);
                        Utility.RemoveControlRecursive(formControl);
                        tr.Visible = true;
                    }
                }

                tr.Controls.Add(tdControls);

                tableForm.Controls.Add(tr);
            }

            // required field text
            if (_hasRequiredFieldValidators && !oSettings.SuppressReqFldText)
            {
                tr = new HtmlGenericControl("div");
                tr.Attributes.Add("class", "C5LLC_row-fluid");
                tr.ID = "trC5SSuppressReqFldText" + FormInfo.CurrentPage.PageNum;

                tdControls = new HtmlGenericControl("div");
                tdControls.Attributes.Add("class", $"C5LLC_controls C5LLC_ReqFldText");
                tdControls.ID = "tdC5SSuppressReqFldText" + FormInfo.CurrentPage.PageNum;

                Label lblRequired = new Label();
                lblRequired.ID = "lblRequired" + FormInfo.CurrentPage.PageNum;
                lblRequired.CssClass = "Normal";
                lblRequired.Text = oSettings.RequiredFieldSymbol + Localization.GetString("Required.Text", _sharedResourceFile);

                tdControls.Controls.Add(lblRequired);

                tr.Controls.Add(tdControls);

                tableForm.Controls.Add(tr);
            }

            // The form div goes into the outer div, which is attached to phForm here. Validator
            // ClientIDs are read only after this, when their controls are in phForm's control
            // tree.
            trMain.Controls.Add(tableForm);
            phForm.Controls.Add(trMain);

            var ValidatorStore = new System.Web.UI.HtmlControls.HtmlInputHidden();
            ValidatorStore.ID = "ctl_ceb1ad59b2864732a1e4814ab87a5360";
            // The hidden validator store is added to phForm only for single-page forms, but it is
            // passed to GetFieldRuleScripts on every last page.
            if (Pages.Count() == 1)
            {
                var disabledValidators = new List<string>();
                foreach (var validator in _disabledValidators)
                {
                    disabledValidators.Add(validator.ClientID);
                }
                ValidatorStore.Value = disabledValidators.ToCsv();
                phForm.Controls.Add(ValidatorStore);
            }

            // Scripts are emitted once, from the last page, after the layout has been attached to
            // phForm.
            if (FormInfo.CurrentPage.PageNum == Pages.Count())
            {
                if (oForm.UseCaptcha)
                {
               
                    switch (oSettings.CaptchaType)
                    {
                        case CaptchaType.DefaultCaptcha:
                            GetCaptchaControlScript(phForm);
                            break;

                        case CaptchaType.GoogleReCaptcha:
                            GetReCaptchaControlScript(phForm);
                            break;
                    }
                }

                // Wizard scripts are needed only when the form has more than one page.
                if (Pages.Count() > 1)
                {
                    GetWizardScripts(phForm);
                }

                GetFieldRuleScripts(phForm, ValidatorStore);

                // Runs last, after the other script builders, with the collected page scripts, the
                // edit-mode flag and whether DotNetNuke AJAX is enabled.
                GeneratePageScripts(phForm, _pageScripts, isEditMode, DotNetNuke.Framework.AJAX.IsEnabled());
            }
        }
    }
}
