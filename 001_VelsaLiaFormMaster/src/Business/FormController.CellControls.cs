/*
 * Builds the server controls for one form field: an optional label, the input itself, its
 * validators, and the initial visibility set by field rules. The input is one of four kinds: a
 * file upload, an HTML editor, a hidden field, or a web control from GetFormControl.
 * AddCellControlsRwd does the work inside div panels. AddCellControls wraps it for table layouts
 * by moving the label into its own cell, and AddCaptchaRwd appends a captcha row. The builder
 * reads controller state (_formInfo, _formSettings, _sourceFields, _targetFields). It records what
 * it built in HasCalculation, HasValidators, _hasRequiredFieldValidators, _disabledValidators,
 * FormButtons and the field-rule script infos, so those collections must already exist when fields
 * are built.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Security;
using System.Net.Mail;
using System.IO;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Log.EventLog;
using DotNetNuke.Services.Mail;
using DotNetNuke.Services.FileSystem;
using System.Data.Common;
using DotNetNuke;
using DotNetNuke.ComponentModel;
using DotNetNuke.Entities.Host;
using Telerik.Web.UI;
using DotNetNuke.Entities.Controllers;
using DotNetNuke.Services.Authentication;
using DotNetNuke.Common.Lists;
using DotNetNuke.Entities.Tabs;
using System.Xml.Linq;
using System.Xml;
using System.Xml.Serialization;

namespace VelsaLia.FormMaster.Business
{
    public partial class FormController
    {
        /// <summary>
        /// Returns oOutsideDiv. It contains controlDiv, which holds the label (when there is one)
        /// and then ValidatorDiv with the input and its validators. Hidden fields are added
        /// straight to phForm instead, and the list box hint literal goes into oOutsideDiv itself.
        /// A null field yields just the empty wrappers.
        /// </summary>
        private Panel AddCellControlsRwd(FormControlInfo objFormControlInfo, Panel oOutsideDiv, HtmlGenericControl controlDiv, string row, string col, int moduleId, Control phForm)
        {
            FormControlInfo objFormControlInfoValidator = null;
            Label lbl = null;
            WebControl webControl = null;
            BaseValidator baseValidator = null;
            Literal literal = null;
            // ValidatorDiv wraps the input. ValidatorDivField is the span that collects the
            // validator messages unless those messages are suppressed.
            HtmlGenericControl ValidatorDiv = new HtmlGenericControl("div");
            HtmlGenericControl ValidatorDivField = new HtmlGenericControl("span");
            string className = null;
            string selfFormattedClass = string.Empty;
            string style = string.Empty;
            FormFieldRulesInfo sourceField = null;
            FieldRulesScriptInfo frisi = null;
            // This is switched off below when a field rule initially hides the field. Its
            // validators are then created disabled and recorded in _disabledValidators.
            bool enableValidator = true;
            string clientOnClickFunctionName = string.Empty;
            
            FormSettings objFormSettings = Utility.GetFormSettings(moduleId);

            if (objFormControlInfo != null)
            {
                List<FieldRulesScriptInfo> fieldRules = null;

                // These are the rule scripts that target this field. Further down, each one is
                // given this field's info, wrapper, label and validators.
                fieldRules = this.GetAllFieldRuleScriptInfoByTarget(objFormControlInfo.ID);

                // Gives the field's wrapper a predictable ID of the field ID followed by "div".
                oOutsideDiv.ID = objFormControlInfo.ID + "div";

                if (_formInfo.CurrentPage.LabelPosition == LabelPosition.Left)
                {
                    ValidatorDivField.Attributes.Add("class", "LANMEMEX_input-left");
                }

                ValidatorDiv.Attributes.Add("class", "PELNEREL_input");
                // When this field is the source of a rule, the input gets a handler that calls a
                // generated function. For example, TextBox field "txt1" gets "return
                // fntxt1(this,'TextBox',true); ". That handler is attached as onclick, onblur or
                // onchange depending on the control type.
                sourceField = _sourceFields.Where(sf => sf.SourceField == objFormControlInfo.ID).FirstOrDefault();
                if (sourceField != null)
                {
                    clientOnClickFunctionName = "return fn" + objFormControlInfo.ID + "(this,'";
                    clientOnClickFunctionName += objFormControlInfo.Type.ToString() + "',true); ";
                }

                // CssClass may hold "inputClass;wrapperClass". For example, "big; wide" gives
                // className "big" and selfFormattedClass "wide". Any other number of parts leaves
                // the whole trimmed string as className.
                string[] classes = objFormControlInfo.CssClass.Split(';');

                if (classes.Length == 2)
                {
                    className = classes[0].Trim();
                    selfFormattedClass = classes[1].Trim();
                }
                else
                {
                    className = objFormControlInfo.CssClass.Trim();
                }


                // Hidden fields and fields with HideLabel get no label element.
                if (!objFormControlInfo.HideLabel && objFormControlInfo.Type != ControlType.HiddenField)
                {
                    lbl = new Label();
                    lbl.ID = "lbl_" + objFormControlInfo.ID;
                    // AssociatedControlID makes the label render as a for-label that points at the
                    // input's ID.
                    lbl.AssociatedControlID = objFormControlInfo.ID;
                    lbl.Width = Unit.Pixel(_formSettings.LabelWidth);
                    
                    if (_formInfo.CurrentPage.LabelPosition == LabelPosition.Left)
                    {
                        lbl.CssClass = string.Format("{0} LANMEMEX_label-left", objFormControlInfo.LabelCssClass);
                    }
                    else
                    {
                        lbl.CssClass = string.Format("{0} LANMEMEX_control-label", objFormControlInfo.LabelCssClass);
                    }

                    // A check box shows its caption through chk.Text further down. Its label
                    // therefore stays empty and only gets the cb-label class, and the required
                    // symbol is added only for the other field types.
                    if (objFormControlInfo.Type != ControlType.CheckBox)
                    {
                        lbl.Text = objFormControlInfo.Label + ((objFormControlInfo.Required) ? objFormSettings.RequiredFieldSymbol : "");
                    }
                    else
                    {
                        lbl.CssClass += " PELNEREL_cb-label";
                    }

                    //label alignment
                    if (objFormControlInfo.LabelAlign != HorizontalAlign.NotSet)
                    {
                        lbl.CssClass += string.Format(" LANMEMEX_label-align-{0}", objFormControlInfo.LabelAlign.ToString().ToLower());
                    }
                    else
                    {
                        if (objFormSettings.LabelAlign != HorizontalAlign.NotSet)
                        {
                            lbl.CssClass += string.Format(" LANMEMEX_label-align-{0}", objFormSettings.LabelAlign.ToString().ToLower());
                        }
                    }
                    
                    if (!String.IsNullOrWhiteSpace(style))
                    {
                        lbl.Attributes.Add("style", style);
                    }

                    // This sets the wrapper class only when a label is built. controlDiv receives
                    // the same class further down in every case.
                    if (selfFormattedClass != string.Empty)
                    {
                        oOutsideDiv.Attributes.Add("class", selfFormattedClass);
                    }
                    controlDiv.Controls.Add(lbl);
                }

                if (objFormControlInfo.ShowOnOwnRow)
                {
                    // The float-clearing rule is appended to any style already present, so that
                    // earlier styles are kept.
                    if (oOutsideDiv.Attributes["style"] == null)
                    {
                        oOutsideDiv.Attributes.Add("style", "float:none;clear:both;");
                    }
                    else
                    {
                        oOutsideDiv.Attributes["style"] = oOutsideDiv.Attributes["style"] + "float:none;clear:both;";
                    }
                    // Removing the class drops ValidatorDiv's usual input layout class for fields
                    // on their own row.
                    ValidatorDiv.Attributes.Remove("class");
                }

                if (objFormControlInfo.Type == ControlType.FileUpload)
                {
                    string fileSizeFormatHTML = null;
                    string fileTypesHTML = "";

                    literal = new Literal();

                    if (!objFormControlInfo.HideMaxSize)
                    {
                        // These are localized templates with [MAXFILESIZE] and [FILETYPES]
                        // placeholders. An empty resource string falls back to the built-in
                        // markup.
                        fileSizeFormatHTML = DotNetNuke.Services.Localization.Localization.GetString("FileSizeFormat.Text", _sharedResourceFile);

                        if (fileSizeFormatHTML == string.Empty)
                        {
                            fileSizeFormatHTML = "<br /><span class=\"Normal\"><strong>File Size:</strong> [MAXFILESIZE]KB Maximum<br /></span>";
                        }
                        fileSizeFormatHTML = fileSizeFormatHTML.Replace("[MAXFILESIZE]", objFormControlInfo.MaxFileSize.ToString());
                    }

                    if (!objFormControlInfo.HideFileExtensions)
                    {
                        fileTypesHTML = DotNetNuke.Services.Localization.Localization.GetString("FileTypeFormat.Text", _sharedResourceFile);

                        if (fileTypesHTML == string.Empty)
                        {
                            fileTypesHTML = "<br /><span class=\"Normal\"><strong>File Types:</strong> [FILETYPES]</span>";
                        }
                        // For example, FileTypes "pdf,doc" becomes ".pdf .doc" in the hint.
                        fileTypesHTML = fileTypesHTML.Replace("[FILETYPES]", "." + objFormControlInfo.FileTypes.Replace(",", " ."));
                    }

                    literal.Text = fileSizeFormatHTML + fileTypesHTML;

                    HtmlInputFile htmlInputFile = null;

                    htmlInputFile = new HtmlInputFile();
                    htmlInputFile.ID = objFormControlInfo.ID;
                    htmlInputFile.Disabled = !objFormControlInfo.Enabled;

                    //Disallow anon file uploads
                    if (!HttpContext.Current.User.Identity.IsAuthenticated)
                    {
                        if (!objFormSettings.AllowAnonUploads)
                        {
                            htmlInputFile.Disabled = true;
                        }
                    }
                    //Proceed with Formatting

                    int width;
                    int size = htmlInputFile.Size;
                    // A percentage width is used as written and a plain number becomes pixels. Any
                    // other text leaves the input with no width style.
                    if (objFormControlInfo.Width.EndsWith("%"))
                    {
                        htmlInputFile.Attributes.Add("style", string.Format("width:{0};", objFormControlInfo.Width));
                    }
                    else if (Int32.TryParse(objFormControlInfo.Width, out width))
                    {
                        htmlInputFile.Attributes.Add("style", string.Format("width:{0}px;", width));
                    }

                    htmlInputFile.Attributes.Add("tabindex", objFormControlInfo.TabIndex);
                    htmlInputFile.Attributes.Add("class",className);
                    ValidatorDiv.Controls.Add(htmlInputFile);

                    //Validator to restrict filetypes
                    RegularExpressionValidator rev = new RegularExpressionValidator();
                    rev.ID = "revType_" + htmlInputFile.ID;
                    rev.CssClass = "NormalRed";
                    rev.ForeColor = Color.Empty;
                    rev.ControlToValidate = htmlInputFile.ID;
                    rev.ErrorMessage = "<br />" + DotNetNuke.Services.Localization.Localization.GetString("FileFormat.ErrorMessage", _sharedResourceFile);
                    rev.Display = ValidatorDisplay.Dynamic;
                    rev.EnableClientScript = true;

                    //Generate Regex Expression from Filetypes                    
                    string validExpressions = string.Empty;
                    // Each type adds a lowercase and an uppercase alternative, joined by "|". For
                    // example, "pdf,doc" gives ".+\.pdf$|.+\.PDF$|.+\.doc$|.+\.DOC$".
                    string[] fileTypes = objFormControlInfo.FileTypes.Split(',');
                    for (int i = 0; i <= (fileTypes.Length - 1); i++)
                    {
                        validExpressions += ".+\\." + fileTypes[i].ToLower() + "$|";
                        validExpressions += ".+\\." + fileTypes[i].ToUpper() + "$";

                        if (i < fileTypes.Length - 1)
                        {
                            validExpressions += "|";
                        }
                    }
                    rev.ValidationExpression = validExpressions;
                    // Sharing the form's validation group ties this check to the form's submit
                    // buttons.
                    rev.ValidationGroup = this.FormInfo.ValidationGroup;

                    // The hint is added only when at least one of the size and type texts was
                    // produced.
                    if (!string.IsNullOrWhiteSpace(literal.Text))
                    {
                        ValidatorDiv.Controls.Add(literal);
                    }

                    ValidatorDiv.Controls.Add(rev);
                    //End of File Upload code
                }
                // if html editor
                else if (objFormControlInfo.Type == ControlType.HTMLEditor)
                {
                    // The editor is produced by parsing user-control markup that registers the
                    // site's TextEditor control. Page.ParseControl needs phForm to already belong
                    // to a page.
                    string editorMarkup = "<%@ Control LinePragmas=\"false\" %><%@ Register TagPrefix=\"dnn\" TagName=\"TextEditor\" Src=\"~/controls/TextEditor.ascx\"%>";
                    editorMarkup += Environment.NewLine;
                    editorMarkup += string.Format("<dnn:texteditor id=\"{0}\" width=\"{1}\" height=\"{2}\" runat=\"server\" />", objFormControlInfo.ID, objFormControlInfo.Width, objFormControlInfo.Height);
                    Control result = phForm.Page.ParseControl(editorMarkup);
                    ValidatorDiv.Controls.Add(result);
                }
                else if (objFormControlInfo.Type == ControlType.HiddenField)
                {
                    HtmlInputHidden htmlInputHidden = new HtmlInputHidden();

                    //lets id hidden datarecordId
                    if (objFormControlInfo.FieldName.ToLower() == "datarecordid")
                    {
                        htmlInputHidden.ID = objFormControlInfo.FieldName.ToLower();
                    }
                    else
                    {
                        htmlInputHidden.ID = objFormControlInfo.ID;
                    }
                    htmlInputHidden.Attributes.Add("class", objFormControlInfo.CssClass);
                    // data-id carries CalcId for client formulas. A non-empty Formula adds
                    // data-formula and sets HasCalculation, so the page knows calculation script
                    // is needed.
                    htmlInputHidden.Attributes.Add("data-id", objFormControlInfo.CalcId);
                    htmlInputHidden.Value = GetAutoFillValue(objFormControlInfo);

                    if (!string.IsNullOrWhiteSpace(objFormControlInfo.Formula))
                    {
                        htmlInputHidden.Attributes.Add("data-formula", objFormControlInfo.Formula);
                        this.HasCalculation = true;
                    }

                    // This goes into phForm rather than the wrapper, so the returned panel holds
                    // no input for a hidden field.
                    phForm.Controls.Add(htmlInputHidden);
                }
                else
                {
                    //Create the Control
                    webControl = (WebControl)GetFormControl(objFormControlInfo, false);
                    //Assign Control Attributes
                    webControl.Enabled = objFormControlInfo.Enabled;
                    webControl.CssClass = className;

                    // Width is cleared first and then taken from the field. Here, Double.Parse and
                    // Int32.Parse throw on text that is neither a number nor a number followed by
                    // %.
                    webControl.Width = Unit.Empty;
                    if (!String.IsNullOrWhiteSpace(objFormControlInfo.Width))
                    {
                        if (objFormControlInfo.Width.EndsWith("%"))
                        {
                            webControl.Width = Unit.Percentage(Double.Parse(objFormControlInfo.Width.Replace("%", "")));
                        }
                        else
                        {
                            webControl.Width = Unit.Pixel(Int32.Parse(objFormControlInfo.Width));
                        }
                    }

                    // A non-empty Height must be a whole pixel number, or Int32.Parse throws.
                    if (objFormControlInfo.Height != string.Empty)
                    {
                        webControl.Height = Unit.Pixel(Int32.Parse(objFormControlInfo.Height));
                    }

                    switch (objFormControlInfo.Type)
                    {

                        case ControlType.Label:
                            // A label with no width set fills its container.
                            if (webControl.Width.IsEmpty)
                            {
                                webControl.Width = Unit.Percentage(100);
                            }
                            break;
                        case ControlType.CheckBox:
                            C5CheckBox chk = (C5CheckBox)webControl;
                            chk.LabelCssClass = objFormControlInfo.LabelCssClass;
                            // The wrapper gets the check box cell class. LabelCssClass reaches the
                            // check box's own label through the C5 adapter.
                            oOutsideDiv.Attributes.Add("class", "LANMEMEX_chkbx-cell");
                            chk.Checked = objFormControlInfo.Checked;
                            // Int16.Parse throws unless TabIndex is a whole number in short range.
                            chk.TabIndex = Int16.Parse(objFormControlInfo.TabIndex);
                            chk.Attributes.Add("style", "display:inline-block");
                            chk.CssClass = className;
                            
                            if (!objFormControlInfo.HideLabel)
                            {
                                chk.Text = objFormControlInfo.Label;
                                chk.CssClass = chk.CssClass + " " + objFormControlInfo.LabelCssClass;
                            }

                            if (!String.IsNullOrEmpty(clientOnClickFunctionName))
                            {
                                chk.Attributes.Add("onclick", clientOnClickFunctionName);
                            }

                            //Bind Autofill
                            string autofill = string.Empty;
                            var isChecked = false;
                            autofill = this.GetAutoFillValue(objFormControlInfo);
                            // An auto-fill value of "true" or "false" can only switch the box on,
                            // and only when Checked is false. Any other value becomes the input's
                            // value attribute through the adapter, with empty text replaced by
                            // "PELNEREL". For example, "yes" renders value="yes" and keeps the
                            // configured Checked state.
                            if (!bool.TryParse(autofill, out isChecked))
                            {
                                if (String.IsNullOrWhiteSpace(autofill))
                                    autofill = "PELNEREL";
                                chk.Value = autofill;
                            }
                            else
                            {
                                if (!chk.Checked)
                                {
                                    chk.Checked = isChecked;
                                }
                            }

                            //End Autofill
                            chk.Attributes.Add("data-id", objFormControlInfo.CalcId);

                            webControl = chk;
                            break;

                        case ControlType.CheckBoxList:
                            C5CheckBoxList cbl = (C5CheckBoxList)webControl;
                            cbl.LabelCssClass = objFormControlInfo.LabelCssClass;
                            cbl.TabIndex = Int16.Parse(objFormControlInfo.TabIndex);
                            cbl.RepeatColumns = Int32.Parse(objFormControlInfo.RepeatColumns);
                            cbl.RepeatDirection = objFormControlInfo.RepeatDirection;
                            cbl.CellPadding = 0;
                            cbl.CellSpacing = 0;
                            cbl.BorderStyle = BorderStyle.None;
                            cbl.RepeatLayout = RepeatLayout.Flow;
                            
                            //Check autofill type
                            if (objFormControlInfo.FillListItemText != string.Empty)
                            {
                                FillControlFromQuery(cbl, objFormControlInfo);
                            }

                            if (objFormControlInfo.AutoFillType != AutoFillType.None)
                            {
                                string autoFillValue = GetAutoFillValue(objFormControlInfo);

                                // Auto-fill for a check box list is comma-separated. Each part
                                // selects the item with that text or value, and parts with no
                                // match are skipped. For example, "A,C" against items A, B and C
                                // selects A and C.
                                var valueArray = autoFillValue.FromCSV(',');
                                foreach (string val in valueArray)
                                {
                                    ListItem item = null;
                                    if (objFormControlInfo.ListItemToSave == ListItemToSave.Text)
                                    {
                                        item = cbl.Items.FindByText(val);
                                    }
                                    else
                                    {
                                        item = cbl.Items.FindByValue(val);
                                    }

                                    if (item != null)
                                    {
                                        item.Selected = true;
                                    }
                                }
                            }

                            if (!String.IsNullOrEmpty(clientOnClickFunctionName))
                            {
                                cbl.Attributes.Add("onclick", clientOnClickFunctionName);
                            }
                            webControl.Attributes.Add("data-id", objFormControlInfo.CalcId);
                            break;

                        case ControlType.RadioButtonList:
                            C5RadioButtonList rbl = (C5RadioButtonList)webControl;
                            rbl.LabelCssClass = objFormControlInfo.LabelCssClass;
                            rbl.TabIndex = Int16.Parse(objFormControlInfo.TabIndex);
                            rbl.RepeatColumns = Int32.Parse(objFormControlInfo.RepeatColumns);
                            rbl.RepeatDirection = objFormControlInfo.RepeatDirection;
                            rbl.CellPadding = 0;
                            rbl.CellSpacing = 0;
                            rbl.BorderStyle = BorderStyle.None;
                            rbl.RepeatLayout = RepeatLayout.Flow;
                            
                            //Check autofill type
                            if (objFormControlInfo.FillListItemText != string.Empty)
                            {
                                FillControlFromQuery(rbl, objFormControlInfo);
                            }

                            if (objFormControlInfo.AutoFillType != AutoFillType.None)
                            {
                                string autoFillValue = GetAutoFillValue(objFormControlInfo);
                                // A value with no matching item gives an index of -1, which leaves
                                // the list with no selection.
                                rbl.SelectedIndex = rbl.Items.IndexOf(objFormControlInfo.ListItemToSave == ListItemToSave.Text ? rbl.Items.FindByText(autoFillValue) : rbl.Items.FindByValue(autoFillValue));
                            }

                            if (!String.IsNullOrEmpty(clientOnClickFunctionName))
                            {
                                rbl.Attributes.Add("onclick", clientOnClickFunctionName);
                            }
                            webControl.Attributes.Add("data-id", objFormControlInfo.CalcId);

                            break;

                        case ControlType.TextBox:
                            
                            //web calendar
                            if (objFormControlInfo.UseCalendar)
                            {
                                // The text box from GetFormControl is replaced by a C5DatePicker
                                // with the same ID. Settings made on the text box above are not
                                // carried over, apart from CssClass, which is set again here.
                                var datepicker = new C5DatePicker();

                                datepicker.ID = objFormControlInfo.ID;
                                // Dates can be picked back to 80 years before the moment the page
                                // is built.
                                datepicker.MinDate = DateTime.Now.AddYears(-80);

                                //set selected if a preload value is set
                                DateTime preSelectedDate;
                                var preloadSelectedDate = GetAutoFillValue(objFormControlInfo);

                                // A pre-fill value that does not parse as a date leaves the picker
                                // with no selected date.
                                if (DateTime.TryParse(preloadSelectedDate, out preSelectedDate))
                                {
                                    datepicker.SelectedDate = preSelectedDate;
                                }

                                datepicker.CssClass = className;
                                int iWidth;

                                if (!(String.IsNullOrWhiteSpace(objFormControlInfo.Width)))
                                {
                                    // On this path a width or height that is not a whole number is
                                    // ignored rather than causing an exception.
                                    if (Int32.TryParse(objFormControlInfo.Width, out iWidth))
                                    {
                                        datepicker.Width = Unit.Pixel(iWidth);
                                    }

                                }
                                int iHeight;
                                if (!String.IsNullOrWhiteSpace(objFormControlInfo.Height))
                                {
                                    if (Int32.TryParse(objFormControlInfo.Height, out iHeight))
                                    {
                                        datepicker.Height = Unit.Pixel(iHeight);
                                    }

                                }
                                
                                datepicker.Attributes.Add("type", "date");

                                if (!String.IsNullOrWhiteSpace(objFormControlInfo.Placeholder))
                                {
                                    datepicker.Attributes.Add("placeholder", objFormControlInfo.Placeholder);
                                }
                                webControl = datepicker;
                            }
                            else
                            {
                                //default behavior
                                ((TextBox)webControl).Text = GetAutoFillValue(objFormControlInfo);
                                if (objFormControlInfo.Columns != string.Empty)
                                {
                                    ((TextBox)webControl).Columns = Int32.Parse(objFormControlInfo.Columns);
                                }

                                // Hard wrap and Rows apply only to multi-line text boxes.
                                if (objFormControlInfo.TextMode == TextBoxMode.MultiLine)
                                {
                                    ((TextBox)webControl).Wrap = objFormControlInfo.WrapHard;

                                    if (objFormControlInfo.Rows != string.Empty)
                                    {
                                        ((TextBox)webControl).Rows = Int32.Parse(objFormControlInfo.Rows);
                                    }
                                }

                                if (!string.IsNullOrWhiteSpace(objFormControlInfo.Placeholder))
                                {
                                    webControl.Attributes.Add("placeholder", objFormControlInfo.Placeholder);
                                }

                                webControl.Attributes.Add("data-id", objFormControlInfo.CalcId);
                            }

                            // Both the text box and the date picker get the tab index. Text inputs
                            // report rule changes on blur rather than on click.
                            webControl.TabIndex = Int16.Parse(objFormControlInfo.TabIndex);

                            if (!String.IsNullOrEmpty(clientOnClickFunctionName))
                            {
                                webControl.Attributes.Add("onblur", clientOnClickFunctionName);
                            }

                            

                            if (!string.IsNullOrWhiteSpace(objFormControlInfo.Formula))
                            {
                                webControl.Attributes.Add("data-formula", objFormControlInfo.Formula);
                                this.HasCalculation = true;
                            }
                            break;

                        case ControlType.ListBox:
                            webControl.TabIndex = Int16.Parse(objFormControlInfo.TabIndex);

                            ListBox lb = (ListBox)webControl;
                            lb.SelectionMode = objFormControlInfo.SelectionMode;

                            if (objFormControlInfo.FillListItemText != string.Empty)
                            {
                                FillControlFromQuery(lb, objFormControlInfo);
                            }

                            if (objFormControlInfo.AutoFillType != AutoFillType.None)
                            {
                                string autoFillValue = GetAutoFillValue(objFormControlInfo);
                                // Only one item is preselected: the one whose text or value equals
                                // the whole auto-fill value, even when SelectionMode allows more.
                                lb.SelectedIndex = lb.Items.IndexOf(objFormControlInfo.ListItemToSave == ListItemToSave.Text ? lb.Items.FindByText(autoFillValue) : lb.Items.FindByValue(autoFillValue));
                            }

                            // The multi-select hint is added to oOutsideDiv after the input
                            // further down. Within this branch it is the only case that sets
                            // literal.
                            literal = new Literal();
                            literal.Text = DotNetNuke.Services.Localization.Localization.GetString("MultiSelect.Text", Utility.GetSharedResourceFile()); 
                            
                            if (!String.IsNullOrEmpty(clientOnClickFunctionName))
                            {
                                lb.Attributes.Add("onchange", clientOnClickFunctionName);
                            }
                            webControl.Attributes.Add("data-id", objFormControlInfo.CalcId);
                            break;

                        case ControlType.DropDownList:
                            webControl.TabIndex = Int16.Parse(objFormControlInfo.TabIndex);
                            DropDownList ddl = (DropDownList)webControl;
                            
                            if (objFormControlInfo.FillListItemText != string.Empty)
                            {
                                //fill Controller
                                FillControlFromQuery(ddl, objFormControlInfo);
                            }

                            if (objFormControlInfo.AutoFillType != AutoFillType.None)
                            {
                                //select item by database text or values
                                string autoFillValue = GetAutoFillValue(objFormControlInfo);

                                if (objFormControlInfo.ListItemToSave == ListItemToSave.Text)
                                {
                                    ddl.SelectedIndex = ddl.Items.IndexOf(ddl.Items.FindByText(autoFillValue));
                                }
                                else
                                {
                                    ddl.SelectedIndex = ddl.Items.IndexOf(ddl.Items.FindByValue(autoFillValue));
                                }
                            }

                            if (!String.IsNullOrEmpty(clientOnClickFunctionName))
                            {
                                ddl.Attributes.Add("onchange", clientOnClickFunctionName);
                            }
                            webControl.Attributes.Add("data-id", objFormControlInfo.CalcId);
                            break;

                        case ControlType.SubmitButton:
                            webControl.TabIndex = Int16.Parse(objFormControlInfo.TabIndex);

                            // Each cast matches the ButtonType, so GetFormControl must have built
                            // the matching button class. Every button type joins the form's
                            // validation group and is recorded in FormButtons.
                            switch (objFormControlInfo.ButtonType)
                            {

                                case ButtonType.Button:
                                    Button btn = (Button)webControl;
                                    btn.Text = objFormControlInfo.Label;
                                    btn.ValidationGroup = this.FormInfo.ValidationGroup;
                                    break;

                                case ButtonType.LinkButton:
                                    LinkButton lbtn = (LinkButton)webControl;
                                    lbtn.Text = objFormControlInfo.Label;
                                    lbtn.ValidationGroup = this.FormInfo.ValidationGroup;
                                    break;

                                case ButtonType.ImageButton:

                                    var portalSettings = PortalController.GetCurrentPortalSettings();

                                    int iImage;
                                    // ButtonImage holds a file id, and text that does not parse
                                    // gives 0. The image URL is set only when the file manager
                                    // finds the file, and is built from the portal home directory,
                                    // the folder and the file name.
                                    Int32.TryParse(objFormControlInfo.ButtonImage, out iImage);

                                    ImageButton imgButton = (ImageButton)webControl;
                                    var file = FileManager.Instance.GetFile(iImage);
                                    if (file != null)
                                        imgButton.ImageUrl = portalSettings.HomeDirectory + file.Folder + file.FileName;

                                    imgButton.AlternateText = objFormControlInfo.Label;
                                    imgButton.ValidationGroup = this.FormInfo.ValidationGroup;
                                    break;
                            }
                            this.FormButtons.Add(webControl);
                            break;

                    }

                    ValidatorDiv.Controls.Add(webControl);

                    if (literal != null)
                    {
                        oOutsideDiv.Controls.Add(literal);
                    }

                }

                // A rule target registers its info, wrapper and label with every rule script aimed
                // at it. These dictionaries are keyed by field ID, so registering the same field
                // twice in one script throws.
                if (_targetFields.Contains(objFormControlInfo.ID))
                {
                    foreach (FieldRulesScriptInfo fr in fieldRules)
                    {
                        frisi = fr;
                        if (frisi != null)
                        {
                            frisi.TargetControlInfos.Add(objFormControlInfo.ID, objFormControlInfo);
                            frisi.TargetControls.Add(objFormControlInfo.ID, oOutsideDiv);

                            if (lbl != null)
                            {
                                frisi.TargetLabels.Add(lbl);
                            }
                        }
                    }
                    // Initial visibility comes from the source field's configured or auto-filled
                    // state, not from posted data. A CheckBox gives "Checked" when its Checked
                    // setting is on. The lists read auto-fill or the default selection from a
                    // newly built control. ListBox and CheckBoxList join the selected values with
                    // a trailing comma, for example "a,b,".
                    FormFieldRulesInfo sf = GetSourceFieldByTarget(objFormControlInfo.ID);
                    if (sf != null)
                    {
                        string sourceValue = string.Empty;

                        FormControlInfo objFormControlInfo2 = GetFormControlInfo(sf.SourceField);
                        if (objFormControlInfo2 != null)
                        {
                            switch (objFormControlInfo2.Type)
                            {
                                case ControlType.CheckBox:
                                    if (objFormControlInfo2.Checked)
                                    {
                                        sourceValue = "Checked";
                                    }
                                    break;
                                case ControlType.RadioButtonList:
                                    RadioButtonList rbl = (RadioButtonList)GetFormControl(objFormControlInfo2, false);
                                    sourceValue = GetAutoFillValue(objFormControlInfo2);
                                    if (string.IsNullOrEmpty(sourceValue))
                                    {
                                        sourceValue = rbl.SelectedValue;
                                    }

                                    break;
                                case ControlType.DropDownList:
                                    DropDownList ddl = (DropDownList)GetFormControl(objFormControlInfo2, false);
                                    sourceValue = GetAutoFillValue(objFormControlInfo2);
                                    if (string.IsNullOrEmpty(sourceValue))
                                    {
                                        sourceValue = ddl.SelectedValue;
                                    }
                                    break;
                                case ControlType.ListBox:
                                    ListBox lb = (ListBox)GetFormControl(objFormControlInfo2, false);
                                    foreach (var item in lb.Items)
                                    {
                                        ListItem lit = (ListItem)item;
                                        if (lit.Selected)
                                        {
                                            sourceValue += lit.Value + ",";
                                        }
                                    }
                                    break;
                                case ControlType.CheckBoxList:
                                    sourceValue = string.Empty;
                                    CheckBoxList cbl = (CheckBoxList)GetFormControl(objFormControlInfo2, false);
                                    foreach (var item in cbl.Items)
                                    {
                                        ListItem lit = (ListItem)item;
                                        if (lit.Selected)
                                        {
                                            sourceValue += lit.Value + ",";
                                        }
                                    }
                                    break;
                                default:
                                    sourceValue = GetAutoFillValue(objFormControlInfo2);
                                    break;
                            }
                        }

                        string style2 = string.Empty;
                        // A ContainsValue of "*.*" shows the field whenever the source value is
                        // non-empty. Any other ContainsValue hides the field unless it appears as
                        // a substring of the source value. For example, source "red,blue," with
                        // ContainsValue "blue" stays visible.
                        if (sf.ContainsValue == "*.*")
                        {
                            if (!String.IsNullOrEmpty(sourceValue))
                            {
                                style2 = "display:block;";
                                enableValidator = true;
                            }
                            else
                            {
                                style2 = "display:none;";
                                enableValidator = false;
                            }

                            // The display rule is appended after any float rule already on the
                            // wrapper, so the later display setting takes effect.
                            if (oOutsideDiv.Attributes["style"] == null)
                                oOutsideDiv.Attributes.Add("style", style2);
                            else
                                oOutsideDiv.Attributes["style"] = oOutsideDiv.Attributes["style"] + style2;
                            if (lbl != null)
                            {
                                lbl.Attributes.Add("style", style2);
                            }

                        }
                        else if (!sourceValue.Contains(sf.ContainsValue))
                        {
                            // When the source value does not contain ContainsValue, the field and
                            // its label start hidden and its validators start disabled.
                            if (oOutsideDiv.Attributes["style"] == null)
                                oOutsideDiv.Attributes.Add("style", "display:none;");
                            else
                                oOutsideDiv.Attributes["style"] = oOutsideDiv.Attributes["style"] + "display:none;";
                            if (lbl != null)
                            {
                                lbl.Attributes.Add("style", "display:none;");
                            }

                            enableValidator = false;
                        }
                    }
                }

                // The second CssClass part is always put on controlDiv, whether or not a label was
                // built.
                if (selfFormattedClass != string.Empty)
                {
                    controlDiv.Attributes.Add("class", selfFormattedClass);
                }

                if (objFormControlInfo.Validators.Count > 0)
                {
                    this.HasValidators = true;

                    foreach (FormControlInfo fci in objFormControlInfo.Validators)
                    {
                        objFormControlInfoValidator = fci;

                        //Create Validator
                        baseValidator = GetFormControl(objFormControlInfoValidator, false) as BaseValidator;

                        // Each validator is marked with data-c5val="0". It also takes the form's
                        // client-script setting and validation group, and it is disabled when a
                        // rule hides the field.
                        baseValidator.Attributes.Add("data-c5val", "0");
                        baseValidator.EnableClientScript = objFormSettings.EnableClientScript;
                        baseValidator.ValidationGroup = this.FormInfo.ValidationGroup;
                        baseValidator.Enabled = enableValidator;
                        baseValidator.SetFocusOnError = objFormControlInfoValidator.SetFocusOnError;

                        ValidatorDivField.Attributes.Add("class", "LANMEMEX_val-left");

                        // Validators disabled here are listed once each in _disabledValidators.
                        if (!baseValidator.Enabled)
                        {
                            if (!_disabledValidators.Contains(baseValidator))
                            {
                                _disabledValidators.Add(baseValidator);
                            }
                        }

                        // When messages are suppressed, the validator sits in ValidatorDiv next to
                        // the input. Otherwise it goes into ValidatorDivField, which is placed
                        // before the input when UseFormErrorFormatting is on and after it
                        // otherwise.
                        if (objFormSettings.SupressFieldValidationMessages)
                        {
                            ValidatorDiv.Controls.Add(baseValidator);
                        }
                        else
                        {
                            ValidatorDivField.Controls.Add(baseValidator);

                            if (objFormSettings.UseFormErrorFormatting)
                            {
                                ValidatorDiv.Controls.AddAt(0, ValidatorDivField);
                            }
                            else
                            {
                                ValidatorDiv.Controls.Add(ValidatorDivField);
                            }
                        }


                        // This records that the form has at least one required-field validator.
                        if (objFormControlInfoValidator.Type == ControlType.RequiredFieldValidator)
                            this._hasRequiredFieldValidators = true;

                        foreach (FieldRulesScriptInfo fr in fieldRules)
                        {
                            frisi = fr;
                            // Each validator is also registered with every rule script that
                            // targets this field.
                            frisi.TargetValidators.Add(baseValidator);
                        }
                        

                    }
                }
            }

            // This runs even when the field is null, so the caller always gets the wrappers back.
            // The label, when built, stays ahead of ValidatorDiv.
            controlDiv.Controls.Add(ValidatorDiv);
            oOutsideDiv.Controls.Add(controlDiv);

            return oOutsideDiv;
        }

        /// <summary>
        /// The table-cell twin of AddCellControlsRwd: builds the field the same way, puts it into the control
        /// cell and, when the label has a cell of its own, moves the label there.
        /// </summary>
        private void AddCellControls(FormControlInfo objFormControlInfo, TableCell labelCell, TableCell controlCell, string row, string col, int moduleId, Control phForm)
        {
            HtmlGenericControl controlDiv = new HtmlGenericControl("div");
            Panel cellPanel = AddCellControlsRwd(objFormControlInfo, new Panel(), controlDiv, row, col, moduleId, phForm);
            // The label is the first Label directly inside controlDiv, which is where
            // AddCellControlsRwd places it. Without a labelCell it stays next to the input.
            Label lbl = controlDiv.Controls.OfType<Label>().FirstOrDefault();
            if (labelCell != null && lbl != null)
            {
                controlDiv.Controls.Remove(lbl);
                labelCell.Controls.Add(lbl);
            }
            controlCell.Controls.Add(cellPanel);
        }

        /// <summary>
        /// Adds a row with one centered cell that holds a captcha, with IDs that include the module
        /// ID.
        /// </summary>
        private void AddCaptchaRwd(FormInfo oFormInfo, Table oTable)
        {
            TableRow tr = new TableRow();
            tr.ID = "trCaptchaRow_" + oFormInfo.ModuleID.ToString();
            tr.Visible = true;

            TableCell tc = new TableCell();
            tc.ID = "tdCapthcaCell_" + oFormInfo.ModuleID.ToString();
            // With labels on the left, each field column uses two table columns, so the span
            // doubles. For example, 3 columns give a span of 6.
            tc.ColumnSpan = oFormInfo.CurrentPage.LabelPosition == LabelPosition.Left ? oFormInfo.TableColumns * 2 : oFormInfo.TableColumns;
            tc.HorizontalAlign = HorizontalAlign.Center;
            tc.Attributes.Add("style", "padding:5px;");

            DotNetNuke.UI.WebControls.CaptchaControl captcha = new DotNetNuke.UI.WebControls.CaptchaControl();
            captcha.ID = "cpt_FormMaster_" + oFormInfo.ModuleID.ToString();
            // The tab index is one more than GetControlCount's result for the form.
            captcha.TabIndex = (short)(GetControlCount(oFormInfo) + 1);
            captcha.CaptchaWidth = Unit.Pixel(130);
            // An empty CaptchaCharacters setting falls back to the localized character set.
            captcha.CaptchaChars = oFormInfo.CaptchaCharacters == string.Empty ? DotNetNuke.Services.Localization.Localization.GetString("CaptchaCharaters", SharedResourceFile) : oFormInfo.CaptchaCharacters;
            captcha.CaptchaHeight = Unit.Pixel(40);
            captcha.Text = DotNetNuke.Services.Localization.Localization.GetString("CaptchaText", SharedResourceFile);
            captcha.CssClass = "Normal";
            captcha.ErrorStyle.CssClass = "NormalRed";
            captcha.ErrorMessage = DotNetNuke.Services.Localization.Localization.GetString("CaptchaErrorMsg", Utility.GetSharedResourceFile()); 
            tc.Controls.Add(captcha);

            tr.Cells.Add(tc);
            oTable.Rows.Add(tr);
        }
    }
}
