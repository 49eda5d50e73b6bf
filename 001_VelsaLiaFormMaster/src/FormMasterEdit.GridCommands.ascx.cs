/*
 * Partial class code-behind for the form editor's two inline grids: one edits the list items of
 * the selected form control, the other edits that control's validators. Each command handler first
 * validates the page and needs a stored control location. It then writes the current control
 * settings into the form definition held in xDoc, creating the control from the selected type if
 * needed, and saves. Only after that does it run the grid command. Edit mode disables the main
 * update and cancel buttons (and, for list items, the type list) until Update or Cancel restores
 * them. Handlers finish by rebinding through BindControlForm.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins.Controls;
using VelsaLia.FormMaster.Business;
using System.Text.RegularExpressions;
using DotNetNuke.UI.Skins;
using DotNetNuke.Services.Exceptions;

namespace VelsaLia.FormMaster
{
    public partial class FormMasterEdit : PortalModuleBase
    {
        /// <summary>
        /// Handles every row, footer and header command of the list-item grid. It works on the
        /// control at the current location, so the control's own settings are saved before any list
        /// item is touched.
        /// </summary>
        protected void dgListItems_ItemCommand(object source, DataGridCommandEventArgs e)
        {
            // Validation runs first; if any validator on the page fails, the command is ignored
            // and nothing is saved.
            Page.Validate();
            if (Page.IsValid)
            {
                FormControlInfo objFormControlInfo = null;
                string commandName = string.Empty;
                try
                {
                    // The command name is read from the button itself. Only ImageButton and
                    // LinkButton sources are recognised; any other source leaves commandName
                    // empty, so no case in the switch below matches.
                    string sourceType = e.CommandSource.GetType().ToString();
                    switch (sourceType)
                    {
                        case ("System.Web.UI.WebControls.ImageButton"):
                            commandName = ((ImageButton)e.CommandSource).CommandName;
                            break;
                        case ("System.Web.UI.WebControls.LinkButton"):
                            commandName = ((LinkButton)e.CommandSource).CommandName;
                            break;
                    }

                    // Without a stored control location there is nothing to attach list items to.
                    // The handler shows a red error and returns before any command runs or the
                    // grid is rebound.
                    if (ViewState["ControlLocation"] != null)
                    {
                        // Looks up the control at the stored row and column. Both are passed as
                        // strings, matching how AddControl receives them below.
                        objFormControlInfo = GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
                        if (objFormControlInfo == null)
                        {
                            // No control exists at that cell yet, so one is created from the type
                            // chosen in lstType. This lets a list item be added to a control that
                            // has never been saved.
                            objFormControlInfo = objFormCtl.AddControl(xDoc, ((int.Parse(lstType.SelectedItem.Value)).ToEnum<ControlType>()), oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
                        }
                        // The control's fields from the edit panel are copied in and persisted
                        // first. A later SaveFormDefinition in a command case then writes a
                        // definition that already holds those settings.
                        FillFormControlInfo(objFormControlInfo);
                        objFormCtl.UpdateControlValues(xDoc, objFormControlInfo);
                        SaveFormDefinition();
                    }
                    else
                    {
                        Skin.AddModuleMessage(LoaderCtl, Localization.GetString("ControlLocation.Error"),
                            ModuleMessage.ModuleMessageType.RedError);
                        return;
                    }

                    // Command names are matched case-sensitively, so the move buttons must use
                    // lowercase "up" and "down" while the others are capitalised.
                    switch (commandName)
                    {
                        case "Edit":
                            if (ViewState["ControlLocation"] != null)
                            {
                                if (objFormControlInfo != null)
                                {
                                    // Enters inline edit mode for the clicked row. The footer
                                    // insert row is hidden and the main update, cancel and type
                                    // controls are disabled until Update or Cancel turns them back
                                    // on.
                                    dgListItems.EditItemIndex = e.Item.ItemIndex;
                                    dgListItems.ShowFooter = false;
                                    cmdControlUpdate.Enabled = false;
                                    cmdCancel.Enabled = false;
                                    lstType.Enabled = false;
                                }
                            }
                            break;
                        case ("Delete"):
                            // The grid row index is passed as the item's position, so grid rows
                            // and stored list items must stay in the same order.
                            int itemIndex = e.Item.ItemIndex;
                            if (objFormControlInfo != null)
                            {
                                // Removes the item at that position from the control in xDoc;
                                // SaveFormDefinition then persists the change.
                                objFormCtl.DeleteListItem(xDoc, objFormControlInfo, itemIndex);
                                SaveFormDefinition();
                            }

                            Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, ModuleMessage.ModuleMessageType.GreenSuccess);

                            break;
                        case ("DeleteAll"):
                            if (objFormControlInfo != null)
                            {
                                // Clears every list item of the control in one call, then persists
                                // the definition.
                                objFormCtl.DeleteAllListItems(xDoc, objFormControlInfo);
                                SaveFormDefinition();
                            }

                            Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, ModuleMessage.ModuleMessageType.GreenSuccess);

                            break;
                        case ("Update"):
                            int editIndex = e.Item.ItemIndex;
                            // The edit template's controls are read by position: each cell's
                            // second child control (index 1) is taken as the category list, value
                            // box, text box and default checkbox, in cells 0 to 3. Reordering the
                            // template columns or their child controls breaks these casts.
                            string ddItemCategory = ((DropDownList)e.Item.Cells[0].Controls[1]).SelectedValue;
                            string txtItemValue = ((TextBox)e.Item.Cells[1].Controls[1]).Text;
                            string txtItemText = ((TextBox)e.Item.Cells[2].Controls[1]).Text;
                            bool chkIsDefault = ((CheckBox)e.Item.Cells[3].Controls[1]).Checked;
                            // An empty value rejects the edit with a yellow warning and leaves the
                            // row in edit mode; an empty display text is accepted as is here,
                            // unlike on insert.
                            if (txtItemValue != string.Empty)
                            {
                                // Making an item the default in a drop-down list needs an extra
                                // check. When ValidateDropdownList returns false, the break leaves
                                // the switch, so nothing is saved and the row stays in edit mode,
                                // although the grid is still rebound below.
                                if (chkIsDefault == true && objFormControlInfo.Type == ControlType.DropDownList)
                                {
                                    if (!ValidateDropdownList(objFormControlInfo, 0))
                                        break;
                                }
                                if (objFormControlInfo != null)
                                {
                                    objFormCtl.UpdateListItem(xDoc, objFormControlInfo, ddItemCategory, txtItemValue, txtItemText, chkIsDefault, editIndex);
                                    SaveFormDefinition();
                                }
                                // After a successful update the grid leaves edit mode. The footer
                                // and the controls disabled by Edit are restored, mirroring the
                                // Cancel case.
                                dgListItems.EditItemIndex = -1;
                                dgListItems.ShowFooter = true;
                                cmdControlUpdate.Enabled = true;
                                cmdCancel.Enabled = true;
                                lstType.Enabled = true;
                                Skin.AddModuleMessage(LoaderCtl, strOperationSuccess,
                                    ModuleMessage.ModuleMessageType.GreenSuccess);
                            }
                            else
                            {
                                Skin.AddModuleMessage(LoaderCtl, Localization.GetString("ListItemDataErrror", LocalResourceFile),
                                    ModuleMessage.ModuleMessageType.YellowWarning);
                            }
                            break;
                        case ("Insert"):
                            string ddNewItemCategory = "";
                            // The footer insert row uses the same cell layout as the edit row:
                            // cells 0 to 3, each holding its input at child index 1.
                            ddNewItemCategory = ((DropDownList)e.Item.Cells[0].Controls[1]).SelectedValue;
                            string txtNewItemValue = ((TextBox)e.Item.Cells[1].Controls[1]).Text;
                            string txtNewItemText = ((TextBox)e.Item.Cells[2].Controls[1]).Text;
                            bool chkNewIsDefault = ((CheckBox)e.Item.Cells[3].Controls[1]).Checked;
                            if (txtNewItemValue != string.Empty)
                            {
                                // A blank display text falls back to the value. For example, value
                                // "US" with empty text is stored with text "US".
                                if (txtNewItemText == string.Empty)
                                {
                                    txtNewItemText = txtNewItemValue;
                                }
                                // Applies the same default-item check as Update; a rejection exits
                                // the switch before AddListItem, so the new item is not added.
                                if (chkNewIsDefault == true && objFormControlInfo.Type == ControlType.DropDownList)
                                {
                                    if (!ValidateDropdownList(objFormControlInfo, 0))
                                        break;
                                }
                                if (objFormControlInfo != null)
                                {
                                    objFormCtl.AddListItem(xDoc, objFormControlInfo, ddNewItemCategory, txtNewItemValue, txtNewItemText, chkNewIsDefault);
                                    SaveFormDefinition();
                                }
                                Skin.AddModuleMessage(LoaderCtl, strOperationSuccess,
                                    ModuleMessage.ModuleMessageType.GreenSuccess);
                            }
                            else
                            {
                                Skin.AddModuleMessage(LoaderCtl, Localization.GetString("ListItemDataErrror",LocalResourceFile),
                                    ModuleMessage.ModuleMessageType.YellowWarning);
                            }
                            break;
                        // Cancel discards the row's edits and only restores the grid and buttons.
                        // The control settings saved at the top of the handler stay saved.
                        case ("Cancel"):
                            dgListItems.ShowFooter = true;
                            dgListItems.EditItemIndex = -1;
                            cmdControlUpdate.Enabled = true;
                            cmdCancel.Enabled = true;
                            lstType.Enabled = true;
                            break;
                        // Moves the clicked item one place toward the top. ChangeListItemPosition
                        // reports false when the move can't be made, and a yellow warning is shown
                        // instead of saving.
                        case ("up"):
                            if (ViewState["ControlLocation"] != null)
                            {
                                if (ChangeListItemPosition(true, e.Item.ItemIndex))
                                {
                                    SaveFormDefinition();
                                    Skin.AddModuleMessage(LoaderCtl, strOperationSuccess,
                                        ModuleMessage.ModuleMessageType.GreenSuccess);
                                }
                                else
                                {
                                    Skin.AddModuleMessage(LoaderCtl, Localization.GetString("MoveListItemErrror", LocalResourceFile),
                                        ModuleMessage.ModuleMessageType.YellowWarning);
                                }
                            }
                            break;
                        // Moves the clicked item one place toward the bottom, with the same
                        // save-or-warn handling as "up".
                        case ("down"):
                            if (ViewState["ControlLocation"] != null)
                            {
                                if (ChangeListItemPosition(false, e.Item.ItemIndex))
                                {
                                    SaveFormDefinition();
                                    Skin.AddModuleMessage(LoaderCtl, strOperationSuccess,
                                        ModuleMessage.ModuleMessageType.GreenSuccess);
                                }
                                else
                                {
                                    Skin.AddModuleMessage(LoaderCtl, Localization.GetString("MoveListItemErrror", LocalResourceFile),
                                        ModuleMessage.ModuleMessageType.YellowWarning);
                                }
                            }
                            break;
                    }

                    // The bFormChange flag is set before BindControlForm rebinds the panel and
                    // both grids from the updated definition.
                    if (ViewState["ControlLocation"] != null)
                    {
                        bFormChange = true;
                        BindControlForm();
                    }
                }
                catch (Exception ex)
                {
                    // Any other exception, including a failed int.Parse of lstType or a bad cast
                    // of a template control, is passed to the platform's module exception handling
                    // instead of propagating.
                    Exceptions.ProcessModuleLoadException(LoaderCtl, ex);
                }
            }
        }

        /// <summary>
        /// Runs for each row as the list-item grid binds. It attaches delete confirmations and
        /// fills the category drop-downs from the parent control's items.
        /// </summary>
        protected void dgListItems_ItemDataBound(Object sender, DataGridItemEventArgs e)
        {
            WebControl oCmd;

            //Delete button show warning
            oCmd = (WebControl)e.Item.FindControl("cmdDeleteListItem");
            // FindControl returns null on rows without this button (header, footer, or a row in
            // edit mode), so the attribute is only added where the button exists.
            if (oCmd != null)
            {
                // The browser's confirm dialog returns false on Cancel. Returning that from
                // onclick stops the postback, so the delete command never reaches the server.
                oCmd.Attributes.Add("onclick", "javascript:return confirm('" + Localization.GetString("DeleteItemMessage", LocalResourceFile) + "');");
            }

            //Delete all button show warning
            oCmd = (WebControl)e.Item.FindControl("cmdDeleteAllListItems");
            if (oCmd != null)
            {
                oCmd.Attributes.Add("onclick", "javascript:return confirm('" + Localization.GetString("DeleteAllItemsMessage", LocalResourceFile) + "');");
            }

            // For a child list, each item carries a category taken from the parent control's item
            // values. Only the row currently in edit mode gets the category drop-down.
            if (_objFormControlInfo.IsChildList)
            {
                FormControlInfo parentFormControlInfo = objFormCtl.GetFormControlInfo(_objFormControlInfo.ParentControlID);
                // EditItemIndex is -1 when no row is being edited, so this check skips the parent
                // lookup's use on every normal bind.
                if (dgListItems.EditItemIndex > -1)
                {
                    if (dgListItems.EditItemIndex == e.Item.ItemIndex)
                    {
                        DropDownList lstCategory = (DropDownList)e.Item.FindControl("lstCategory");
                        if (lstCategory != null && parentFormControlInfo != null)
                        {
                            lstCategory.DataSource = parentFormControlInfo.ListItems;
                            lstCategory.DataBind();
                            FMListItem itemData = (FMListItem)e.Item.DataItem;
                            // Pre-selects the item's stored category. If no parent item has that
                            // value, FindByValue yields null, IndexOf returns -1 and the selection
                            // is cleared.
                            lstCategory.SelectedIndex = lstCategory.Items.IndexOf(lstCategory.Items.FindByValue(itemData.Category));
                        }
                    }
                }
            }

            // The footer is the insert row. When CascadingList is set, its new-category list is
            // filled with the parent control's items so new entries can be tied to a parent value.
            if (e.Item.ItemType == ListItemType.Footer)
            {

                if (_objFormControlInfo.CascadingList)
                {
                    FormControlInfo parentFormControlInfo = objFormCtl.GetFormControlInfo(_objFormControlInfo.ParentControlID);
                    DropDownList lstNewCategory = (DropDownList)e.Item.FindControl("lstNewCategory");
                    if (lstNewCategory != null && parentFormControlInfo != null)
                    {
                        lstNewCategory.DataSource = parentFormControlInfo.ListItems;
                        lstNewCategory.DataBind();
                    }
                }

            }
        }

        /// <summary>
        /// Handles the validator grid's commands for the control at the current location. It
        /// follows the same pattern as the list-item handler: save the control first, then run the
        /// command, then rebind.
        /// </summary>
        protected void dgValidators_ItemCommand(object source, DataGridCommandEventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                FormControlInfo objFormControlInfo = null;
                string commandName = null;
                try
                {
                    // Requires a stored control location just as the list-item handler does;
                    // without it a red error is shown and the handler returns before binding.
                    if (ViewState["ControlLocation"] != null)
                    {
                        objFormControlInfo = GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());

                        if (objFormControlInfo == null)
                        {
                            // Creates the control from lstType when the cell is still empty, so a
                            // validator always has a control to belong to.
                            objFormControlInfo = objFormCtl.AddControl(xDoc, ((int.Parse(lstType.SelectedItem.Value)).ToEnum<ControlType>()), oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
                        }
                        FillFormControlInfo(objFormControlInfo);
                        objFormCtl.UpdateControlValues(xDoc, objFormControlInfo);
                        SaveFormDefinition();
                    }
                    else
                    {
                        Skin.AddModuleMessage(LoaderCtl, Localization.GetString("ControlLocation.Error"),
                           ModuleMessage.ModuleMessageType.RedError);
                        return;
                    }


                    // The source is cast directly to LinkButton. A command raised from any other
                    // button type throws here and is handled by the general catch.
                    commandName = ((LinkButton)(e.CommandSource)).CommandName;
                    switch (commandName)
                    {
                        case "Edit":
                            string strCurValidatorType = string.Empty;
                            ControlType oValType = ControlType.None;
                            Label lblVal = (Label)e.Item.FindControl("ValTypeValue");
                            if (lblVal != null)
                            {
                                strCurValidatorType = lblVal.Text;

                            }
                            // Maps the row's validator-type label back to a ControlType by
                            // comparing it with the enum names. For example, the text
                            // "CompareValidator" gives ControlType.CompareValidator; any text
                            // matching none of the four names leaves ControlType.None.
                            if (strCurValidatorType == (ControlType.RequiredFieldValidator).ToString())
                                oValType = ControlType.RequiredFieldValidator;
                            else if (strCurValidatorType == (ControlType.RegularExpressionValidator).ToString())
                                oValType = ControlType.RegularExpressionValidator;
                            else if (strCurValidatorType == (ControlType.CompareValidator).ToString())
                                oValType = ControlType.CompareValidator;
                            else if (strCurValidatorType == (ControlType.ChkListValidator).ToString())
                                oValType = ControlType.ChkListValidator;

                            if (objFormControlInfo != null)
                            {
                                // The validator being edited is kept in the
                                // objCurValidatorControlInfo field, which outlives this handler.
                                objCurValidatorControlInfo = objFormCtl.GetValidatorControlInfo(xDoc, objFormControlInfo, oValType);
                            }
                            // Puts the row into edit mode, hides the insert footer and disables
                            // the main buttons until Update or Cancel.
                            dgValidators.EditItemIndex = e.Item.ItemIndex;
                            dgValidators.ShowFooter = false;
                            cmdControlUpdate.Enabled = false;
                            cmdCancel.Enabled = false;
                            break;

                        case "Delete":
                            Label lblValDelete = null;
                            string strValDelValType = "";
                            ControlType oValDelType = ControlType.None;
                            // Delete identifies the validator by the same label-to-type mapping as
                            // Edit, so a control holds at most one validator per type as far as
                            // this lookup is concerned.
                            lblValDelete = (Label)e.Item.FindControl("ValTypeValue");
                            if (lblValDelete != null)
                            {
                                strValDelValType = lblValDelete.Text;
                            }
                            if (strValDelValType == (ControlType.RequiredFieldValidator).ToString())
                                oValDelType = ControlType.RequiredFieldValidator;
                            else if (strValDelValType == (ControlType.RegularExpressionValidator).ToString())
                                oValDelType = ControlType.RegularExpressionValidator;
                            else if (strValDelValType == (ControlType.CompareValidator).ToString())
                                oValDelType = ControlType.CompareValidator;
                            else if (strValDelValType == (ControlType.ChkListValidator).ToString())
                                oValDelType = ControlType.ChkListValidator;

                            if (objFormControlInfo != null)
                            {
                                // Removes the validator of that type from the control in xDoc and
                                // persists the definition.
                                objFormCtl.DeleteValidatorControl(xDoc, objFormControlInfo, oValDelType);
                                SaveFormDefinition();
                            }

                            Skin.AddModuleMessage(LoaderCtl, strOperationSuccess,
                                ModuleMessage.ModuleMessageType.GreenSuccess);

                            break;

                        case "Update":
                            FormControlInfo objValFormControlInfo = null;
                            Label lblEValType = null;
                            string strEValType = "";
                            ControlType oEditValType = ControlType.None;
                            WebControl oEditControl = null;


                            // In edit mode the type is read from a separate label,
                            // EditValTypeValue, in the edit template rather than ValTypeValue.
                            lblEValType = (Label)e.Item.FindControl("EditValTypeValue");
                            if (lblEValType != null)
                            {
                                strEValType = lblEValType.Text;
                            }
                            if (strEValType == (ControlType.RequiredFieldValidator).ToString())
                                oEditValType = ControlType.RequiredFieldValidator;
                            else if (strEValType == (ControlType.RegularExpressionValidator).ToString())
                                oEditValType = ControlType.RegularExpressionValidator;
                            else if (strEValType == (ControlType.CompareValidator).ToString())
                                oEditValType = ControlType.CompareValidator;
                            else if (strEValType == (ControlType.ChkListValidator).ToString())
                                oEditValType = ControlType.ChkListValidator;

                            // Fetches the stored validator of that type. If none is found, the
                            // else branch below shows a yellow failure message and nothing is
                            // saved.
                            if (objFormControlInfo != null)
                            {
                                objValFormControlInfo = objFormCtl.GetValidatorControlInfo(xDoc, objFormControlInfo, oEditValType);
                            }

                            if (objValFormControlInfo != null)
                            {
                                oEditControl = (WebControl)e.Item.FindControl("EditValErrMsgValue");
                                if (oEditControl != null)
                                {
                                    // The error message, CSS class and focus flag are common to
                                    // all validator types, so they are copied before the
                                    // type-specific fields.
                                    objValFormControlInfo.ErrorMessage = ((TextBox)oEditControl).Text;

                                    // A blank error message is replaced with a fixed default, so a
                                    // saved validator always has message text.
                                    if (objValFormControlInfo.ErrorMessage == string.Empty)
                                        objValFormControlInfo.ErrorMessage = "A value is required";
                                }
                                oEditControl = (WebControl)e.Item.FindControl("EditClassValErrValue");
                                if (oEditControl != null)
                                {
                                    objValFormControlInfo.CssClass = ((TextBox)oEditControl).Text;

                                }
                                oEditControl = (WebControl)e.Item.FindControl("EditSetFocusOnError");
                                if (oEditControl != null)
                                {
                                    objValFormControlInfo.SetFocusOnError = ((CheckBox)oEditControl).Checked;
                                }

                                // Only the fields that belong to the validator's own type are
                                // read. Edit-template controls for other types are ignored even if
                                // present.
                                switch (objValFormControlInfo.Type)
                                {
                                    case ControlType.RequiredFieldValidator:
                                        oEditControl = (WebControl)e.Item.FindControl("EditInitValValue");
                                        if (oEditControl != null)
                                        {
                                            objValFormControlInfo.InitialValue = ((TextBox)oEditControl).Text;
                                        }
                                        break;
                                    case ControlType.ChkListValidator:
                                        oEditControl = (WebControl)e.Item.FindControl("EditMinCheckedValue");
                                        if (oEditControl != null)
                                        {
                                            // Minimum and maximum checked counts are parsed with
                                            // int.Parse. Blank or non-numeric text throws a
                                            // FormatException, which is handled by the general
                                            // catch and nothing is saved.
                                            objValFormControlInfo.MinChecked = int.Parse(((TextBox)oEditControl).Text);
                                        }
                                        oEditControl = (WebControl)e.Item.FindControl("EditMaxCheckedValue");
                                        if (oEditControl != null)
                                        {
                                            objValFormControlInfo.MaxChecked = int.Parse(((TextBox)oEditControl).Text);
                                        }
                                        break;
                                    case ControlType.RegularExpressionValidator:
                                        oEditControl = (WebControl)e.Item.FindControl("EditLstRegEx");
                                        if (oEditControl != null)
                                        {
                                            // A drop-down value of "0" means no preset expression
                                            // was picked. Any other value is a preset pattern that
                                            // is used directly.
                                            if (((DropDownList)oEditControl).SelectedValue != "0")
                                            {
                                                objValFormControlInfo.ValidationExpression = ((DropDownList)oEditControl).SelectedValue;
                                                // This break leaves the type switch, so when a
                                                // preset is chosen the custom expression text box is
                                                // not read at all.
                                                break;
                                            }
                                        }
                                        oEditControl = (WebControl)e.Item.FindControl("EditRegexValue");
                                        if (oEditControl != null)
                                        {
                                            try
                                            {
                                                // Building a Regex object only checks that the
                                                // custom pattern parses; the object itself is
                                                // discarded.
                                                Regex regex = new Regex(((TextBox)oEditControl).Text);
                                            }
                                            catch (Exception ex)
                                            {
                                                Skin.AddModuleMessage(LoaderCtl, ex.Message, ModuleMessage.ModuleMessageType.RedError);
                                                // An invalid pattern shows the parser's message and
                                                // returns at once. The validator is not updated, the
                                                // definition is not saved, and the grid is not
                                                // rebound, so no part of the edit is applied.
                                                return;
                                            }
                                            objValFormControlInfo.ValidationExpression = ((TextBox)oEditControl).Text;
                                        }
                                        break;
                                    case ControlType.CompareValidator:
                                        oEditControl = (WebControl)e.Item.FindControl("EditLstControlToCompare");
                                        if (oEditControl != null)
                                        {
                                            // As with the regex presets, "0" stands for no
                                            // selection here and is stored as an empty
                                            // ControlToCompare.
                                            if (((DropDownList)oEditControl).SelectedValue != "0")
                                            {
                                                objValFormControlInfo.ControlToCompare = ((DropDownList)oEditControl).SelectedValue;
                                            }
                                            else
                                            {
                                                objValFormControlInfo.ControlToCompare = "";
                                            }
                                        }

                                        oEditControl = (WebControl)e.Item.FindControl("EditOperatorValue");
                                        if (oEditControl != null)
                                        {
                                            // The operator and data-type drop-downs carry the
                                            // enum's integer values. Their selected values are
                                            // parsed and converted with ToEnum to the standard
                                            // validation enums.
                                            objValFormControlInfo.Operator = ((int.Parse(((DropDownList)oEditControl).SelectedValue)).ToEnum<System.Web.UI.WebControls.ValidationCompareOperator>());
                                        }

                                        oEditControl = (WebControl)e.Item.FindControl("EditValDataTypeValue");
                                        if (oEditControl != null)
                                        {
                                            objValFormControlInfo.ValDataType = ((int.Parse(((DropDownList)oEditControl).SelectedValue)).ToEnum<System.Web.UI.WebControls.ValidationDataType>());
                                        }

                                        oEditControl = (WebControl)e.Item.FindControl("EditValueToCompareValue");
                                        if (oEditControl != null)
                                        {
                                            objValFormControlInfo.ValueToCompare = ((TextBox)oEditControl).Text;
                                        }

                                        // A non-empty compare value is test-parsed with the chosen
                                        // data type so a value the validator could never compare
                                        // is rejected. The String type is not checked.
                                        if (objValFormControlInfo.ValueToCompare != string.Empty)
                                        {
                                            try
                                            {
                                                switch (objValFormControlInfo.ValDataType)
                                                {
                                                    case (ValidationDataType.Double):
                                                        // Parse calls without a format provider use the
                                                        // server's current culture. For example, with the
                                                        // Integer type, "12.5" fails int.Parse and takes the
                                                        // catch path.
                                                        double d = Double.Parse(objValFormControlInfo.ValueToCompare);
                                                        break;
                                                    case (ValidationDataType.Currency):
                                                        decimal Dec = Decimal.Parse(objValFormControlInfo.ValueToCompare);
                                                        break;
                                                    case (ValidationDataType.Date):
                                                        DateTime dt = DateTime.Parse(objValFormControlInfo.ValueToCompare);
                                                        break;
                                                    case (ValidationDataType.Integer):
                                                        int i = int.Parse(objValFormControlInfo.ValueToCompare);
                                                        break;
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                // The parse failure is rethrown as an
                                                // ArgumentException. The outer catch turns it into
                                                // the localized invalid compare-value warning, and
                                                // because this happens before UpdateControlValues
                                                // nothing is saved.
                                                throw new ArgumentException(ex.Message);
                                            }
                                        }

                                        break;
                                    case ControlType.ListBox:
                                        break;
                                }

                                // The edited validator is written back into xDoc and persisted.
                                // The grid then leaves edit mode and the main buttons are enabled
                                // again.
                                objFormCtl.UpdateControlValues(xDoc, objValFormControlInfo);
                                SaveFormDefinition();
                                dgValidators.EditItemIndex = -1;
                                dgValidators.ShowFooter = true;
                                cmdControlUpdate.Enabled = true;
                                cmdCancel.Enabled = true;


                                Skin.AddModuleMessage(LoaderCtl,
                                    strOperationSuccess,
                                    ModuleMessage.ModuleMessageType.GreenSuccess);
                            }
                            else
                            {
                                Skin.AddModuleMessage(LoaderCtl,
                                    Localization.GetString("OperationFail.ErrorMessage", LocalResourceFile),
                                    ModuleMessage.ModuleMessageType.YellowWarning);
                            }
                            break;
                        case "Insert":
                            DropDownList lstNewValType = null;
                            ControlType oNewValType = ControlType.None;
                            // The new validator's type comes from the footer drop-down, whose
                            // values are ControlType integers cast directly to the enum.
                            lstNewValType = (DropDownList)e.Item.Cells[0].FindControl("lstValidatorType");
                            if (lstNewValType != null)
                            {
                                oNewValType = (ControlType)int.Parse(lstNewValType.SelectedValue);
                            }
                            if (objFormControlInfo != null)
                            {
                                // The label and field name are taken from the panel's text boxes
                                // before the validator is added, so the new validator is created
                                // against the control's current values.
                                objFormControlInfo.Label = txtLabel.Text;
                                objFormControlInfo.FieldName = txtFieldName.Text;
                                // AddValidatorControl returns null when it does not add a
                                // validator. In that case the duplicate-validator warning is shown
                                // and nothing further is saved.
                                objCurValidatorControlInfo = objFormCtl.AddValidatorControl(xDoc, objFormControlInfo, oNewValType);
                                if (objCurValidatorControlInfo != null)
                                {
                                    SaveFormDefinition();
                                    // Items.Count is taken before rebinding, so it points at the
                                    // row after the current last one. For example, with two
                                    // existing rows (indices 0 and 1), index 2 opens the newly
                                    // added validator in edit mode once BindControlForm runs.
                                    dgValidators.EditItemIndex = (dgValidators.Items.Count);
                                    cmdControlUpdate.Enabled = false;
                                    cmdCancel.Enabled = false;
                                    dgValidators.ShowFooter = false;
                                }
                                else
                                {
                                    Skin.AddModuleMessage(LoaderCtl, Localization.GetString("DuplicateValidators.ErrorMessage", LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                                }
                            }

                            break;

                        // Cancel leaves edit mode and restores the footer and main buttons without
                        // saving the row's values; the control settings saved at the top remain
                        // saved.
                        case "Cancel":
                            dgValidators.ShowFooter = true;
                            dgValidators.EditItemIndex = -1;
                            cmdControlUpdate.Enabled = true;
                            cmdCancel.Enabled = true;
                            break;
                    }
                    // Unlike the list-item handler, the rebind here runs for every command that
                    // reaches this point, since a missing location has already returned.
                    BindControlForm();
                }
                catch (ArgumentException)
                {
                    // Reached by the rethrown compare-value parse failure. Any other
                    // ArgumentException raised in the try block also ends here, with the same
                    // compare-value warning.
                    Skin.AddModuleMessage(LoaderCtl, Localization.GetString("InvalidValueToCompareValue.ErrorMessage", LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                }
                catch (Exception ex)
                {
                    // Remaining exceptions, such as a failed int.Parse of a checked count or a bad
                    // cast, go to the platform's module exception handling.
                    Exceptions.ProcessModuleLoadException(LoaderCtl, ex);
                }
            }
        }

    }
}
