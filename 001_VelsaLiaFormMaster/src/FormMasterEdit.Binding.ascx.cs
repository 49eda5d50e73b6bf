/*
 * Moves a field's settings between the field editor's controls and a FormControlInfo in both
 * directions, keeps cascading drop-down links consistent at both ends, and creates new or copied
 * pages of the form being designed. FillFormControlInfo reads the editor into the object,
 * BindControlForm writes the object back into the editor and decides which option rows show, and
 * BindDesignForm fills the page-level designer. All of them work on state shared across the
 * partial class: objFormCtl and its Pages list, objFormInfo and its CurrentPage, the page XML in
 * xDoc, the cell grid tAry, and the currentPage hidden value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Framework;
using DotNetNuke.Services.Localization;
using VelsaLia.FormMaster.Business;
using ButtonType = VelsaLia.FormMaster.Business.ButtonType;
using DotNetNuke.UI.Utilities;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Security.Roles;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.Mail;
using System.Xml.Linq;
using System.Web.UI.HtmlControls;
using System.Collections.Generic;
using Telerik.Web.UI;
using DotNetNuke.Tokens;

namespace VelsaLia.FormMaster
{
    public partial class FormMasterEdit : PortalModuleBase
    {

        #region Private Methods

        /// <summary>
        /// Copies the field editor's values into the given object. Values of controls that do not
        /// apply to the chosen type or option are not read, so the object keeps its earlier
        /// settings there. When the field becomes or stops being a cascading child, the parent
        /// field is changed too and written back into xDoc.
        /// </summary>
        private void FillFormControlInfo(FormControlInfo objFormControlInfo)
        {
            // The list's values are ControlType numbers as text; int.Parse throws FormatException
            // if one is not. The type chosen here drives the type-specific switch at the end of
            // this method.
            objFormControlInfo.Type = int.Parse(lstType.SelectedValue).ToEnum<ControlType>();
            // The checkbox is phrased the other way round, so checked means Enabled is false;
            // BindControlForm applies the same inversion when reading back.
            objFormControlInfo.Enabled = !chkControlDisabled.Checked;
            objFormControlInfo.Label = txtLabel.Text;
            objFormControlInfo.FieldName = txtFieldName.Text;
            objFormControlInfo.LabelCssClass = txtLabelCssClass.Text;
            objFormControlInfo.CssClass = txtCssClass.Text;
            objFormControlInfo.HideLabel = chkHideLabel.Checked;
            objFormControlInfo.Width = txtWidth.Text;
            objFormControlInfo.Height = txtHeight.Text;
            objFormControlInfo.ConnectionString = txtConnection.Text;
            objFormControlInfo.FieldQuery = txtFieldQuery.Text;
            objFormControlInfo.CascadingFieldQuery = txtCascadingFieldQuery.Text;
            objFormControlInfo.FillListItemText = txtFillListItemText.Text;
            objFormControlInfo.FillListItemValue = txtFillListItemValue.Text;
            objFormControlInfo.AttachFile = chkAttachFile.Checked;
            objFormControlInfo.ExcludeLink = chkExcludeLink.Checked;
            objFormControlInfo.ARToken = txtARToken.Text;
            objFormControlInfo.ExcludeField = chkExcludeField.Checked;
            objFormControlInfo.WrapHard = chkWrapHard.Checked;
            objFormControlInfo.UseCalendar = chkUseCalendar.Checked;
            objFormControlInfo.AllowMarkup = chkAllowMarkup.Checked;
            objFormControlInfo.EncryptField = chkEncryptField.Checked;
            objFormControlInfo.ShowOnOwnRow = chkShowOnOwnRow.Checked;
            objFormControlInfo.Formula = txtFormula.Text;
            objFormControlInfo.CascadingList = chkCascadingList.Checked;

            FormControlInfo objCascadeParent;

            // A cascading child records its parent and its prompt texts. The parent is then marked
            // as a parent list whose single child is this field, written into xDoc, and xDoc's
            // text is copied into the current page's PageData. A parent holds only one
            // ChildControlName and ChildControlID, so linking a second child replaces the first.
            // If the chosen value is the "0" prompt item, no parent is found and only this field
            // changes.
            if (objFormControlInfo.CascadingList)
            {
                objFormControlInfo.ParentControlID = lstCascadeParent.SelectedValue;
                objFormControlInfo.PromptText = txtPromptText.Text;
                objFormControlInfo.NotFoundText = txtNotFoundText.Text;
                objFormControlInfo.SelectText = txtSelectText.Text;
                objFormControlInfo.IsChildList = true;

                objCascadeParent = objFormCtl.GetFormControlInfo(objFormControlInfo.ParentControlID);
                if (objCascadeParent != null)
                {
                    objCascadeParent.IsParentList = true;
                    objCascadeParent.ChildControlName = objFormControlInfo.FieldName;
                    objCascadeParent.ChildControlID = objFormControlInfo.ID;
                    objFormCtl.UpdateControlValues(xDoc, objCascadeParent);
                    objFormCtl.FormInfo.CurrentPage.PageData = xDoc.ToString();
                }

            }
            else
            {
                // Turning cascading off on a former child clears the parent's link fields and
                // parent flag in xDoc, so GetAvailableParentListControls can offer that parent to
                // other fields again.
                if (objFormControlInfo.IsChildList)
                {
                    objCascadeParent = objFormCtl.GetFormControlInfo(objFormControlInfo.ParentControlID);
                    if (objCascadeParent != null)
                    {
                        objCascadeParent.IsParentList = false;
                        objCascadeParent.ChildControlName = String.Empty;
                        objCascadeParent.ChildControlID = String.Empty;
                        objFormCtl.UpdateControlValues(xDoc, objCascadeParent);
                    }
                }

                objFormControlInfo.ParentControlID = String.Empty;

                // A field that is still a parent keeps ChildControlID, because that link was set
                // when its child was filled; only non-parents clear it.
                if (!objFormControlInfo.IsParentList)
                {
                    objFormControlInfo.ChildControlID = String.Empty;
                }

                objFormControlInfo.IsChildList = false;
            }

            // List value n selects the nth AutoFillType. BindControlForm selects this list by the
            // enum's integer value, so these strings and the enum's numbers have to agree.
            // Membership and ServerVariables read the source from their drop-downs and the others
            // from the free-text box. None leaves AutoFillFrom as it was, and a value with no case
            // leaves AutoFillType unchanged.
            switch (lstAutoFillType.SelectedValue)
            {
                case "0":
                    objFormControlInfo.AutoFillType = FormController.AutoFillType.None;
                    break;
                case "1":
                    objFormControlInfo.AutoFillType = FormController.AutoFillType.Membership;
                    objFormControlInfo.AutoFillFrom = lstAutoFillFieldFrom.SelectedValue;
                    break;
                case "2":
                    objFormControlInfo.AutoFillType = FormController.AutoFillType.Session;
                    objFormControlInfo.AutoFillFrom = txtAutoFillFieldParam.Text;
                    break;
                case "3":
                    objFormControlInfo.AutoFillType = FormController.AutoFillType.Url;
                    objFormControlInfo.AutoFillFrom = txtAutoFillFieldParam.Text;
                    break;
                case "4":
                    objFormControlInfo.AutoFillType = FormController.AutoFillType.Cookie;
                    objFormControlInfo.AutoFillFrom = txtAutoFillFieldParam.Text;
                    break;
                case "5":
                    objFormControlInfo.AutoFillType = FormController.AutoFillType.FormQuery;
                    objFormControlInfo.AutoFillFrom = txtAutoFillFieldParam.Text;
                    objFormControlInfo.FillListItemText = txtFillListItemText.Text;
                    objFormControlInfo.FillListItemValue = txtFillListItemValue.Text;
                    break;
                case "6":
                    objFormControlInfo.AutoFillType = FormController.AutoFillType.FieldQuery;
                    objFormControlInfo.AutoFillFrom = txtAutoFillFieldParam.Text;
                    objFormControlInfo.FillListItemText = txtFillListItemText.Text;
                    objFormControlInfo.FillListItemValue = txtFillListItemValue.Text;
                    break;
                case "7":
                    objFormControlInfo.AutoFillType = FormController.AutoFillType.ServerVariables;
                    objFormControlInfo.AutoFillFrom = lstServerVariables.SelectedValue;
                    break;
            }

            // Follows the same mapping pattern as auto-fill. Only the two cookie options read
            // txtCookieExpires, and there int.Parse throws FormatException on empty or non-numeric
            // text, which ends the fill part-way. None keeps the old SendValueByName.
            switch (lstSendValueBy.SelectedValue)
            {
                case "0":
                    objFormControlInfo.SendValueBy = FormController.SendValueBy.None;
                    break;
                case "1":
                    objFormControlInfo.SendValueBy = FormController.SendValueBy.Session;
                    objFormControlInfo.SendValueByName = txtSendValueByName.Text;
                    break;
                case "2":
                    objFormControlInfo.SendValueBy = FormController.SendValueBy.Url;
                    objFormControlInfo.SendValueByName = txtSendValueByName.Text;
                    break;
                case "3":
                    objFormControlInfo.SendValueBy = FormController.SendValueBy.Cookie;
                    objFormControlInfo.CookieExpires = int.Parse(txtCookieExpires.Text);
                    objFormControlInfo.SendValueByName = txtSendValueByName.Text;
                    break;
                case "4":
                    objFormControlInfo.SendValueBy = FormController.SendValueBy.Post;
                    objFormControlInfo.SendValueByName = txtSendValueByName.Text;
                    break;
                case "5":
                    objFormControlInfo.SendValueBy = FormController.SendValueBy.PostAndSession;
                    objFormControlInfo.SendValueByName = txtSendValueByName.Text;
                    break;
                case "6":
                    objFormControlInfo.SendValueBy = FormController.SendValueBy.PostAndCookie;
                    objFormControlInfo.SendValueByName = txtSendValueByName.Text;
                    objFormControlInfo.CookieExpires = int.Parse(txtCookieExpires.Text);
                    break;
            }

            // The values 0 to 3 match HorizontalAlign's own numbers for NotSet, Left, Center and
            // Right, which is how BindControlForm's cast to int selects the same item again;
            // Justify has no entry.
            switch (lstLabelAlign.SelectedValue)
            {
                case "0":
                    objFormControlInfo.LabelAlign = HorizontalAlign.NotSet;
                    break;
                case "1":
                    objFormControlInfo.LabelAlign = HorizontalAlign.Left;
                    break;
                case "2":
                    objFormControlInfo.LabelAlign = HorizontalAlign.Center;
                    break;
                case "3":
                    objFormControlInfo.LabelAlign = HorizontalAlign.Right;
                    break;
            }

            switch (lstControlAlign.SelectedValue)
            {
                case "0":
                    objFormControlInfo.ControlAlign = HorizontalAlign.NotSet;
                    break;
                case "1":
                    objFormControlInfo.ControlAlign = HorizontalAlign.Left;
                    break;
                case "2":
                    objFormControlInfo.ControlAlign = HorizontalAlign.Center;
                    break;
                case "3":
                    objFormControlInfo.ControlAlign = HorizontalAlign.Right;
                    break;
            }

            // 0 saves the selected item's text and 1 its value; BindControlForm selects by the
            // enum's integer, so the enum has to use these numbers.
            switch (lstListItemToSave.SelectedValue)
            {
                case "0":
                    objFormControlInfo.ListItemToSave = FormController.ListItemToSave.Text;
                    break;
                case "1":
                    objFormControlInfo.ListItemToSave = FormController.ListItemToSave.Value;
                    break;
            }

            switch (objFormControlInfo.Type)
            {
                case ControlType.CheckBox:
                    objFormControlInfo.Checked = chkChecked.Checked;
                    objFormControlInfo.Text = txtDefaultText.Text;
                    break;
                case ControlType.CheckBoxList:
                case ControlType.RadioButtonList:
                    objFormControlInfo.RepeatDirection = int.Parse(lstRepeatDirection.SelectedValue).ToEnum<RepeatDirection>();
                    objFormControlInfo.RepeatColumns = lstRepeatColumns.SelectedValue;
                    break;
                case ControlType.TextBox:
                    objFormControlInfo.Text = txtDefaultText.Text;
                    objFormControlInfo.TextMode = int.Parse(lstTextMode.SelectedValue).ToEnum<TextBoxMode>();
                    // Rows is taken only for multi-line text with a non-empty box; otherwise the
                    // previous value stays.
                    if (objFormControlInfo.TextMode == TextBoxMode.MultiLine)
                    {
                        if (txtRows.Text != String.Empty)
                        {
                            objFormControlInfo.Rows = txtRows.Text;
                        }
                    }
                    objFormControlInfo.Columns = txtColumns.Text;
                    objFormControlInfo.MaxLength = txtMaxLength.Text;
                    objFormControlInfo.Placeholder = txtPlaceholder.Text;
                    break;
                case ControlType.HiddenField:
                    objFormControlInfo.Text = txtDefaultText.Text;
                    break;
                case ControlType.ListBox:
                    // A list box is always saved with multiple selection; no editor control is
                    // read for it.
                    objFormControlInfo.SelectionMode = ListSelectionMode.Multiple;
                    break;
                case ControlType.Label:
                    objFormControlInfo.Text = htmlEditor.Text;
                    // A label takes its text from the HTML editor and gets tab index -1, which in
                    // HTML keeps it out of the keyboard tab order.
                    objFormControlInfo.TabIndex = "-1";
                    break;
                case ControlType.FileUpload:
                    // int.Parse throws FormatException if the size box is empty or not a whole
                    // number.
                    objFormControlInfo.MaxFileSize = int.Parse(txtMaxFileSize.Text);
                    objFormControlInfo.StoreInDB = chkStoreInDB.Checked;
                    objFormControlInfo.HideFileExtensions = chkHideFileExtensions.Checked;
                    objFormControlInfo.HideMaxSize = chkHideMaxSize.Checked;
                    // Selected file types are joined with a trailing comma, which is cut off
                    // afterwards: two ticked items with values x and y build "x,y," and store
                    // "x,y". With none ticked, an exception carrying the localized
                    // NoFileTypesSelected text is thrown, so a file upload field cannot be filled
                    // without at least one type.
                    objFormControlInfo.FileTypes = "";
                    foreach (ListItem chk in chkLstFileTypes.Items)
                    {
                        if (chk.Selected)
                        {
                            objFormControlInfo.FileTypes = objFormControlInfo.FileTypes + chk.Value + ",";
                        }
                    }

                    if (objFormControlInfo.FileTypes != String.Empty)
                    {
                        objFormControlInfo.FileTypes = objFormControlInfo.FileTypes.Substring(0, objFormControlInfo.FileTypes.Length - 1);
                    }
                    else
                    {
                        throw new Exception(Localization.GetString("NoFileTypesSelected.Text", LocalResourceFile));
                    }
                    break;
                case ControlType.SubmitButton:
                    objFormControlInfo.ButtonType = int.Parse(lstButtonType.SelectedValue).ToEnum<ButtonType>();
                    if (objFormControlInfo.ButtonType == ButtonType.ImageButton)
                    {
                        // The image picker's Url is expected in the FileID=<id> form that
                        // BindControlForm writes, and the part after '=' is stored. A Url without
                        // exactly one '=' leaves ButtonImage unchanged.
                        string[] file = ctlImage.Url.Split('=');
                        if (file.Length == 2)
                        {
                            objFormControlInfo.ButtonImage = file[1];
                        }
                    }
                    break;
                case ControlType.HTMLEditor:
                    // An HTML editor field with no size given gets 600 by 400 instead of an empty
                    // width or height.
                    if (String.IsNullOrEmpty(objFormControlInfo.Width))
                    {
                        objFormControlInfo.Width = "600";
                    }
                    if (String.IsNullOrEmpty(objFormControlInfo.Height))
                    {
                        objFormControlInfo.Height = "400";
                    }
                    break;
            }
        }

        /// <summary>
        /// Runs the query against the connection string typed in the editor and shows the rows in
        /// the results grid. Any exception is shown as a red module message and hides the results
        /// row, so errors from a bad query or connection do not leave this method.
        /// </summary>
        private void TestQuery(string strQuery)
        {
            try
            {
                FormController ctlFormCtl = new FormController(this.ModuleId);
                gvQueryResults.DataSource = ctlFormCtl.GetQueryData(txtConnection.Text, strQuery);
                gvQueryResults.DataBind();
                gvQueryResults.Visible = true;
                trQueryResults.Visible = true;
                gvQueryResults.Visible = true;
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                trQueryResults.Visible = false;
            }
        }

        /// <summary>
        /// Builds the cascade-parent choices for thisCtrl. A localized prompt with value "0" comes
        /// first, followed by each drop-down list on the current page's grid that passes the checks
        /// below. tAry must already hold the current page's grid; BindControlForm sets it just
        /// before calling this.
        /// </summary>
        public List<ListItem> GetAvailableParentListControls(FormControlInfo thisCtrl)
        {
            List<ListItem> availableParentControls = new List<ListItem>();
            availableParentControls.Add(new ListItem(Localization.GetString("SelectParent", LocalResourceFile), "0"));
            // Scans rows 0 to TableRows-1 and columns 0 to TableColumns-1: a page of 3 rows and 2
            // columns visits six cells, reading each as [row, col].
            for (int row = 0; row <= objFormInfo.CurrentPage.TableRows - 1; row++)
            {
                for (int col = 0; col <= objFormInfo.CurrentPage.TableColumns - 1; col++)
                {
                    if (!tAry[row, col].IsEmpty)
                    {
                        switch (tAry[row, col].FormControlInfo.Type)
                        {
                            case ControlType.DropDownList:
                                // A list cannot be its own parent.
                                if (tAry[row, col].FormControlInfo.ID != thisCtrl.ID)
                                {
                                    // A parent holds a single child link, so a list that already
                                    // has a child is offered only when it is thisCtrl's current
                                    // parent, which keeps the present choice selectable.
                                    if (!tAry[row, col].FormControlInfo.IsParentList || thisCtrl.ParentControlID == tAry[row, col].FormControlInfo.ID)
                                    {
                                        // A list whose parent is thisCtrl is thisCtrl's own child;
                                        // offering it would make the two parents of each other.
                                        if (tAry[row, col].FormControlInfo.ParentControlID != thisCtrl.ID)
                                        {
                                            // Rejects lists further down the chain that thisCtrl
                                            // belongs to, which would close a loop.
                                            if (!ParentCandidateInCascadeSet(thisCtrl, tAry[row, col].FormControlInfo.ID))
                                            {
                                                availableParentControls.Add(new ListItem(tAry[row, col].FormControlInfo.FieldName, tAry[row, col].FormControlInfo.ID));
                                            }
                                        }
                                    }
                                }
                                break;
                            default:
                                break;
                        }
                    }
                }
            }
            return availableParentControls;
        }

        /// <summary>
        /// Make sure the candidate parent control is not in a cascading set between the child and thisCtrl (the originator)
        /// </summary>
        private bool ParentCandidateInCascadeSet(FormControlInfo thisCtrl, string candidateID)
        {
            bool result = false;
            FormControlInfo objCascadeCtrl = thisCtrl;
            // Climbs parent links from thisCtrl to the first control that is not a child, which is
            // the top of the chain. If a lookup finds no control, the result stays false.
            while (objCascadeCtrl != null && objCascadeCtrl.IsChildList)
            {
                objCascadeCtrl = objFormCtl.GetFormControlInfo(objCascadeCtrl.ParentControlID);
            }
            if (objCascadeCtrl != null && objCascadeCtrl.IsParentList)
            {
                // Walks down child links from the top until the candidate or the end of the chain
                // is reached; the top itself is never reported, because the loop stops before
                // testing it. Example: in chain A to B to C, editing A with candidate C, the walk
                // goes from A to B to C and returns true, so C cannot become A's parent.
                while (objCascadeCtrl.ID != candidateID)
                {
                    objCascadeCtrl = objFormCtl.GetFormControlInfo(objCascadeCtrl.ChildControlID);
                    if (objCascadeCtrl != null)
                    {
                        // The candidate counts only when it is not thisCtrl's current parent,
                        // which has to stay in the list.
                        if (thisCtrl.ParentControlID != candidateID && objCascadeCtrl.ID == candidateID)
                        {
                            result = true;
                            break;
                        }
                    }
                    else
                    {
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Creates an empty page numbered pageNum: one cell, label position 1 (above), a short name
        /// from the shared FormPage text formatted with the number, and an XML skeleton with an
        /// empty heading and no controls. It is saved first, so the ID returned by the data
        /// provider is set before the page joins objFormCtl.Pages. VerifyPageNumbers then runs on
        /// the enlarged list.
        /// </summary>
        private FormPageInfo AddFormPage(int pageNum)
        {
            FormPageController objFormPageCtl = new FormPageController();
            FormPageInfo objFormPageInfo = new FormPageInfo
                   {
                       FormID = objFormInfo.FormID,
                       PageNum = pageNum,
                       TableColumns = 1,
                       TableRows = 1,
                       LabelPosition = 1,
                       ShortName = String.Format(Localization.GetString("FormPage", Utility.GetSharedResourceFile()), pageNum),
                       PageData = "<Form><Heading></Heading><Controls/></Form>",
                       CreatedByID = this.UserId,
                       CreatedDate = DateTime.Now,
                       LastModifiedByID = this.UserId,
                       LastModifiedDate = DateTime.Now
                   };

            objFormPageInfo.FormPageID = objFormPageCtl.AddFormPage(objFormPageInfo);
            objFormCtl.Pages.Add(objFormPageInfo);
            objFormCtl.VerifyPageNumbers();
            return objFormPageInfo;
        }

        /// <summary>
        /// Creates page pageNum as a copy of the current page, with the same grid, label position,
        /// PageData and UseTitle, and with the short name and title passed through the FormPageCopy
        /// text. Each control read from the page gets a new ID, as do validators of the four
        /// handled kinds. A second pass then re-points cascading links from the old IDs to the new
        /// ones. The result is saved, added to objFormCtl.Pages and renumbered like a new page.
        /// </summary>
        private FormPageInfo CopyFormPage(int pageNum)
        {
            FormPageController objFormPageCtl = new FormPageController();
            List<FormControlInfo> CopiedControls = new List<FormControlInfo>();
            Dictionary<string, string[]> ValidatorArray = new Dictionary<string, string[]>();
            FormPageInfo objFormPageInfo = new FormPageInfo
                   {
                       FormID = objFormInfo.FormID,
                       PageNum = pageNum,
                       TableColumns = objFormInfo.CurrentPage.TableColumns,
                       TableRows = objFormInfo.CurrentPage.TableRows,
                       LabelPosition = objFormInfo.CurrentPage.LabelPosition,
                       ShortName = String.Format(Localization.GetString("FormPageCopy", LocalResourceFile), objFormInfo.CurrentPage.ShortName),
                       Title = String.Format(Localization.GetString("FormPageCopy", LocalResourceFile), objFormInfo.CurrentPage.Title),
                       PageData = objFormInfo.CurrentPage.PageData,
                       UseTitle = objFormInfo.CurrentPage.UseTitle,
                       CreatedByID = this.UserId,
                       CreatedDate = DateTime.Now,
                       LastModifiedByID = this.UserId,
                       LastModifiedDate = DateTime.Now
                   };

            //Fix for existing pages where ShortName and/or Title is alrady as long as we can allow.
            if (objFormPageInfo.ShortName.Length > 30)
            {
                // For example, a copied short name of 35 characters keeps only its first 30; the
                // title is cut the same way at 250.
                objFormPageInfo.ShortName = objFormPageInfo.ShortName.Substring(0, 30);
            }
            if (objFormPageInfo.Title.Length > 250)
            {
                objFormPageInfo.Title = objFormPageInfo.Title.Substring(0, 250);
            }


            // Changes are written into doc, while the controls are read from xDoc, so xDoc has to
            // hold the current page that PageData was copied from.
            XDocument doc = XDocument.Parse(objFormPageInfo.PageData);


            // map records each cascading control's new ID, old ID, and old parent and child IDs
            // for the second pass below.
            CascadeMapper map = new CascadeMapper();
            string oldCtlId = null;
            FormControlInfo objFormControlInfo = null;
            FormControlInfo objFormValidatorInfo = null;
            IEnumerable<XElement> childNodes = from c in xDoc.Root.Elements("Controls").Elements("Control")
                                               select c;

            foreach (XElement el in childNodes)
            {
                objFormControlInfo = objFormCtl.GetFormControlInfo(el);
                if (objFormControlInfo != null)
                {
                    oldCtlId = objFormControlInfo.ID;
                    // A fresh ID is "ctl_" followed by the GUID's 32 hex digits with the hyphens
                    // removed.
                    objFormControlInfo.ID = "ctl_" + Guid.NewGuid().ToString().Replace("-", "");

                    //Put the control in the map if it is part of the cascade set
                    if (objFormControlInfo.IsParentList || objFormControlInfo.IsChildList)
                    {
                        map.CascadeSet.Add(new CascadeInfo
                        {
                            ID = objFormControlInfo.ID,
                            OldID = oldCtlId,
                            IsParent = objFormControlInfo.IsParentList,
                            IsChild = objFormControlInfo.IsChildList,
                            ParentID = objFormControlInfo.ParentControlID,
                            ChildID = objFormControlInfo.ChildControlID
                        });
                    }

                    // The FormPageCopy text, with its spaces removed, is applied as a format to
                    // the field name: if it were "Copy of {0}", a field named Email would become
                    // CopyofEmail.
                    objFormControlInfo.FieldName = String.Format(Localization.GetString("FormPageCopy", LocalResourceFile).Replace(" ", ""), objFormControlInfo.FieldName);
                    //Update Validators first so that they have the new GUID in case we have to look them up when updating the control
                    foreach (FormControlInfo vInfo in objFormControlInfo.Validators)
                    {
                        objFormValidatorInfo = vInfo;

                        // Validators of the four handled kinds get new IDs with a prefix per kind
                        // (clv_, cv_, rev_, rfv_); any other kind keeps its ID, but every
                        // validator is pointed at the control's new ID.
                        switch (objFormValidatorInfo.Type)
                        {
                            case ControlType.ChkListValidator:
                                objFormValidatorInfo.ID = "clv_" + Guid.NewGuid().ToString().Replace("-", "");
                                break;
                            case ControlType.CompareValidator:
                                objFormValidatorInfo.ID = "cv_" + Guid.NewGuid().ToString().Replace("-", "");
                                break;
                            case ControlType.RegularExpressionValidator:
                                objFormValidatorInfo.ID = "rev_" + Guid.NewGuid().ToString().Replace("-", "");
                                break;
                            case ControlType.RequiredFieldValidator:
                                objFormValidatorInfo.ID = "rfv_" + Guid.NewGuid().ToString().Replace("-", "");
                                break;
                        }

                        //All validators should have a control to validate
                        objFormValidatorInfo.ControlToValidate = objFormControlInfo.ID;
                    }
                    // Writes the renamed control and its validators into doc.
                    objFormCtl.UpdateControlValues(doc, objFormControlInfo);


                }
            }

            // GetFormControlArray is given objFormPageInfo, and the lookup below matches controls
            // by their new IDs, which only doc holds; so PageData takes doc's text first.
            objFormPageInfo.PageData = doc.ToString();

            //Assign the cascade attributes
            if (map.CascadeSet.Count > 0)
            {
                string newControlID = String.Empty;
                FormControlInfo newControl = null;
                List<FormControlInfo> allFormControls = objFormCtl.GetFormControlArray(objFormPageInfo);
                CascadeInfo newParentInfo = null;
                CascadeInfo newChildInfo = null;
                //Get the child info class from the mapper, and then find it in the new list to update.
                foreach (CascadeInfo info in map.CascadeSet)
                {
                    newControlID = info.ID; //This has already been updated because we replaced the IDs previously
                    // SingleOrDefault returns null when no control has this ID and throws if two
                    // do.
                    newControl = allFormControls.Where(ctl => ctl.ID == info.ID).SingleOrDefault();
                    if (newControl != null)
                    {
                        //Get the new parent and child controls from the Cascade map
                        newParentInfo = map.CascadeSet.Where(cs => cs.OldID == info.ParentID).SingleOrDefault();
                        // Old parent and child IDs are translated by matching them against each
                        // entry's OldID: if B's old parent ID equals A's OldID, B's
                        // ParentControlID becomes A's new ID.
                        if (newParentInfo != null)
                        {
                            newControl.ParentControlID = newParentInfo.ID;
                        }
                        newChildInfo = map.CascadeSet.Where(cs => cs.OldID == info.ChildID).SingleOrDefault();
                        if (newChildInfo != null)
                        {
                            newControl.ChildControlID = newChildInfo.ID;
                        }
                        objFormCtl.UpdateControlValues(doc, newControl);
                    }
                }
            }

            // PageData is set again so it carries the re-pointed links before the page is saved.
            objFormPageInfo.PageData = doc.ToString();

            // The page is saved before it joins Pages, so the entry in the list already has its
            // database ID.
            objFormPageInfo.FormPageID = objFormPageCtl.AddFormPage(objFormPageInfo);
            objFormCtl.Pages.Add(objFormPageInfo);
            objFormCtl.VerifyPageNumbers();
            return objFormPageInfo;
        }

        /// <summary>
        /// Finds the page whose number is in the currentPage hidden value and stores that number in
        /// _curPage. A value that does not parse sets _curPage to 0, and Find returns null when no
        /// page has that number.
        /// </summary>
        private FormPageInfo GetCurrentPage()
        {
            int.TryParse(currentPage.Value, out _curPage);
            return this.objFormCtl.Pages.Find(p => p.PageNum == _curPage);
        }

        /// <summary>
        /// Fills the page designer from objFormInfo.CurrentPage and the page list. CurrentPage has
        /// to be set before this runs, because the list selections and text boxes read it.
        /// </summary>
        private void BindDesignForm()
        {
            // A missing form gets a blank FormInfo, and the NewForm view-state entry carries that
            // fact to later postbacks.
            if (this.objFormInfo == null)
            {
                this.objFormInfo = new FormInfo();
                this.ViewState.Add("NewForm", "True");
            }

            if (!this.Page.IsPostBack)
            {
                // Row choices 1 to 200 and column choices 1 to 15 are added only on the first
                // request; both limits fit the byte columns that FormInfo stores.
                for (int i = 1; i <= 200; i++)
                {
                    this.lstTableRows.Items.Add(i.ToString());
                }

                for (int i = 1; i <= 15; i++)
                {
                    this.lstTableColumns.Items.Add(i.ToString());
                }
            }

            // Items are matched by value through the *Text properties. When no item matches,
            // FindByValue returns null, IndexOf gives -1 and the selection is cleared; TableRows
            // 12, for instance, selects the item "12" at index 11.
            lstTableColumns.SelectedIndex = lstTableColumns.Items.IndexOf(lstTableColumns.Items.FindByValue(this.objFormInfo.CurrentPage.TableColumnsText));
            lstTableRows.SelectedIndex = lstTableRows.Items.IndexOf(lstTableRows.Items.FindByValue(this.objFormInfo.CurrentPage.TableRowsText));
            lstLabelPosition.SelectedIndex = lstLabelPosition.Items.IndexOf(lstLabelPosition.Items.FindByValue(this.objFormInfo.CurrentPage.LabelPositionText));

            // Pages are sorted by number before binding, so the list shows them in order whatever
            // order they were loaded in. The new, copy and delete actions are appended after the
            // pages with values that are not page numbers.
            this.objFormCtl.Pages.Sort((p1, p2) => p1.PageNum.CompareTo(p2.PageNum));
            lstFormPage.Items.Clear();
            lstFormPage.DataSource = this.objFormCtl.Pages;
            lstFormPage.DataBind();
            lstFormPage.Items.Add(new ListItem(Localization.GetString("NewPage", LocalResourceFile), "new"));
            lstFormPage.Items.Add(new ListItem(Localization.GetString("CopyPage", LocalResourceFile), "copy"));
            lstFormPage.Items.Add(new ListItem(Localization.GetString("DeletePage", LocalResourceFile), "delete"));
            // Selects the entry whose value is the page number held in currentPage, or none if
            // nothing matches.
            lstFormPage.SelectedIndex = lstFormPage.Items.IndexOf(lstFormPage.Items.FindByValue(this.currentPage.Value));
            txtPageShortName.Text = this.objFormInfo.CurrentPage.ShortName;
            txtPageTitle.Text = this.objFormInfo.CurrentPage.Title;
            chkUseTitle.Checked = this.objFormInfo.CurrentPage.UseTitle;
            // Shows the designer panel and hides the field editor; BindControlForm does the
            // reverse.
            pnlDesign.Visible = true;
            pnlField.Visible = false;
        }

        /// <summary>
        /// Shows the field panel for the cell being edited: fills it from the stored field (the inverse of
        /// FillFormControlInfo) unless the panel has just been changed (bFormChange), and shows the rows
        /// the field's type uses (SetFields).
        /// </summary>
        private void BindControlForm()
        {
            // The field is looked up by its grid cell; an empty cell gets a new text box field
            // placed at that cell.
            FormControlInfo objFormControlInfo = GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
            if (objFormControlInfo == null)
            {
                // a field not saved yet has no ID (no other field's parent or child)
                objFormControlInfo = new FormControlInfo { ID = null, Type = ControlType.TextBox, Enabled = true, CssClass = "NormalTextBox", TableRow = oCtlLoc.Row.ToString(), TableCol = oCtlLoc.Col.ToString() };
            }
            // After a change in the editor, the type chosen in the list wins over the stored one,
            // so the rows shown below follow the new type.
            if (bFormChange)
            {
                objFormControlInfo.Type = int.Parse(lstType.SelectedValue).ToEnum<ControlType>();
            }
            _objFormControlInfo = objFormControlInfo;
            // tAry is rebuilt for the current page here because GetAvailableParentListControls
            // reads it below.
            tAry = objFormCtl.GetTableMatrix(objFormInfo, objFormInfo.CurrentPage.PageNum);

            pnlDesign.Visible = false;
            pnlField.Visible = true;

            // lists filled from the host
            if (lstAutoFillFieldFrom.Items.Count == 0 || lstQueryTokens.Items.Count == 0)
            {
                // fillAutoFill is taken before anything is cleared. The auto-fill list is filled
                // only while it is empty, whereas the query token list is rebuilt whole whenever
                // either list is empty. A profile property with an empty PropertyValue uses its
                // name as the auto-fill value, and tokens take the form #Name#, so a property
                // Street gives #Street#.
                bool fillAutoFill = lstAutoFillFieldFrom.Items.Count == 0;
                lstQueryTokens.Items.Clear();
                foreach (DotNetNuke.Entities.Profile.ProfilePropertyDefinition objPD in objFormCtl.GetProfileProperties())
                {
                    if (fillAutoFill)
                    {
                        lstAutoFillFieldFrom.Items.Add(new ListItem(objPD.PropertyCategory + ": " + objPD.PropertyName, string.IsNullOrEmpty(objPD.PropertyValue) ? objPD.PropertyName : objPD.PropertyValue));
                    }
                    lstQueryTokens.Items.Add(new ListItem(objPD.PropertyCategory + ": " + objPD.PropertyName, "#" + objPD.PropertyName + "#"));
                }
                foreach (string token in new[] { "UserID", "UserName", "FullName", "DisplayName" })
                {
                    lstQueryTokens.Items.Add(new ListItem(Localization.GetString(token, Utility.GetSharedResourceFile()), "#" + token + "#"));
                }
                lstQueryTokens.Items.Add(new ListItem(Localization.GetString("URLToken", Utility.GetSharedResourceFile()), "#URL:YOURURLPARAMNAME#"));
                lstQueryTokens.Items.Add(new ListItem(Localization.GetString("SessionToken", Utility.GetSharedResourceFile()), "#SESSION:YOURSESSIONPARAMNAME#"));
            }
            // Server variable names and the Country list entries are loaded only while their lists
            // are still empty.
            if (lstServerVariables.Items.Count == 0)
            {
                foreach (string key in Request.ServerVariables.AllKeys)
                {
                    lstServerVariables.Items.Add(new ListItem(key, key));
                }
            }
            if (lstCountries.Items.Count == 0)
            {
                foreach (DotNetNuke.Common.Lists.ListEntryInfo oEntry in new DotNetNuke.Common.Lists.ListController().GetListEntryInfoCollection("Country"))
                {
                    lstCountries.Items.Add(new ListItem(oEntry.Text, oEntry.Value));
                }
            }
            // The parent to select is read before the list is rebound, because DataBind replaces
            // its items. After a change it is the user's pick; otherwise it is the stored parent.
            string parentControlID = bFormChange ? lstCascadeParent.SelectedValue : objFormControlInfo.ParentControlID;
            lstCascadeParent.DataSource = GetAvailableParentListControls(objFormControlInfo);
            lstCascadeParent.DataBind();
            SelectListValue(lstCascadeParent, parentControlID);

            // The editor's controls are loaded from the object only when the panel has not just
            // been changed, so the user's unsaved input survives a postback that changes the type.
            if (!bFormChange)
            {
                SelectListValue(lstType, ((int)objFormControlInfo.Type).ToString());
                chkControlDisabled.Checked = !objFormControlInfo.Enabled;
                txtLabel.Text = objFormControlInfo.Label;
                txtFieldName.Text = objFormControlInfo.FieldName;
                txtLabelCssClass.Text = objFormControlInfo.LabelCssClass;
                txtCssClass.Text = objFormControlInfo.CssClass;
                chkHideLabel.Checked = objFormControlInfo.HideLabel;
                txtWidth.Text = objFormControlInfo.Width;
                txtHeight.Text = objFormControlInfo.Height;
                txtConnection.Text = objFormControlInfo.ConnectionString;
                txtFieldQuery.Text = objFormControlInfo.FieldQuery;
                txtCascadingFieldQuery.Text = objFormControlInfo.CascadingFieldQuery;
                txtFillListItemText.Text = objFormControlInfo.FillListItemText;
                txtFillListItemValue.Text = objFormControlInfo.FillListItemValue;
                chkAttachFile.Checked = objFormControlInfo.AttachFile;
                chkExcludeLink.Checked = objFormControlInfo.ExcludeLink;
                txtARToken.Text = objFormControlInfo.ARToken;
                chkExcludeField.Checked = objFormControlInfo.ExcludeField;
                chkWrapHard.Checked = objFormControlInfo.WrapHard;
                chkUseCalendar.Checked = objFormControlInfo.UseCalendar;
                chkAllowMarkup.Checked = objFormControlInfo.AllowMarkup;
                chkEncryptField.Checked = objFormControlInfo.EncryptField;
                chkShowOnOwnRow.Checked = objFormControlInfo.ShowOnOwnRow;
                txtFormula.Text = objFormControlInfo.Formula;
                chkCascadingList.Checked = objFormControlInfo.CascadingList;
                txtPromptText.Text = objFormControlInfo.PromptText;
                txtNotFoundText.Text = objFormControlInfo.NotFoundText;
                txtSelectText.Text = objFormControlInfo.SelectText;

                // Lists are selected by each enum's integer value, the same numbers that
                // FillFormControlInfo's switches read back.
                SelectListValue(lstAutoFillType, ((int)objFormControlInfo.AutoFillType).ToString());
                // AutoFillFrom goes to the profile list, the server variable list and the text box
                // alike; FillFormControlInfo reads it back from whichever of the three the chosen
                // auto-fill type uses.
                SelectListValue(lstAutoFillFieldFrom, objFormControlInfo.AutoFillFrom);
                SelectListValue(lstServerVariables, objFormControlInfo.AutoFillFrom);
                txtAutoFillFieldParam.Text = objFormControlInfo.AutoFillFrom;
                SelectListValue(lstSendValueBy, ((int)objFormControlInfo.SendValueBy).ToString());
                txtSendValueByName.Text = objFormControlInfo.SendValueByName;
                txtCookieExpires.Text = objFormControlInfo.CookieExpires.ToString();
                SelectListValue(lstLabelAlign, ((int)objFormControlInfo.LabelAlign).ToString());
                SelectListValue(lstControlAlign, ((int)objFormControlInfo.ControlAlign).ToString());
                SelectListValue(lstListItemToSave, ((int)objFormControlInfo.ListItemToSave).ToString());

                chkChecked.Checked = objFormControlInfo.Checked;
                txtDefaultText.Text = objFormControlInfo.Text;
                // The HTML editor holds text only for labels, matching FillFormControlInfo, which
                // reads a label's text from it.
                htmlEditor.Text = objFormControlInfo.Type == ControlType.Label ? objFormControlInfo.Text : string.Empty;
                SelectListValue(lstRepeatDirection, ((int)objFormControlInfo.RepeatDirection).ToString());
                SelectListValue(lstRepeatColumns, objFormControlInfo.RepeatColumns);
                SelectListValue(lstTextMode, ((int)objFormControlInfo.TextMode).ToString());
                txtRows.Text = objFormControlInfo.Rows;
                txtColumns.Text = objFormControlInfo.Columns;
                txtMaxLength.Text = objFormControlInfo.MaxLength;
                txtPlaceholder.Text = objFormControlInfo.Placeholder;
                txtMaxFileSize.Text = objFormControlInfo.MaxFileSize.ToString();
                chkStoreInDB.Checked = objFormControlInfo.StoreInDB;
                chkHideFileExtensions.Checked = objFormControlInfo.HideFileExtensions;
                chkHideMaxSize.Checked = objFormControlInfo.HideMaxSize;
                foreach (ListItem item in chkLstFileTypes.Items)
                {
                    // A file type is ticked when its value appears in the comma-separated
                    // FileTypes, the reverse of the join in FillFormControlInfo.
                    item.Selected = objFormControlInfo.FileTypes.Split(',').Contains(item.Value);
                }
                SelectListValue(lstButtonType, ((int)objFormControlInfo.ButtonType).ToString());
                // Restores the FileID=<id> form that FillFormControlInfo splits on '='; with no
                // image the Url is empty.
                ctlImage.Url = string.IsNullOrEmpty(objFormControlInfo.ButtonImage) ? string.Empty : "FileID=" + objFormControlInfo.ButtonImage;
            }

            // rows the field's type uses
            editFields = FormController.Fields.None;
            // SetFields runs after editFields has been reset, so the flags tested below come only
            // from this field.
            SetFields(objFormControlInfo);
            ControlType type = objFormControlInfo.Type;
            tblTextBoxOptions.Visible = dshTextBoxOptions.Visible = trTextBox.Visible = editFields.HasFlag(FormController.Fields.TextBox);
            trTextMode.Visible = editFields.HasFlag(FormController.Fields.TextMode);
            trColumns.Visible = editFields.HasFlag(FormController.Fields.Columns);
            txtRows.Visible = rvRows.Visible = editFields.HasFlag(FormController.Fields.Rows);
            txtMaxLength.Visible = rvMaxLength.Visible = editFields.HasFlag(FormController.Fields.MaxLength);
            trChecked.Visible = editFields.HasFlag(FormController.Fields.Checked);
            trListItems.Visible = trListOptions.Visible = trListItemToSave.Visible = editFields.HasFlag(FormController.Fields.ListItems);
            trAutoFillStates.Visible = trAutoFillCountries.Visible = trAutoFillDisplayValue.Visible = editFields.HasFlag(FormController.Fields.ListItems);
            // The cascade rows depend on the type alone, not on a flag.
            trCascadingDropdown.Visible = trCascadingDropdown2.Visible = trCascadingQuery.Visible = type == ControlType.DropDownList;
            lblCascadingParentMsg.Visible = objFormControlInfo.IsParentList;
            trRepeatDirection.Visible = editFields.HasFlag(FormController.Fields.RepeatDirection);
            trRepeatColumns.Visible = editFields.HasFlag(FormController.Fields.RepeatColumns);
            trValidators.Visible = editFields.HasFlag(FormController.Fields.Validators);
            lblRegExpMsg.Visible = editFields.HasFlag(FormController.Fields.RegEx);
            trHtmlEditor.Visible = editFields.HasFlag(FormController.Fields.HtmlEditor);
            uploadSettings.Visible = editFields.HasFlag(FormController.Fields.FileUpload);
            lblUploadTypeWizardMsg.Visible = type == ControlType.FileUpload && objFormCtl.Pages.Count > 1;
            trSubmitButton.Visible = editFields.HasFlag(FormController.Fields.SubmitButton);
            tblSendByOptions.Visible = editFields.HasFlag(FormController.Fields.SendValueBy);
            // Query options also need canEditQuery, so without it they stay hidden even for types
            // that support queries.
            dshQueryOptions.Visible = trFillListItems.Visible = canEditQuery && editFields.HasFlag(FormController.Fields.FieldQuery);
            trListTextValuePair.Visible = editFields.HasFlag(FormController.Fields.FillListItem);
            trFormula.Visible = type == ControlType.TextBox || type == ControlType.HiddenField;
            autoFillOptions.Visible = trAutoFill.Visible = editFields.HasFlag(FormController.Fields.AutoFillField);
            // The change handlers are called directly so the dependent rows match the bound
            // values. When auto-fill does not apply, its source and default-text rows are hidden
            // afterwards, overriding whatever the handler chose.
            lstAutoFillType_SelectedIndexChanged(this, EventArgs.Empty);
            if (!trAutoFill.Visible)
            {
                trAutoFillFrom.Visible = trAutoFillParam.Visible = trDefaultText.Visible = false;
            }
            // The image row is hidden first, and only the button-type handler, which runs just for
            // submit buttons, can show it again.
            trButtonImage.Visible = false;
            if (trSubmitButton.Visible)
            {
                lstButtonType_SelectedIndexChanged(this, EventArgs.Empty);
            }
            chkCascadingList_CheckedChanged(this, EventArgs.Empty);
            if (trFormula.Visible)
            {
                // CurrentPage is saved and put back around CreateCalxWizard so the editor keeps
                // working on the same page object.
                FormPageInfo objCurrentPage = objFormInfo.CurrentPage;
                CreateCalxWizard();
                objFormInfo.CurrentPage = objCurrentPage;
            }

            // The list-item and validator grids are bound last, from the field object chosen
            // above.
            dgListItems.DataSource = objFormControlInfo.ListItems;
            dgListItems.DataBind();
            dgValidators.DataSource = objFormControlInfo.Validators;
            dgValidators.DataBind();
        }

        /// <summary>
        /// Selects the item with this value; when no item has it, FindByValue returns null, IndexOf
        /// gives -1 and the selection is cleared.
        /// </summary>
        private static void SelectListValue(ListControl list, string value)
        {
            list.SelectedIndex = list.Items.IndexOf(list.Items.FindByValue(value));
        }

        #endregion
    }
}
