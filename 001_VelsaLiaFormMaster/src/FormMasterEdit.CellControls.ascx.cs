/*
 * Builds the form designer's view of one table cell: the field's label, a preview of its
 * configured control, its validator messages and the command links and dropdowns that change the
 * layout. AddCellControls reads a FormControlInfo and picks how to render it by its Type. It fills
 * lists and auto-fill values through objFormCtl and reports list errors as module messages on
 * _loaderCtl rather than throwing. It then always ends by calling AddCmdButtons, whose span
 * dropdowns use GetMaxRowSpanValue to walk the tAry grid. Along the way it sets the page-level
 * flags _hasSubmitButton and _hasRequiredFieldValidators.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.Common.Utilities;

using Telerik.Web.UI;

using VelsaLia.FormMaster.Business;
using DotNetNuke.Services.FileSystem;

namespace VelsaLia.FormMaster
{
    public partial class FormMasterEdit : PortalModuleBase
    {
        /// <summary>
        /// Renders one grid position; objFormControlInfo is null for an empty cell, in which case
        /// only the add link is produced. labelCell may be null, in which case the label is stacked
        /// above the control inside controlCell. row and col arrive as strings and are parsed to
        /// integers only for the command buttons at the end. Parse calls on Width, Height, Columns,
        /// Rows, TabIndex and RepeatColumns sit outside any try block, so a non-numeric value there
        /// throws out of this method.
        /// </summary>
        private void AddCellControls(FormControlInfo objFormControlInfo, TableCell labelCell, TableCell controlCell, string row, string col)
        {
            // Reused for each validator definition in the loop near the end.
            FormControlInfo objFormControlInfoChild = null;
            Label lbl = null;
            WebControl objControl = null;
            BaseValidator objValidator = null;
            // Shared slot for extra text that follows the control: the hidden-field notice, the
            // file-size/type hint, or the multi-select hint for list boxes.
            Literal litHidden = null;

            string cellCssClass = null;
            string cellStyle = string.Empty;

            if (objFormControlInfo != null)
            {
                // CssClass may carry two values separated by ';': the part before it is the
                // control's class and the part after it becomes the class attribute of the label
                // and control cells. For example "tb;wide" gives cellCssClass "tb" and cellStyle
                // "wide". Any other part count, such as "a;b;c" or no ';' at all, uses the whole
                // trimmed string as the control class and leaves cellStyle empty.
                string[] cssParts = objFormControlInfo.CssClass.Split(new char[] { ';' });
                if (cssParts.Length == 2)
                {
                    cellCssClass = cssParts[0].Trim();
                    cellStyle = cssParts[1].Trim();
                }
                else
                {
                    cellCssClass = objFormControlInfo.CssClass.Trim();
                }

                // Check boxes are excluded here because their label is written as the check box's
                // own Text further down.
                if (!objFormControlInfo.HideLabel)
                {
                    if (objFormControlInfo.Type != ControlType.CheckBox)
                    {
                        lbl = new Label();
                        lbl.ID = "lbl_" + objFormControlInfo.ID;
                        lbl.CssClass = objFormControlInfo.LabelCssClass;
                        if (labelCell == null)
                        {
                            // With no separate label cell, a trailing line break puts the control
                            // on the next line of the same cell. When Required is true, the form's
                            // required-field symbol is appended, e.g. "Name" plus "*" gives
                            // "Name*".
                            lbl.Text = objFormControlInfo.Label + (objFormControlInfo.Required ? objFormSettings.RequiredFieldSymbol : "") + "<br />";
                            controlCell.Controls.Add(lbl);
                        }
                        else
                        {
                            lbl.Text = objFormControlInfo.Label + (objFormControlInfo.Required ? objFormSettings.RequiredFieldSymbol : "");
                            if (cellStyle != string.Empty)
                            {
                                labelCell.Attributes.Add("class", cellStyle);
                            }
                            labelCell.Controls.Add(lbl);
                        }
                        // display:block is added so that text-align takes effect on the label's
                        // span. Any alignment other than Left, Center or Right adds no inline
                        // style.
                        switch (objFormControlInfo.LabelAlign)
                        {
                            case HorizontalAlign.Left:
                                lbl.Attributes.Add("style", "text-align:left;display:block");
                                break;
                            case HorizontalAlign.Center:
                                lbl.Attributes.Add("style", "text-align:center;display:block");
                                break;
                            case HorizontalAlign.Right:
                                lbl.Attributes.Add("style", "text-align:right;display:block");
                                break;
                        }
                    }
                }

                // Hidden fields have nothing visible to preview, so the designer shows a localized
                // notice in the cell instead. The hidden input itself is created in the
                // HiddenField branch below.
                if (objFormControlInfo.Type == ControlType.HiddenField)
                {
                    litHidden = new Literal();
                    litHidden.Text = "<div style=\"font-size:10px;padding:5px;width:150px;\" class=\"Normal\">";
                    litHidden.Text += Localization.GetString("HiddenFieldMessage", LocalResourceFile);
                    litHidden.Text += "</div>";
                    controlCell.Controls.Add(litHidden);
                }

                // File uploads get a text hint built from two localized templates whose
                // [MAXFILESIZE] and [FILETYPES] tokens are replaced. For example, FileTypes
                // "pdf,doc" becomes ".pdf .doc".
                if (objFormControlInfo.Type == ControlType.FileUpload)
                {
                    litHidden = new Literal();

                    string validFiles = "." + objFormControlInfo.FileTypes.Replace(",", " .");
                    string maxFileSize = "";
                    string acceptedFile = "";
                    maxFileSize += Localization.GetString("FileSizeFormat.Text", Utility.GetSharedResourceFile());
                    maxFileSize = maxFileSize.Replace("[MAXFILESIZE]", objFormControlInfo.MaxFileSize.ToString());
                    // When HideFileExtensions is set, only the size hint is shown.
                    if (!objFormControlInfo.HideFileExtensions)
                    {
                        acceptedFile += Localization.GetString("FileTypeFormat.Text", Utility.GetSharedResourceFile());
                        acceptedFile = acceptedFile.Replace("[FILETYPES]", "." + objFormControlInfo.FileTypes.Replace(",", " ."));
                    }
                    litHidden.Text = maxFileSize + acceptedFile;

                    HtmlInputFile objFileUpload = null;
                    objFileUpload = new HtmlInputFile();
                    objFileUpload.ID = objFormControlInfo.ID;
                    // The input is disabled, so the designer shows the field without letting a
                    // file be chosen.
                    objFileUpload.Disabled = true;
                    int tbWidth = 20;

                    // A width ending in "%" is copied as is (e.g. "50%" gives width:50%). A whole
                    // number is taken as pixels (e.g. "200" gives width:200px). Anything else adds
                    // no width style.
                    if (objFormControlInfo.Width.EndsWith("%"))
                    {
                        objFileUpload.Attributes.Add("style", string.Format("width:{0};", objFormControlInfo.Width));
                    }
                    else if (int.TryParse(objFormControlInfo.Width, out tbWidth))
                    {
                        objFileUpload.Attributes.Add("style", string.Format("width:{0}px;", tbWidth));
                    }

                    objFileUpload.Attributes.Add("tabindex", objFormControlInfo.TabIndex);
                    controlCell.Controls.Add(objFileUpload);

                    Label lblFileSize = new Label();
                    // This label only displays the localized file-format error text in red beneath
                    // the upload preview. The ID prefix ties it to the upload's ID.
                    lblFileSize.ID = "revType_" + objFileUpload.ID;
                    lblFileSize.CssClass = "NormalRed";
                    lblFileSize.Text = "<br />" + Localization.GetString("FileFormat.ErrorMessage", Utility.GetSharedResourceFile());

                    controlCell.Controls.Add(litHidden);
                    controlCell.Controls.Add(lblFileSize);
                }
                else if (objFormControlInfo.Type == ControlType.HTMLEditor)
                {
                    // The DNN text editor is a user control, so the markup that registers it is
                    // built as a string and parsed with ParseControl. Its ID, width and height
                    // come straight from the field definition.
                    string textEditor = "<%@ Control LinePragmas=\"false\" %><%@ Register TagPrefix=\"dnn\" TagName=\"TextEditor\" Src=\"~/controls/TextEditor.ascx\"%>";
                    textEditor += Environment.NewLine;
                    textEditor += String.Format("<dnn:texteditor id=\"{0}\" width=\"{1}\" height=\"{2}\" runat=\"server\" />", objFormControlInfo.ID, objFormControlInfo.Width, objFormControlInfo.Height);
                    Control c = phForm.Page.ParseControl(textEditor);
                    controlCell.Controls.Add(c);
                }
                else if (objFormControlInfo.Type == ControlType.HiddenField)
                {
                    // The hidden input carries the auto-fill value plus data-id and, when set,
                    // data-formula attributes. It is added to phForm rather than to the cell, so
                    // only the notice added above appears in the grid.
                    HtmlInputHidden hidden = new HtmlInputHidden();
                    hidden.ID = objFormControlInfo.ID;
                    hidden.Value = objFormCtl.GetAutoFillValue(objFormControlInfo);
                    hidden.Attributes.Add("data-id", objFormControlInfo.CalcId);

                    if (!string.IsNullOrWhiteSpace(objFormControlInfo.Formula))
                    {
                        hidden.Attributes.Add("data-formula", objFormControlInfo.Formula);
                    }
                    this.phForm.Controls.Add(hidden);
                }
                else
                {
                    // Every other type comes from the controller as a WebControl already matched
                    // to the field type. The casts in the switch below depend on that match.
                    objControl = (WebControl)objFormCtl.GetFormControl(objFormControlInfo, true);

                    
                    objControl.Attributes.Add("data-id", objFormControlInfo.CalcId);
                    objControl.Enabled = objFormControlInfo.Enabled;
                    // The control receives only the first part of a split CssClass. The second
                    // part is applied to the cells instead.
                    objControl.CssClass = cellCssClass;

                    // Width is cleared first so that an empty setting leaves no width. "30%"
                    // becomes Unit.Percentage(30) and "250" becomes Unit.Pixel(250).
                    objControl.Width = Unit.Empty;
                    if (!string.IsNullOrWhiteSpace(objFormControlInfo.Width))
                    {
                        if (objFormControlInfo.Width.EndsWith("%"))
                        {
                            objControl.Width = Unit.Percentage(double.Parse(objFormControlInfo.Width.Replace("%", "")));
                        }
                        else
                        {
                            objControl.Width = Unit.Pixel(int.Parse(objFormControlInfo.Width));
                        }
                    }

                    // Height is always read as a whole number of pixels.
                    if (objFormControlInfo.Height != string.Empty) objControl.Height = Unit.Pixel(int.Parse(objFormControlInfo.Height));

                    switch (objFormControlInfo.Type)
                    {
                        case ControlType.Label:
                            break;
                        // A check box shows its label as its own Text. It also receives the raw
                        // CssClass, including any ';' part, rather than the split cellCssClass.
                        case ControlType.CheckBox:


                            C5CheckBox objCheckBox = (C5CheckBox)objControl;
                            objCheckBox.Checked = objFormControlInfo.Checked;
                            objCheckBox.TabIndex = short.Parse(objFormControlInfo.TabIndex);
                            objCheckBox.CssClass = objFormControlInfo.CssClass;
                            if (!objFormControlInfo.HideLabel)
                            {
                                objCheckBox.Text = objFormControlInfo.Label;
                                objCheckBox.CssClass = objCheckBox.CssClass + " " + objFormControlInfo.LabelCssClass;
                            }

                            // If the auto-fill value parses as a Boolean, it can only turn the box
                            // on, never clear a box that Checked already set. For example, "true"
                            // checks it. Any other value, such as "Yes", is written to the value
                            // attribute and leaves Checked unchanged.
                            Boolean objAutoFillAsBool = false;
                            string autoFillVal = objFormCtl.GetAutoFillValue(objFormControlInfo);
                            if (!Boolean.TryParse(autoFillVal, out objAutoFillAsBool))
                            {
                                objCheckBox.Attributes.Add("value", autoFillVal);
                            }
                            else
                            {
                                if (!objCheckBox.Checked)
                                {
                                    objCheckBox.Checked = objAutoFillAsBool;
                                }
                            }
                            break;

                        // TabIndex and RepeatColumns are parsed before the try block, so they are
                        // not covered by its error message.
                        case ControlType.CheckBoxList:
                            objControl.TabIndex = short.Parse(objFormControlInfo.TabIndex);
                            C5CheckBoxList objCheckBoxList = (C5CheckBoxList)objControl;
                            objCheckBoxList.RepeatColumns = int.Parse(objFormControlInfo.RepeatColumns);
                            objCheckBoxList.RepeatDirection = objFormControlInfo.RepeatDirection;
                            objCheckBoxList.CellPadding = 0;
                            objCheckBoxList.CellSpacing = 0;
                            objCheckBoxList.BorderStyle = BorderStyle.None;
                            try
                            {
                                // Items are loaded first; the auto-fill text is then matched
                                // against item text. FindByText returns null when nothing matches,
                                // IndexOf then gives -1, and that clears the selection.
                                objFormCtl.FillControlFromQuery(objCheckBoxList, objFormControlInfo);

                                if (objFormControlInfo.AutoFillType != FormController.AutoFillType.None)
                                {
                                    string autoFillValCBL = objFormCtl.GetAutoFillValue(objFormControlInfo);
                                    objCheckBoxList.SelectedIndex = objCheckBoxList.Items.IndexOf(objCheckBoxList.Items.FindByText(autoFillValCBL));
                                }

                            }
                            catch (Exception exc)
                            {
                                // Errors from the list query or auto-fill are shown as a red
                                // module message so the rest of the form still renders.
                                Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                            }

                            break;
                        case ControlType.RadioButtonList:
                            objControl.TabIndex = short.Parse(objFormControlInfo.TabIndex);
                            C5RadioButtonList objRadioButtonList = (C5RadioButtonList)objControl;
                            objRadioButtonList.RepeatColumns = int.Parse(objFormControlInfo.RepeatColumns);
                            objRadioButtonList.RepeatDirection = objFormControlInfo.RepeatDirection;
                            objRadioButtonList.CellPadding = 0;
                            objRadioButtonList.CellSpacing = 0;
                            objRadioButtonList.BorderStyle = BorderStyle.None;
                            try
                            {
                                // Filling and auto-fill selection are wrapped separately, so a
                                // failed query still lets the auto-fill step run and report its
                                // own error.
                                objFormCtl.FillControlFromQuery(objRadioButtonList, objFormControlInfo);
                            }
                            catch (Exception exc)
                            {
                                Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                            }

                            if (objFormControlInfo.AutoFillType != FormController.AutoFillType.None)
                            {
                                try
                                {
                                    string autoFillValRBL = objFormCtl.GetAutoFillValue(objFormControlInfo);
                                    objRadioButtonList.SelectedIndex = objRadioButtonList.Items.IndexOf(objRadioButtonList.Items.FindByText(autoFillValRBL));
                                }
                                catch (Exception exc)
                                {
                                    Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                                }
                            }

                            // data-id is added again here after the earlier assignment, together
                            // with the data-c5s marker specific to radio lists.
                            objControl.Attributes.Add("data-c5s", "1");
                            objControl.Attributes.Add("data-id", objFormControlInfo.CalcId);

                            break;
                        case ControlType.TextBox:
                            objControl.TabIndex = short.Parse(objFormControlInfo.TabIndex);
                            // With UseCalendar set, the control returned by the controller is
                            // replaced by a new date picker. The Enabled, CssClass, data-id and
                            // size settings applied above are therefore lost and only those set in
                            // this block apply.
                            if (objFormControlInfo.UseCalendar)
                            {
                                var objTextBox = new C5DatePicker();
                                objTextBox.ID = objFormControlInfo.ID;
                                // Earliest selectable date is 80 years before the current server
                                // time.
                                objTextBox.MinDate = DateTime.Now.AddYears(-80);
                                DateTime objAutoFillAsDate = new DateTime();
                                // The auto-fill value becomes the selected date only if it parses
                                // as a DateTime; otherwise no date is preselected.
                                if (DateTime.TryParse(objFormCtl.GetAutoFillValue(objFormControlInfo), out objAutoFillAsDate))
                                {
                                    objTextBox.SelectedDate = objAutoFillAsDate;
                                }
                                objTextBox.CssClass = objFormControlInfo.CssClass;

                                // Unlike the general width handling above, only a plain pixel
                                // number is used here. A percentage such as "50%" fails TryParse
                                // and leaves the width unset.
                                if (!string.IsNullOrWhiteSpace(objFormControlInfo.Width))
                                {
                                    int tbWidth = 0;
                                    if (int.TryParse(objFormControlInfo.Width, out tbWidth))
                                    {
                                        objTextBox.Width = Unit.Pixel(tbWidth);
                                    }
                                }

                                if (!string.IsNullOrWhiteSpace(objFormControlInfo.Height))
                                {
                                    int tbHeight = 0;
                                    if (int.TryParse(objFormControlInfo.Height, out tbHeight))
                                    {
                                        objTextBox.Height = Unit.Pixel(tbHeight);
                                    }
                                }

                                objControl = objTextBox;
                                objControl.Attributes.Add("type", "date");
                                if (!string.IsNullOrWhiteSpace(objFormControlInfo.Placeholder))
                                {
                                    objControl.Attributes.Add("placeholder", objFormControlInfo.Placeholder);
                                }
                            }
                            else
                            {
                                // Columns and, for multi-line boxes, Rows are applied only when
                                // set. Wrap follows WrapHard only in multi-line mode.
                                if (objFormControlInfo.Columns != string.Empty) ((TextBox)objControl).Columns = int.Parse(objFormControlInfo.Columns);

                                if (objFormControlInfo.TextMode == TextBoxMode.MultiLine)
                                {
                                    ((TextBox)objControl).Wrap = objFormControlInfo.WrapHard;
                                    if (objFormControlInfo.Rows != string.Empty) ((TextBox)objControl).Rows = int.Parse(objFormControlInfo.Rows);
                                }

                                // Auto-fill lookups can fail, so the error is reported without
                                // stopping the render.
                                try
                                {
                                    ((TextBox)objControl).Text = objFormCtl.GetAutoFillValue(objFormControlInfo);
                                }
                                catch (Exception exc)
                                {
                                    Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                                }

                                // data-formula is only emitted when a formula is present; the
                                // hidden-field branch follows the same rule.
                                if (!string.IsNullOrWhiteSpace(objFormControlInfo.Formula))
                                {
                                    objControl.Attributes.Add("data-formula", objFormControlInfo.Formula);
                                }

                                if (!string.IsNullOrWhiteSpace(objFormControlInfo.Placeholder))
                                {
                                    objControl.Attributes.Add("placeholder", objFormControlInfo.Placeholder);
                                }
                            }
                            break;
                        case ControlType.ListBox:
                            objControl.TabIndex = short.Parse(objFormControlInfo.TabIndex);
                            // The selection mode comes from the definition, and auto-fill selects
                            // the first item whose text matches.
                            ListBox objListBox = (ListBox)objControl;
                            objListBox.SelectionMode = objFormControlInfo.SelectionMode;
                            try
                            {
                                objFormCtl.FillControlFromQuery(objListBox, objFormControlInfo);
                            }
                            catch (Exception exc)
                            {
                                Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                            }
                            if (objFormControlInfo.AutoFillType != FormController.AutoFillType.None)
                            {
                                try
                                {
                                    string autoFillValLB = objFormCtl.GetAutoFillValue(objFormControlInfo);
                                    objListBox.SelectedIndex = objListBox.Items.IndexOf(objListBox.Items.FindByText(autoFillValLB));
                                }
                                catch (Exception exc)
                                {
                                    Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                                }
                            }

                            // The multi-select hint is placed in litHidden and added right after
                            // the list box further down.
                            litHidden = new Literal();
                            litHidden.Text = Localization.GetString("MultiSelect.Text", Utility.GetSharedResourceFile());
                            break;
                        case ControlType.DropDownList:
                            objControl.TabIndex = short.Parse(objFormControlInfo.TabIndex);
                            DropDownList objDropDownList = (DropDownList)objControl;
                            // The list is filled only when FillListItemText is set; otherwise the
                            // control keeps whatever items it was created with.
                            if (objFormControlInfo.FillListItemText != string.Empty)
                            {
                                try
                                {
                                    objFormCtl.FillControlFromQuery(objDropDownList, objFormControlInfo);
                                }
                                catch (Exception exc)
                                {
                                    Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                                }
                            }
                            if (objFormControlInfo.AutoFillType != FormController.AutoFillType.None)
                            {
                                try
                                {
                                    string autoFillValDDL = objFormCtl.GetAutoFillValue(objFormControlInfo);
                                    // ListItemToSave decides whether the auto-fill value is
                                    // matched against item text or item value. For example, with
                                    // Value mode an auto-fill of "2" selects the item whose value
                                    // is "2".
                                    if (objFormControlInfo.ListItemToSave == FormController.ListItemToSave.Text)
                                    {
                                        objDropDownList.SelectedIndex = objDropDownList.Items.IndexOf(objDropDownList.Items.FindByText(autoFillValDDL));
                                    }
                                    else
                                    {
                                        objDropDownList.SelectedIndex = objDropDownList.Items.IndexOf(objDropDownList.Items.FindByValue(autoFillValDDL));
                                    }
                                }
                                catch (Exception exc)
                                {
                                    Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                                }
                            }
                            break;
                        case ControlType.SubmitButton:
                            objControl.TabIndex = short.Parse(objFormControlInfo.TabIndex);
                            // The button type decides which concrete button the controller
                            // returned; each case casts to that type and sets its caption from
                            // Label.
                            switch (objFormControlInfo.ButtonType)
                            {
                                case Business.ButtonType.Button:
                                    ((Button)objControl).Text = objFormControlInfo.Label;
                                    break;
                                case Business.ButtonType.LinkButton:
                                    ((LinkButton)objControl).Text = objFormControlInfo.Label;
                                    break;
                                case Business.ButtonType.ImageButton:
                                    FileController objFileCtl = new FileController();
                                    // ButtonImage holds a file ID in this portal. The image URL is
                                    // the portal home directory, then the file's folder, then the
                                    // file name. If the file is not found, no image URL is set but
                                    // the alternate text still is.
                                    var objImg = objFileCtl.GetFileById(int.Parse(objFormControlInfo.ButtonImage), base.PortalId);
                                    if (objImg != null)
                                        ((ImageButton)objControl).ImageUrl = base.PortalSettings.HomeDirectory + objImg.Folder + objImg.FileName;
                                    ((ImageButton)objControl).AlternateText = objFormControlInfo.Label;
                                    break;
                            }
                            // The button is disabled so that clicking the preview cannot submit
                            // the form. The flag records that the form has a submit button.
                            objControl.Enabled = false;
                            _hasSubmitButton = true;
                            break;
                        default:
                            break;
                    }

                    controlCell.Controls.Add(objControl);

                    // Only the ListBox case leaves litHidden set by this point, because the
                    // file-upload and hidden-field literals are on other branches.
                    if (litHidden != null)
                    {
                        controlCell.Controls.Add(litHidden);
                    }
                }

                // The cell class is applied after the control so that it covers every control
                // type, including file uploads and hidden fields.
                if (cellStyle != string.Empty) controlCell.Attributes.Add("class", cellStyle);

                // Each validator is built only to read its ID, CssClass and Text, which are copied
                // onto a plain label. The validator object itself is never added, so the designer
                // shows its message as static text.
                if (objFormControlInfo.Validators.Count > 0)
                {
                    System.Collections.IEnumerator objValidatorEnum = objFormControlInfo.Validators.GetEnumerator();
                    Label objLabel = null;

                    while (objValidatorEnum.MoveNext())
                    {
                        objLabel = new Label();
                        objLabel.Attributes.Add("style", "display:block;");
                        objFormControlInfoChild = (FormControlInfo)objValidatorEnum.Current;
                        objValidator = (BaseValidator)objFormCtl.GetFormControl(objFormControlInfoChild, true);

                        objLabel.ID = objValidator.ID;
                        // UseFormErrorFormatting forces the red error class over the validator's
                        // own class.
                        objLabel.CssClass = objFormSettings.UseFormErrorFormatting ? "NormalRed" : objValidator.CssClass;
                        objLabel.Text = objValidator.Text;

                        objLabel.Attributes.Add("style", "clear:both;display:block;");


                        controlCell.Controls.Add(objLabel);

                        // Recorded so that other code on the page can tell whether any
                        // required-field validator exists.
                        if (objFormControlInfoChild.Type == ControlType.RequiredFieldValidator)
                        {
                            _hasRequiredFieldValidators = true;
                        }
                    }
                }
            }

            // Runs for both filled and empty cells, which is how an empty cell gets its add link.
            AddCmdButtons(objFormControlInfo, controlCell, int.Parse(row), int.Parse(col));
        }

        /// <summary>
        /// Adds the designer commands under a cell. Every CommandArgument has the form
        /// "page,row,col" (e.g. "2,3,1" for page 2, row 3, column 1). Button IDs are made unique
        /// per grid position from row and column. All links use tab index 1000, which places them
        /// after any field whose tab index is lower.
        /// </summary>
        private void AddCmdButtons(FormControlInfo objFormControlInfo, TableCell cell, int row, int col)
        {
            // An empty cell gets only the add link; every other command needs an existing field.
            if (objFormControlInfo == null)
            {
                LinkButton cmdAdd = null;

                cmdAdd = new LinkButton();
                cmdAdd.Text = Localization.GetString("CellAdd", LocalResourceFile);
                cmdAdd.ID = "cmdAdd" + row.ToString() + "_" + col.ToString();
                cmdAdd.CommandName = "Add Form Item";
                cmdAdd.CommandArgument = string.Format("{0},{1},{2}", objFormInfo.CurrentPage.PageNum, row, col);
                cmdAdd.CausesValidation = false;
                cmdAdd.CssClass = "CommandButton";
                cmdAdd.ToolTip = Localization.GetString("AddFormControl", LocalResourceFile);
                cmdAdd.TabIndex = 1000;
                cmdAdd.Command += new CommandEventHandler(cmdAdd_Click);
                cell.Controls.Add(cmdAdd);
            }
            else
            {
                LinkButton cmdEdit = null;

                cmdEdit = new LinkButton();
                cmdEdit.Text = Localization.GetString("CellEdit", LocalResourceFile);
                cmdEdit.ID = "cmdEdit" + row.ToString() + "_" + col.ToString();
                cmdEdit.CommandName = "Edit Form Item";
                cmdEdit.CommandArgument = string.Format("{0},{1},{2}", objFormInfo.CurrentPage.PageNum, row, col);
                cmdEdit.CausesValidation = false;
                cmdEdit.CssClass = "CommandButton";
                cmdEdit.ToolTip = Localization.GetString("EditFormControl", LocalResourceFile);
                cmdEdit.TabIndex = 1000;
                cmdEdit.Command += new CommandEventHandler(cmdEdit_Click);
                cell.Controls.Add(new LiteralControl("<br />"));
                cell.Controls.Add(cmdEdit);

                LinkButton cmdDel = null;

                cmdDel = new LinkButton();
                cmdDel.Text = Localization.GetString("CellDelete", LocalResourceFile);
                cmdDel.ID = "cmdDel" + row.ToString() + "_" + col.ToString();
                cmdDel.CommandName = "Delete Form Item";
                cmdDel.CommandArgument = string.Format("{0},{1},{2}", objFormInfo.CurrentPage.PageNum, row, col);
                cmdDel.CausesValidation = false;
                cmdDel.CssClass = "CommandButton";
                cmdDel.ToolTip = Localization.GetString("DeleteFormControl", LocalResourceFile);
                // The browser shows a localized confirmation, and the postback only happens when
                // the user accepts it.
                cmdDel.Attributes.Add("onclick", "javascript:return confirm('" + Localization.GetString("DeleteItemMessage", LocalResourceFile) + "');");
                cmdDel.TabIndex = 1000;
                cmdDel.Command += new CommandEventHandler(cmdDelete_Click);
                cell.Controls.Add(new LiteralControl("&#160;"));
                cell.Controls.Add(cmdDel);

                LinkButton cmdMoveTo = new LinkButton();
                cmdMoveTo.Text = Localization.GetString("CellMove", LocalResourceFile);
                cmdMoveTo.ID = "cmdMoveTo" + row.ToString() + "_" + col.ToString();
                cmdMoveTo.CommandName = FormController.MoveDirection.MoveTo.ToString();
                cmdMoveTo.CommandArgument = string.Format("{0},{1},{2}", objFormInfo.CurrentPage.PageNum, row, col);
                cmdMoveTo.CausesValidation = false;
                cmdMoveTo.CssClass = "CommandButton";
                cmdMoveTo.ToolTip = Localization.GetString("CellMoveToolTip", LocalResourceFile);
                cmdMoveTo.TabIndex = 1000;
                // The client-side ShowMoveCopyRowCol call receives the position and 'm' for move
                // ('c' for copy below). Its return value decides whether the postback goes ahead.
                cmdMoveTo.OnClientClick = string.Format("return jQuery().ShowMoveCopyRowCol('{0},{1},{2}','m')", objFormInfo.CurrentPage.PageNum, row, col);
                cell.Controls.Add(new LiteralControl("&#160;"));
                cell.Controls.Add(cmdMoveTo);

                LinkButton cmdCopyTo = new LinkButton();
                cmdCopyTo.Text = Localization.GetString("CellCopy", LocalResourceFile);
                cmdCopyTo.ID = "cmdCopyTo" + row.ToString() + "_" + col.ToString();
                cmdCopyTo.CommandName = "CopyTo";
                cmdCopyTo.CommandArgument = string.Format("{0},{1},{2}", objFormInfo.CurrentPage.PageNum, row, col);
                cmdCopyTo.CausesValidation = false;
                cmdCopyTo.CssClass = "CommandButton";
                cmdCopyTo.ToolTip = Localization.GetString("CellCopyToolTip", LocalResourceFile);
                cmdCopyTo.TabIndex = 1000;
                cmdCopyTo.OnClientClick = string.Format("return jQuery().ShowMoveCopyRowCol('{0},{1},{2}','c')", objFormInfo.CurrentPage.PageNum, row, col);
                cell.Controls.Add(new LiteralControl("&#160;"));
                cell.Controls.Add(cmdCopyTo);
                cell.Controls.Add(new LiteralControl("<br />"));

                // Column and row spans apply only to the table layout, so both dropdowns are
                // skipped in responsive mode. The div opened with the column-span label is closed
                // at the end of this method under the same condition, which keeps the markup
                // balanced.
                if (!objFormSettings.ResponsiveLayout)
                {
                    DropDownList lstColSpan = new DropDownList();
                    lstColSpan.ID = "lstColSpan" + objFormInfo.CurrentPage.PageNum + "_" + row.ToString() + "_" + col.ToString();
                    lstColSpan.AutoPostBack = true;
                    lstColSpan.CssClass = "tinyDropdown";
                    lstColSpan.ToolTip = Localization.GetString("ColSpanToolTip", LocalResourceFile);
                    lstColSpan.TabIndex = 1000;
                    // Items run from 1 to the largest span that fits. Each value is
                    // "col;row;span", e.g. column 2, row 3, span 2 gives "2;3;2", so the handler
                    // can locate the cell from the value alone.
                    for (int i = 1; i <= GetMaxColSpanValue(objFormInfo, objFormControlInfo, row, col); i++)
                    {
                        lstColSpan.Items.Add(new ListItem(i.ToString(), col.ToString() + ";" + row.ToString() + ";" + i.ToString()));
                    }
                    if (objFormControlInfo != null)
                    {
                        // The current span is preselected by matching item text; AutoPostBack
                        // makes a change post back to ColSpanHandler at once.
                        lstColSpan.SelectedIndex = lstColSpan.Items.IndexOf(lstColSpan.Items.FindByText(objFormControlInfo.ColSpan));
                    }
                    lstColSpan.SelectedIndexChanged += new EventHandler(ColSpanHandler);

                    cell.Controls.Add(new LiteralControl("<div class=\"divSpan\">" + Localization.GetString("ColSpan", LocalResourceFile) + "&#160;"));
                    cell.Controls.Add(lstColSpan);
                }

                
                if (!objFormSettings.ResponsiveLayout)
                {
                    DropDownList lstRowSpan = new DropDownList();
                    lstRowSpan.ID = "lstRowSpan" + objFormInfo.CurrentPage.PageNum + "_" + row.ToString() + "_" + col.ToString();
                    lstRowSpan.AutoPostBack = true;
                    lstRowSpan.CssClass = "tinyDropdown";
                    lstRowSpan.ToolTip = Localization.GetString("RowSpanToolTip", LocalResourceFile);
                    lstRowSpan.TabIndex = 1000;
                    // The upper bound comes from GetMaxRowSpanValue, which stops at the first row
                    // occupied by a different field.
                    for (int i = 1; i <= GetMaxRowSpanValue(objFormInfo, objFormControlInfo, row, col); i++)
                    {
                        lstRowSpan.Items.Add(new ListItem(i.ToString(), col.ToString() + ";" + row.ToString() + ";" + i.ToString()));
                    }
                    if (objFormControlInfo != null)
                    {
                        lstRowSpan.SelectedIndex = lstRowSpan.Items.IndexOf(lstRowSpan.Items.FindByText(objFormControlInfo.RowSpan));
                    }
                    lstRowSpan.SelectedIndexChanged += new EventHandler(RowSpanHandler);

                    cell.Controls.Add(new LiteralControl("&#160;" + Localization.GetString("RowSpan", LocalResourceFile) + "&#160;"));
                    cell.Controls.Add(lstRowSpan);
                }

                // Labels take no keyboard focus, so they get no tab-index selector.
                if (objFormControlInfo.Type != ControlType.Label)
                {
                    DropDownList lstTabIndex = new DropDownList();
                    lstTabIndex.ID = "lstTabIndex" + objFormInfo.CurrentPage.PageNum + "_" + row.ToString() + "_" + col.ToString();
                    lstTabIndex.AutoPostBack = true;
                    lstTabIndex.CssClass = "tinyDropdown";
                    lstTabIndex.ToolTip = Localization.GetString("TabIndexToolTip", LocalResourceFile);
                    lstTabIndex.TabIndex = 1000;
                    // Choices run from 1 to _controlCount, using the same "col;row;value" encoding
                    // as the span lists.
                    for (int i = 1; i <= _controlCount; i++)
                    {
                        lstTabIndex.Items.Add(new ListItem(i.ToString(), col.ToString() + ";" + row.ToString() + ";" + i.ToString()));
                    }
                    if (objFormControlInfo != null)
                    {
                        lstTabIndex.SelectedIndex = lstTabIndex.Items.IndexOf(lstTabIndex.Items.FindByText(objFormControlInfo.TabIndex));
                    }
                    lstTabIndex.SelectedIndexChanged += new EventHandler(TabIndexHandler);

                    cell.Controls.Add(new LiteralControl("&#160;" + Localization.GetString("TabIndex", LocalResourceFile) + "&#160;"));
                    cell.Controls.Add(lstTabIndex);
                }

                if (!objFormSettings.ResponsiveLayout)
                {
                    cell.Controls.Add(new LiteralControl("</div>"));
                }
            }
        }

        /// <summary>
        /// Returns how many rows this cell can span, starting at 1 and counting one more for each
        /// following row whose cells under this cell's column span are free or belong to this same
        /// field. row and col are 1-based while tAry is 0-based, so r = row already points at the
        /// next row down. For example, for a cell in row 2 of a 4-row table, if row 3 is free and
        /// row 4 holds another field, the loop adds 1 for row 3, stops at row 4, and returns 2. The
        /// result never exceeds TableRows - row + 1.
        /// </summary>
        protected int GetMaxRowSpanValue(FormInfo objFormInfo, FormControlInfo objFormControlInfo, int row, int col)
        {
            int maxRowSpanValue = 1;
            bool blnHitEnd = false;
            CellInfo objCell = tAry[row - 1, col - 1];

            for (int r = row; r <= objFormInfo.CurrentPage.TableRows - 1; r++)
            {
                // Checks every column covered by the cell's current column span, converting the
                // 1-based Col to the 0-based array index.
                for (int c = objCell.Col; c <= objCell.Col + objCell.ColSpan - 1; c++)
                {
                    CellInfo objNextCell = tAry[r, c - 1];
                    // A cell blocks the span if it holds a control or is spanned, unless its span
                    // owner is this same field; cells this field already covers do not count as
                    // obstacles.
                    if (!objNextCell.IsEmpty || objNextCell.IsSpanned)
                    {
                        if (!objCell.FormControlInfo.IsEqualTo(objNextCell.SpanOwner))
                        {
                            blnHitEnd = true;
                            break;
                        }
                    }
                }

                // The outer loop is left as soon as any covered column is blocked, so only rows
                // that are free in a continuous run from this cell are counted.
                if (!blnHitEnd)
                {
                    maxRowSpanValue++;
                }
                else
                {
                    break;
                }
            }

            return maxRowSpanValue;
        }
    }
}
