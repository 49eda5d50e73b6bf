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
        protected void dgListItems_ItemCommand(object source, DataGridCommandEventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                FormControlInfo objFormControlInfo = null;
                string commandName = string.Empty;
                try
                {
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

                    if (ViewState["ControlLocation"] != null)
                    {
                        objFormControlInfo = GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
                        if (objFormControlInfo == null)
                        {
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

                    switch (commandName)
                    {
                        case "Edit":
                            if (ViewState["ControlLocation"] != null)
                            {
                                if (objFormControlInfo != null)
                                {
                                    dgListItems.EditItemIndex = e.Item.ItemIndex;
                                    dgListItems.ShowFooter = false;
                                    cmdControlUpdate.Enabled = false;
                                    cmdCancel.Enabled = false;
                                    lstType.Enabled = false;
                                }
                            }
                            break;
                        case ("Delete"):
                            int itemIndex = e.Item.ItemIndex;
                            if (objFormControlInfo != null)
                            {
                                objFormCtl.DeleteListItem(xDoc, objFormControlInfo, itemIndex);
                                SaveFormDefinition();
                            }

                            Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, ModuleMessage.ModuleMessageType.GreenSuccess);

                            break;
                        case ("DeleteAll"):
                            if (objFormControlInfo != null)
                            {
                                objFormCtl.DeleteAllListItems(xDoc, objFormControlInfo);
                                SaveFormDefinition();
                            }

                            Skin.AddModuleMessage(LoaderCtl, strOperationSuccess, ModuleMessage.ModuleMessageType.GreenSuccess);

                            break;
                        case ("Update"):
                            int editIndex = e.Item.ItemIndex;
                            string ddItemCategory = ((DropDownList)e.Item.Cells[0].Controls[1]).SelectedValue;
                            string txtItemValue = ((TextBox)e.Item.Cells[1].Controls[1]).Text;
                            string txtItemText = ((TextBox)e.Item.Cells[2].Controls[1]).Text;
                            bool chkIsDefault = ((CheckBox)e.Item.Cells[3].Controls[1]).Checked;
                            if (txtItemValue != string.Empty)
                            {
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
                            ddNewItemCategory = ((DropDownList)e.Item.Cells[0].Controls[1]).SelectedValue;
                            string txtNewItemValue = ((TextBox)e.Item.Cells[1].Controls[1]).Text;
                            string txtNewItemText = ((TextBox)e.Item.Cells[2].Controls[1]).Text;
                            bool chkNewIsDefault = ((CheckBox)e.Item.Cells[3].Controls[1]).Checked;
                            if (txtNewItemValue != string.Empty)
                            {
                                if (txtNewItemText == string.Empty)
                                {
                                    txtNewItemText = txtNewItemValue;
                                }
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
                        case ("Cancel"):
                            dgListItems.ShowFooter = true;
                            dgListItems.EditItemIndex = -1;
                            cmdControlUpdate.Enabled = true;
                            cmdCancel.Enabled = true;
                            lstType.Enabled = true;
                            break;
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

                    if (ViewState["ControlLocation"] != null)
                    {
                        bFormChange = true;
                        BindControlForm();
                    }
                }
                catch (Exception ex)
                {
                    Exceptions.ProcessModuleLoadException(LoaderCtl, ex);
                }
            }
        }

        protected void dgListItems_ItemDataBound(Object sender, DataGridItemEventArgs e)
        {
            WebControl oCmd;

            //Delete button show warning
            oCmd = (WebControl)e.Item.FindControl("cmdDeleteListItem");
            if (oCmd != null)
            {
                oCmd.Attributes.Add("onclick", "javascript:return confirm('" + Localization.GetString("DeleteItemMessage", LocalResourceFile) + "');");
            }

            //Delete all button show warning
            oCmd = (WebControl)e.Item.FindControl("cmdDeleteAllListItems");
            if (oCmd != null)
            {
                oCmd.Attributes.Add("onclick", "javascript:return confirm('" + Localization.GetString("DeleteAllItemsMessage", LocalResourceFile) + "');");
            }

            if (_objFormControlInfo.IsChildList)
            {
                FormControlInfo parentFormControlInfo = objFormCtl.GetFormControlInfo(_objFormControlInfo.ParentControlID);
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
                            lstCategory.SelectedIndex = lstCategory.Items.IndexOf(lstCategory.Items.FindByValue(itemData.Category));
                        }
                    }
                }
            }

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

        protected void dgValidators_ItemCommand(object source, DataGridCommandEventArgs e)
        {
            Page.Validate();
            if (Page.IsValid)
            {
                FormControlInfo objFormControlInfo = null;
                string commandName = null;
                try
                {
                    if (ViewState["ControlLocation"] != null)
                    {
                        objFormControlInfo = GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());

                        if (objFormControlInfo == null)
                        {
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
                                objCurValidatorControlInfo = objFormCtl.GetValidatorControlInfo(xDoc, objFormControlInfo, oValType);
                            }
                            dgValidators.EditItemIndex = e.Item.ItemIndex;
                            dgValidators.ShowFooter = false;
                            cmdControlUpdate.Enabled = false;
                            cmdCancel.Enabled = false;
                            break;

                        case "Delete":
                            Label lblValDelete = null;
                            string strValDelValType = "";
                            ControlType oValDelType = ControlType.None;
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
                                objFormCtl.DeleteValidatorControl(xDoc, objFormControlInfo, oValDelType);
                                SaveFormDefinition();
                            }

                            Skin.AddModuleMessage(LoaderCtl, strOperationSuccess,
                                ModuleMessage.ModuleMessageType.GreenSuccess);

                            break;

                        case "Update":
                            FormControlInfo objVallFormControlInfo = null;
                            Label lblEValType = null;
                            string strEValType = "";
                            ControlType oEditValType = ControlType.None;
                            WebControl oStatus = null;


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

                            if (objFormControlInfo != null)
                            {
                                objVallFormControlInfo = objFormCtl.GetValidatorControlInfo(xDoc, objFormControlInfo, oEditValType);
                            }

                            if (objVallFormControlInfo != null)
                            {
                                oStatus = (WebControl)e.Item.FindControl("EditValErrMsgValue");
                                if (oStatus != null)
                                {
                                    objVallFormControlInfo.ErrorMessage = ((TextBox)oStatus).Text;

                                    if (objVallFormControlInfo.ErrorMessage == string.Empty)
                                        objVallFormControlInfo.ErrorMessage = "A value is required";
                                }
                                oStatus = (WebControl)e.Item.FindControl("EditClassValErrValue");
                                if (oStatus != null)
                                {
                                    objVallFormControlInfo.CssClass = ((TextBox)oStatus).Text;

                                }
                                oStatus = (WebControl)e.Item.FindControl("EditSetFocusOnError");
                                if (oStatus != null)
                                {
                                    objVallFormControlInfo.SetFocusOnError = ((CheckBox)oStatus).Checked;
                                }

                                switch (objVallFormControlInfo.Type)
                                {
                                    case ControlType.RequiredFieldValidator:
                                        oStatus = (WebControl)e.Item.FindControl("EditInitValValue");
                                        if (oStatus != null)
                                        {
                                            objVallFormControlInfo.InitialValue = ((TextBox)oStatus).Text;
                                        }
                                        break;
                                    case ControlType.ChkListValidator:
                                        oStatus = (WebControl)e.Item.FindControl("EditMinCheckedValue");
                                        if (oStatus != null)
                                        {
                                            objVallFormControlInfo.MinChecked = int.Parse(((TextBox)oStatus).Text);
                                        }
                                        oStatus = (WebControl)e.Item.FindControl("EditMaxCheckedValue");
                                        if (oStatus != null)
                                        {
                                            objVallFormControlInfo.MaxChecked = int.Parse(((TextBox)oStatus).Text);
                                        }
                                        break;
                                    case ControlType.RegularExpressionValidator:
                                        oStatus = (WebControl)e.Item.FindControl("EditLstRegEx");
                                        if (oStatus != null)
                                        {
                                            if (((DropDownList)oStatus).SelectedValue != "0")
                                            {
                                                objVallFormControlInfo.ValidationExpression = ((DropDownList)oStatus).SelectedValue;
                                                break;
                                            }
                                        }
                                        oStatus = (WebControl)e.Item.FindControl("EditRegexValue");
                                        if (oStatus != null)
                                        {
                                            try
                                            {
                                                Regex regex = new Regex(((TextBox)oStatus).Text);
                                            }
                                            catch (Exception ex)
                                            {
                                                Skin.AddModuleMessage(LoaderCtl, ex.Message, ModuleMessage.ModuleMessageType.RedError);
                                                return;
                                            }
                                            objVallFormControlInfo.ValidationExpression = ((TextBox)oStatus).Text;
                                        }
                                        break;
                                    case ControlType.CompareValidator:
                                        oStatus = (WebControl)e.Item.FindControl("EditLstControlToCompare");
                                        if (oStatus != null)
                                        {
                                            if (((DropDownList)oStatus).SelectedValue != "0")
                                            {
                                                objVallFormControlInfo.ControlToCompare = ((DropDownList)oStatus).SelectedValue;
                                            }
                                            else
                                            {
                                                objVallFormControlInfo.ControlToCompare = "";
                                            }
                                        }

                                        oStatus = (WebControl)e.Item.FindControl("EditOperatorValue");
                                        if (oStatus != null)
                                        {
                                            objVallFormControlInfo.Operator = ((int.Parse(((DropDownList)oStatus).SelectedValue)).ToEnum<System.Web.UI.WebControls.ValidationCompareOperator>());
                                        }

                                        oStatus = (WebControl)e.Item.FindControl("EditValDataTypeValue");
                                        if (oStatus != null)
                                        {
                                            objVallFormControlInfo.ValDataType = ((int.Parse(((DropDownList)oStatus).SelectedValue)).ToEnum<System.Web.UI.WebControls.ValidationDataType>());
                                        }

                                        oStatus = (WebControl)e.Item.FindControl("EditValueToCompareValue");
                                        if (oStatus != null)
                                        {
                                            objVallFormControlInfo.ValueToCompare = ((TextBox)oStatus).Text;
                                        }

                                        if (objVallFormControlInfo.ValueToCompare != string.Empty)
                                        {
                                            try
                                            {
                                                switch (objVallFormControlInfo.ValDataType)
                                                {
                                                    case (ValidationDataType.Double):
                                                        double d = Double.Parse(objVallFormControlInfo.ValueToCompare);
                                                        break;
                                                    case (ValidationDataType.Currency):
                                                        decimal Dec = Decimal.Parse(objVallFormControlInfo.ValueToCompare);
                                                        break;
                                                    case (ValidationDataType.Date):
                                                        DateTime dt = DateTime.Parse(objVallFormControlInfo.ValueToCompare);
                                                        break;
                                                    case (ValidationDataType.Integer):
                                                        int i = int.Parse(objVallFormControlInfo.ValueToCompare);
                                                        break;
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                throw new ArgumentException(ex.Message);
                                            }
                                        }

                                        break;
                                    case ControlType.ListBox:
                                        break;
                                }

                                objFormCtl.UpdateControlValues(xDoc, objVallFormControlInfo);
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
                            ControlType otmpControlType = ControlType.None;
                            lstNewValType = (DropDownList)e.Item.Cells[0].FindControl("lstValidatorType");
                            if (lstNewValType != null)
                            {
                                otmpControlType = (ControlType)int.Parse(lstNewValType.SelectedValue);
                            }
                            if (objFormControlInfo != null)
                            {
                                objFormControlInfo.Label = txtLabel.Text;
                                objFormControlInfo.FieldName = txtFieldName.Text;
                                objCurValidatorControlInfo = objFormCtl.AddValidatorControl(xDoc, objFormControlInfo, otmpControlType);
                                if (objCurValidatorControlInfo != null)
                                {
                                    SaveFormDefinition();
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

                        case "Cancel":
                            dgValidators.ShowFooter = true;
                            dgValidators.EditItemIndex = -1;
                            cmdControlUpdate.Enabled = true;
                            cmdCancel.Enabled = true;
                            break;
                    }
                    BindControlForm();
                }
                catch (ArgumentException)
                {
                    Skin.AddModuleMessage(LoaderCtl, Localization.GetString("InvalidValueToCompareValue.ErrorMessage", LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                }
                catch (Exception ex)
                {
                    Exceptions.ProcessModuleLoadException(LoaderCtl, ex);
                }
            }
        }

    }
}
