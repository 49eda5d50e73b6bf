/*
 * Drives the validators grid of the form editor and supplies the checks and lookups the edit
 * handlers rely on. Row binding shows only the inputs that fit each validator type, using an Edit
 * ID prefix for the row being edited. It fills compare and range settings from
 * objCurValidatorControlInfo and the list items grid. The small wrappers read controls from the
 * in-memory xDoc through objFormCtl, and edits made to xDoc reach the stored page only when
 * SaveFormDefinition writes it into the current page's data. SetFields gathers edit-panel flags
 * for a control and its validators, and the validation methods post warnings through LoaderCtl
 * before returning false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Services.Exceptions;
using DNNTextBox = DotNetNuke.UI.UserControls.TextEditor;
using DotNetNuke.Framework;
using System.Xml.Linq;
using VelsaLia.FormMaster.Business;
using DotNetNuke.Entities.Portals;
using Telerik.Web.UI;
using DotNetNuke.Entities.Users;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.Services.Localization;
using System.Collections;
using DotNetNuke.Security;
using DotNetNuke.Common.Utilities;

namespace VelsaLia.FormMaster
{
    public partial class FormMasterEdit : PortalModuleBase
    {
        /// <summary>
        /// Runs once per grid row. Template controls come in pairs, such as InitVal in view rows
        /// and EditInitVal in the edit row, so mode is prepended to every lookup.
        /// </summary>
        protected void dgValidators_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            string currentValidatorType = "";
            string mode = "";
            Label lblCurrentValidatorType = null;
            WebControl wbCtl = null;

            // objCurValidatorControlInfo is set only for the row in edit; on other rows it keeps
            // whatever value it last held.
            if (dgValidators.EditItemIndex > -1 && dgValidators.EditItemIndex == e.Item.ItemIndex)
            {
                mode = "Edit";
                objCurValidatorControlInfo = (FormControlInfo)e.Item.DataItem;
            }
            // In view rows the label ID is ValTypeValue. When the label is missing the type stays
            // empty, no branch below matches, and no type-specific inputs are shown.
            lblCurrentValidatorType = (Label)e.Item.FindControl(mode + "ValTypeValue");
            if (lblCurrentValidatorType != null)
            {
                currentValidatorType = lblCurrentValidatorType.Text;
            }

            // For a CheckBoxList field the validator type choice is narrowed to the single
            // checklist validator. Byte.Parse throws if the type drop-down has no numeric
            // selection.
            if (Byte.Parse(lstType.SelectedValue) == (byte)ControlType.CheckBoxList)
            {
                DropDownList lstValType = (DropDownList)e.Item.FindControl("lstValidatorType");
                if (lstValType != null)
                {
                    lstValType.Items.Clear();
                    lstValType.Items.Add(new ListItem(Localization.GetString("CheckListValidator.Text", this.LocalResourceFile), ((int)ControlType.ChkListValidator).ToString()));
                }
            }

            wbCtl = (WebControl)e.Item.FindControl(mode + "SetFocusOnError");
            if (wbCtl != null && objCurValidatorControlInfo != null)
            {
                ((CheckBox)wbCtl).Checked = objCurValidatorControlInfo.SetFocusOnError;
            }

            // The type label holds the ControlType name, so each branch compares against an enum
            // name.
            if (currentValidatorType == ControlType.RequiredFieldValidator.ToString())
            {
                wbCtl = (WebControl)e.Item.FindControl(mode + "InitVal");
                if (wbCtl != null)
                {
                    wbCtl.Visible = true;
                }
                wbCtl = (WebControl)e.Item.FindControl(mode + "InitValValue");
                if (wbCtl != null)
                {
                    wbCtl.Visible = true;
                }
            }
            else
            {
                // For the checklist validator, the min and max checked inputs are shown and their
                // range validators are bounded by the number of rows in dgListItems, so that grid
                // must already be bound. Example: with 5 list items, the minimum must be 1 to 5
                // and the maximum 0 to 5.
                if (currentValidatorType == ControlType.ChkListValidator.ToString())
                {
                    wbCtl = (WebControl)e.Item.FindControl(mode + "MinChecked");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "MinCheckedValue");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "MaxChecked");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "MaxCheckedValue");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    RangeValidator rvMinChecked = (RangeValidator)e.Item.FindControl(mode + "rvMinChecked");
                    if (rvMinChecked != null)
                    {
                        rvMinChecked.MinimumValue = "1";
                        rvMinChecked.MaximumValue = dgListItems.Items.Count.ToString();
                        // The localized message is formatted with the lower and upper limits as
                        // its two arguments.
                        rvMinChecked.ErrorMessage = string.Format(Localization.GetString("ChkLstValidationMsg.Text", this.LocalResourceFile), 1, rvMinChecked.MaximumValue);
                        rvMinChecked.Enabled = true;
                    }
                    RangeValidator rvMaxChecked = (RangeValidator)e.Item.FindControl(mode + "rvMaxChecked");
                    if (rvMaxChecked != null)
                    {
                        rvMaxChecked.MinimumValue = "0";
                        // The upper bound is copied from the minimum validator, so both share the
                        // item count.
                        rvMaxChecked.MaximumValue = rvMinChecked.MaximumValue;
                        rvMaxChecked.ErrorMessage = string.Format(Localization.GetString("ChkLstValidationMsg.Text", this.LocalResourceFile), 0, rvMinChecked.MaximumValue);
                        rvMaxChecked.Enabled = true;
                    }
                }
                else if (currentValidatorType == ControlType.RegularExpressionValidator.ToString())
                {
                    wbCtl = (WebControl)e.Item.FindControl(mode + "Regex");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "LstRegEx");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "RegexValue");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                }
                else if (currentValidatorType == ControlType.CompareValidator.ToString())
                {
                    // The stored value is a control ID; it is replaced by that control's field
                    // name for display.
                    wbCtl = (WebControl)e.Item.FindControl(mode + "LblControlToCompareValue");
                    lblCurrentValidatorType = (Label)wbCtl;
                    if (lblCurrentValidatorType != null)
                    {
                        lblCurrentValidatorType.Text = GetControlName(lblCurrentValidatorType.Text);
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "LblControlToCompare");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "LblControlToCompareValue");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "LstControlToCompare");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                        DropDownList lstCurControlList = (DropDownList)wbCtl;
                        // Checkbox fields are left out of the compare candidates.
                        BindDynamicControls(lstCurControlList, false);
                        if (objCurValidatorControlInfo != null)
                        {
                            ListItem listItem = null; 
                            // The validated field itself is removed so it can't be compared
                            // against itself. A None entry with value 0 is then put first.
                            listItem = lstCurControlList.Items.FindByValue(objCurValidatorControlInfo.ControlToValidate);
                            if (listItem != null)
                            {
                                lstCurControlList.Items.Remove(listItem);
                            }
                            listItem = new ListItem("<< None >>", "0");
                            lstCurControlList.Items.Insert(0, listItem);
                            // Selects the stored ControlToCompare; if that ID is absent, IndexOf
                            // returns -1 and the selection is cleared.
                            lstCurControlList.SelectedIndex = lstCurControlList.Items.IndexOf( lstCurControlList.Items.FindByValue(objCurValidatorControlInfo.ControlToCompare));
                        }
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "Operator");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "OperatorValue");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                        // Selections are restored only when the stored validator is a
                        // CompareValidator.
                        if (objCurValidatorControlInfo != null)
                        {
                            if (objCurValidatorControlInfo.Type == ControlType.CompareValidator)
                            {
                                DropDownList lstCurControlList = (DropDownList)wbCtl;
                                // The list holds operators by numeric value, so the enum is
                                // matched by its number as text. Example: an underlying value of 3
                                // selects the item with value 3.
                                int iSelIndex = Convert.ToInt32(objCurValidatorControlInfo.Operator);
                                lstCurControlList.SelectedIndex = lstCurControlList.Items.IndexOf(lstCurControlList.Items.FindByValue(iSelIndex.ToString()));
                            }
                        }
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "ValDataType");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "ValDataTypeValue");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                        if (objCurValidatorControlInfo != null)
                        {
                            if (objCurValidatorControlInfo.Type == ControlType.CompareValidator)
                            {
                                DropDownList lstCurControlList = (DropDownList)wbCtl;
                                // The data type uses the same numeric matching.
                                int iSelIndex = Convert.ToInt32(objCurValidatorControlInfo.ValDataType);
                                lstCurControlList.SelectedIndex = lstCurControlList.Items.IndexOf(lstCurControlList.Items.FindByValue(iSelIndex.ToString()));
                            }
                        }
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "ValueToCompare");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                    wbCtl = (WebControl)e.Item.FindControl(mode + "ValueToCompareValue");
                    if (wbCtl != null)
                    {
                        wbCtl.Visible = true;
                    }
                }
            }
            // While any row is in edit, every delete button is disabled; otherwise delete asks for
            // confirmation with a localized message.
            wbCtl = (WebControl)e.Item.FindControl("cmdDeleteVal");
            if (wbCtl != null)
            {
                if (dgValidators.EditItemIndex > -1)
                {
                    wbCtl.Enabled = false;
                }
                else
                {
                    wbCtl.Attributes.Add("onclick", "javascript:return confirm('" + Localization.GetString("DeleteItemMessage", this.LocalResourceFile) + "');");
                }
            }
        }

        /// <summary>
        /// Merges the footer into one cell spanning three columns. Cells are removed from the
        /// higher index first so that index 1 still points at the original second cell.
        /// </summary>
        protected void dgValidators_ItemCreated(object sender, DataGridItemEventArgs e)
        {
            if (e.Item.ItemType == ListItemType.Footer)
            {
                e.Item.Cells[0].ColumnSpan = 3;
                e.Item.Cells.RemoveAt(2);
                e.Item.Cells.RemoveAt(1);
            }
        }

        /// <summary>
        /// Looks up the field name for a control ID in the in-memory definition.
        /// </summary>
        public string GetControlName(string controlId)
        {
            return objFormCtl.GetControlNameById(xDoc, controlId);
        }

        /// <summary>
        /// IsCellEmpty relies on the same element lookup returning null for an empty cell.
        /// </summary>
        private XElement GetFormControlNode(string row, string col)
        {
            return objFormCtl.GetControlElement(xDoc, row, col);
        }

        private FormControlInfo GetFormControlInfo(string row, string col)
        {
            return objFormCtl.GetFormControlInfo(objFormInfo, row, col, true);
        }

        /// <summary>
        /// Writes xDoc back into the current page's PageData and persists the page. Changes made to
        /// xDoc reach the stored page only through this call.
        /// </summary>
        private void SaveFormDefinition()
        {
            FormPageController pageController = new FormPageController();
            objFormInfo.CurrentPage.PageData = xDoc.ToString();
            pageController.UpdateFormPage(objFormInfo.CurrentPage);
        }

        /// <summary>
        /// Adds flags to editFields for the edit-panel sections that the control type needs, then
        /// recurses into its validators, so a TextBox with a RequiredFieldValidator also gains
        /// InitialValue. Flags are only ORed in, never cleared, so editFields has to be reset
        /// before the call to start a fresh set. Types not listed add no flags.
        /// </summary>
        private void SetFields(FormControlInfo objFormControlInfo)
        {
            switch (objFormControlInfo.Type)
            {
                case ControlType.CheckBox:
                    editFields |= FormController.Fields.Checked;
                    editFields |= FormController.Fields.AutoFillField;
                    editFields |= FormController.Fields.SendValueBy;
                    break;

                case ControlType.CheckBoxList:
                    editFields |= FormController.Fields.ListItems;
                    editFields |= FormController.Fields.RepeatColumns;
                    editFields |= FormController.Fields.RepeatDirection;
                    editFields |= FormController.Fields.AutoFillField;
                    editFields |= FormController.Fields.SendValueBy;
                    editFields |= FormController.Fields.FillListItem;
                    editFields |= FormController.Fields.FieldQuery;
                    editFields |= FormController.Fields.Validators;
                    break;

                case ControlType.DropDownList:
                case ControlType.ListBox:
                    editFields |= FormController.Fields.ListItems;
                    editFields |= FormController.Fields.Validators;
                    editFields |= FormController.Fields.AutoFillField;
                    editFields |= FormController.Fields.SendValueBy;
                    editFields |= FormController.Fields.FillListItem;
                    editFields |= FormController.Fields.FieldQuery;
                    break;

                case ControlType.RadioButtonList:
                    editFields |= FormController.Fields.ListItems;
                    editFields |= FormController.Fields.RepeatColumns;
                    editFields |= FormController.Fields.RepeatDirection;
                    editFields |= FormController.Fields.Validators;
                    editFields |= FormController.Fields.AutoFillField;
                    editFields |= FormController.Fields.SendValueBy;
                    editFields |= FormController.Fields.FillListItem;
                    editFields |= FormController.Fields.FieldQuery;
                    break;

                case ControlType.RegularExpressionValidator:
                    editFields |= FormController.Fields.RegEx;
                    break;

                case ControlType.RequiredFieldValidator:
                    editFields |= FormController.Fields.InitialValue;
                    break;

                case ControlType.TextBox:
                    editFields |= FormController.Fields.TextBox;
                    editFields |= FormController.Fields.TextMode;
                    editFields |= FormController.Fields.Columns;
                    editFields |= FormController.Fields.MaxLength;
                    editFields |= FormController.Fields.Validators;
                    editFields |= FormController.Fields.AutoFillField;
                    editFields |= FormController.Fields.SendValueBy;
                    editFields |= FormController.Fields.FieldQuery;
                    // Rows is offered only for multi-line text boxes.
                    if (objFormControlInfo.TextMode == TextBoxMode.MultiLine)
                    {
                        editFields |= FormController.Fields.Rows;
                    }
                    break;

                case ControlType.HiddenField:
                    editFields |= FormController.Fields.AutoFillField;
                    editFields |= FormController.Fields.SendValueBy;
                    editFields |= FormController.Fields.FieldQuery;
                    break;

                case ControlType.Label:
                    editFields |= FormController.Fields.HtmlEditor;
                    break;

                case ControlType.FileUpload:
                    editFields |= FormController.Fields.FileUpload;
                    editFields |= FormController.Fields.Validators;
                    break;

                case ControlType.SubmitButton:
                    editFields |= FormController.Fields.SubmitButton;
                    break;
            }

            // Validators are themselves FormControlInfo entries, so each adds the flags of its own
            // type, such as RegEx for a RegularExpressionValidator.
            if (objFormControlInfo.Validators.Count > 0)
            {
                FormControlInfo tmpFormControlInfo = null;
                IEnumerator ie = objFormControlInfo.Validators.GetEnumerator();
                while (ie.MoveNext())
                {
                    tmpFormControlInfo = (FormControlInfo)ie.Current;
                    SetFields(tmpFormControlInfo);
                }
            }
        }

        /// <summary>
        /// Returns true when no control element is found at the given row and column of xDoc.
        /// </summary>
        private bool IsCellEmpty(int row, int col)
        {
            bool blnRslt = true;
            XElement cell = null;
            cell = objFormCtl.GetControlElement(xDoc, row.ToString(), col.ToString());
            if (cell != null)
            {
                blnRslt = false;
            }
            return blnRslt;
        }

        /// <summary>
        /// Checks the page layout and returns false, posting a warning for each problem found.
        /// Container sections are read from the stored PageData, while the span checks read the
        /// in-memory xDoc.
        /// </summary>
        private bool ValidateTable(FormInfo objFormInfo)
        {
            bool blnRslt = true;
            int row = 0;
            int cell = 0;
            int rowSpan = 0;
            int colSpan = 0;
            IEnumerable<XElement> controlList = null;
            XDocument xTableDoc = XDocument.Parse(objFormInfo.CurrentPage.PageData);

            controlList = xTableDoc.Root.Elements("Controls").Elements("Control").
                Where(c => c.AttributeExists("SectionType") && System.Convert.ToInt32(c.Attributes("SectionType").First().Value) == (int)SerializableLayout.SectionType.Container);
            // Any container section fails the check at once and skips the span checks.
            if (controlList.Count() > 0)
            {
                blnRslt = false;
                Skin.AddModuleMessage(this.LoaderCtl, Localization.GetString("InvalidTableOperation", this.LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
            }

            if (blnRslt)
            {
                // Every control needs a RowSpan attribute here, since First() throws when it is
                // missing; the AttributeExists tests below don't guard this filter.
                controlList = xDoc.Root.Elements("Controls").Elements("Control").
                    Where(c => System.Convert.ToInt32(c.Attributes("RowSpan").First().Value) > 1);
                foreach (XElement ctlNode in controlList)
                {
                    // row and rowSpan are reset for each control, so a missing attribute counts as
                    // 0 rather than the previous control's value.
                    row = 0;
                    rowSpan = 0;
                    if (ctlNode.AttributeExists("TableRow"))
                    {
                        row = System.Convert.ToInt32(ctlNode.Attributes("TableRow").First().Value);
                    }
                    if (ctlNode.AttributeExists("RowSpan"))
                    {
                        rowSpan = System.Convert.ToInt32(ctlNode.Attributes("RowSpan").First().Value);
                    }
                    // The last row covered is row + rowSpan - 1. Example: row 3 with span 2 in a
                    // 3-row table reaches row 4 and fails. Each offending control adds its own
                    // warning.
                    if ((row + rowSpan - 1) > objFormInfo.CurrentPage.TableRows)
                    {
                        blnRslt = false;
                        Skin.AddModuleMessage(this.LoaderCtl, Localization.GetString("InvalidRowSpanOperation", this.LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                    }
                }
            }

            // Column spans are checked only if every row span passed, using the same last-cell
            // rule against TableColumns.
            if (blnRslt)
            {
                controlList = xDoc.Root.Elements("Controls").Elements("Control").
                        Where(c => System.Convert.ToInt32(c.Attributes("ColSpan").First().Value) > 1);
                foreach (XElement ctlNode in controlList)
                {
                    cell = 0;
                    colSpan = 0;
                    if (ctlNode.AttributeExists("TableCol"))
                    {
                        cell = System.Convert.ToInt32(ctlNode.Attributes("TableCol").First().Value);
                    }
                    if (ctlNode.AttributeExists("ColSpan"))
                    {
                        colSpan = System.Convert.ToInt32(ctlNode.Attributes("ColSpan").First().Value);
                    }
                    if ((cell + colSpan - 1) > objFormInfo.CurrentPage.TableColumns)
                    {
                        blnRslt = false;
                        Skin.AddModuleMessage(this.LoaderCtl, Localization.GetString("InvalidColSpanOperation", this.LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                    }
                }
            }

            return blnRslt;
        }

        /// <summary>
        /// Returns false with a warning when more than selCount items are marked selected. With the
        /// default of 0, any selected item fails; with 1, two selected items fail. A control
        /// missing from xDoc returns false with no warning.
        /// </summary>
        private bool ValidateDropdownList(FormControlInfo objFormControlInfo, int selCount = 0)
        {
            bool blnRslt = false;
            IEnumerable<XElement> controlList = null;
            XElement formControlElement = null;

            formControlElement = objFormCtl.GetControlElement(xDoc, objFormControlInfo.ID);
            if (formControlElement != null)
            {
                blnRslt = true;
                controlList = formControlElement.Elements("ListItems").Elements("ListItem").
                    Where(e => System.Convert.ToBoolean(e.Attributes("Selected").First().Value));
                if (controlList.Count() > selCount)
                {
                    blnRslt = false;
                    Skin.AddModuleMessage(this.LoaderCtl, Localization.GetString("InvalidDropdownOperation", this.LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                }
            }
            return blnRslt;
        }

        /// <summary>
        /// Swaps the list item at index with its neighbour above or below, in the control at the
        /// current location. Returns false only when the item is already first while moving up or
        /// last while moving down. No stored location, no control or fewer than two items leave
        /// everything unchanged and return true.
        /// </summary>
        private bool ChangeListItemPosition(bool moveUp, int index)
        {
            bool result = true;
            XElement formControlNode = null;
            IEnumerable<XElement> controlList = null;
            XElement curControlNode = null;
            XElement tmpControlNode = null;

            if (ViewState["ControlLocation"] != null)
            {
                formControlNode = GetFormControlNode(oCtlLoc.Row.ToString(),oCtlLoc.Col.ToString());
                if (formControlNode != null)
                {
                    controlList = formControlNode.Elements("ListItems").Elements("ListItem");
                    if (controlList.Count() > 1)
                    {
                        // An index past the end makes ElementAt throw.
                        curControlNode = controlList.ElementAt(index);
                        if (moveUp)
                        {
                            if (index > 0)
                            {
                                tmpControlNode = controlList.ElementAt(index - 1);
                            }
                            else
                            {
                                result = false;
                            }
                        }
                        else
                        {
                            if (index < (controlList.Count() - 1))
                            {
                                tmpControlNode = controlList.ElementAt(index + 1);
                            }
                            else
                            {
                                result = false;
                            }
                        }
                        // Only the Text, Value and Selected attributes are exchanged, and the
                        // elements stay in place, so any other attributes stay with the position.
                        // The change lives only in xDoc until SaveFormDefinition runs.
                        if (curControlNode != null && tmpControlNode != null)
                        {
                            string tmpText = curControlNode.Attributes("Text").First().Value;
                            string tmpValue = curControlNode.Attributes("Value").First().Value;
                            string tmpSelected = curControlNode.Attributes("Selected").First().Value;

                            curControlNode.Attributes("Text").First().Value = tmpControlNode.Attributes("Text").First().Value;
                            curControlNode.Attributes("Value").First().Value = tmpControlNode.Attributes("Value").First().Value;
                            curControlNode.Attributes("Selected").First().Value = tmpControlNode.Attributes("Selected").First().Value;

                            tmpControlNode.Attributes("Text").First().Value = tmpText;
                            tmpControlNode.Attributes("Value").First().Value = tmpValue;
                            tmpControlNode.Attributes("Selected").First().Value = tmpSelected;
                        }
                    }
                }
            }
            return result;
        }
    }
}
