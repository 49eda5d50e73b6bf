/*
 * Form designer handlers that edit the page layout held as XML in xDoc and then rebuild the
 * editor. Column and row moves read a cell matrix of the current page into tAry and rewrite the
 * TableCol or TableRow attributes of the controls they find. They keep validator positions in
 * step, then grow or shrink the page size on objFormInfo. The span, tab-index, reset and
 * control-update handlers change xDoc through objFormCtl and call SaveFormDefinition, then
 * BindDesignForm, CreateForm and CreateMoveTo to redraw. The other handlers switch pages, preview
 * mode and the visible parts of the control editor, sharing oCtlLoc, ViewState["ControlLocation"]
 * and the currentPage hidden field.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml.Linq;
using VelsaLia.FormMaster.Business;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using Telerik.Web.UI;
namespace VelsaLia.FormMaster
{
    public partial class FormMasterEdit : PortalModuleBase
    {
        /// <summary>
        /// Handles the work done during the process of moving a column
        /// </summary>
        /// <param name="loc">Referenced control location</param>
        private void ColumnMgr(ControlLocation loc)
        {
            // Shifts each control at or right of loc.Col by the count chosen in the insert or
            // delete list, then resizes the page. Which list is used depends only on rdoInsert.
            // Example: with 4 columns and 2 inserted at column 3, controls in columns 4 and 3 move
            // to 6 and 5, and the page grows to 6 columns.
            XElement oControl;
            XAttribute oNode;
            int iPosMove;
            int start;
            int finish;
            short counter;
            int iRowLoc = 0;
            int iColLoc = 0;
            // One location object is reused for every moved control. Page is set once, while Row
            // and Col are rewritten per cell before the validators are repositioned.
            var oNewLoc = new ControlLocation();

            // The matrix is a snapshot taken before any attribute changes and is indexed [row-1,
            // col-1]. It tells which cells hold a control, while the control itself is looked up
            // by its live attributes in xDoc.
            tAry = objFormCtl.GetTableMatrix(objFormInfo, objFormInfo.CurrentPage.PageNum);

            //convenient place to set this.
            oNewLoc.Page = objFormInfo.CurrentPage.PageNum;

            if (rdoInsert.Checked)
            {
                // Number of columns to add. The loop runs from the last column down to loc.Col, so
                // each column is handled before anything is moved into it; an upward loop would
                // let the attribute lookup below find a control that was already shifted.
                iPosMove = int.Parse(lstNumToInsert.SelectedValue);

                start = objFormInfo.CurrentPage.TableColumns;
                finish = loc.Col;
                counter = -1;
                for (int i = start; i >= finish; i = i + counter)
                {
                    // The lookup lambda compares against iColLoc and iRowLoc, so they are set to
                    // the current cell before the query runs.
                    iColLoc = i;
                    for (int j = 1; j <= objFormInfo.CurrentPage.TableRows; j++)
                    {

                        oNewLoc.Row = j;

                        iRowLoc = j;

                        if (!tAry[j - 1, i - 1].IsEmpty)
                        {
                            // Takes the first Control element whose TableRow and TableCol
                            // attributes, parsed as integers, equal the current cell.
                            oControl = xDoc.Root.Elements("Controls").Elements("Control").Where(p => Convert.ToInt32(p.Attribute("TableRow").Value) == iRowLoc && Convert.ToInt32(p.Attribute("TableCol").Value) == iColLoc).FirstOrDefault();

                            oNode = oControl.Attribute("TableCol");
                            if (oNode != null)
                            {
                                // New column is the old one plus the shift; for example, column 3
                                // with 2 inserted becomes 5.
                                oNode.Value = (i + iPosMove).ToString();

                                //update details on validators.
                                oNewLoc.Col = int.Parse(oNode.Value);
                                // The control's validators are given the new cell so they move
                                // with it.
                                objFormCtl.SetValidatorControlsPosition(oControl, oNewLoc);
                            }
                        }

                    }
                }
            }
            else
            {
                // Deleting uses a negative shift. The loop runs upward from loc.Col, so each moved
                // control lands in a column the loop has already passed or never visits, and the
                // live lookup does not meet it again. With 1 deleted, a control in column 4 moves
                // to column 3.
                iPosMove = int.Parse(lstNumToDelete.SelectedValue) * -1;

                start = loc.Col;
                finish = objFormInfo.CurrentPage.TableColumns;
                counter = 1;
                for (int i = start; i <= finish; i = i + counter)
                {
                    iColLoc = i;
                    for (int j = 1; j <= objFormInfo.CurrentPage.TableRows; j++)
                    {

                        oNewLoc.Row = j;

                        iRowLoc = j;

                        if (!tAry[j - 1, i - 1].IsEmpty)
                        {
                            // Same attribute lookup as in the insert branch, run against the
                            // current cell.
                            oControl = xDoc.Root.Elements("Controls").Elements("Control").Where(p => Convert.ToInt32(p.Attribute("TableRow").Value) == iRowLoc && Convert.ToInt32(p.Attribute("TableCol").Value) == iColLoc).FirstOrDefault();

                            oNode = oControl.Attribute("TableCol");
                            if (oNode != null)
                            {
                                // Old column plus the negative shift; for example, column 5 with 2
                                // deleted becomes 3.
                                oNode.Value = (i + iPosMove).ToString();
                                //update details on validators.
                                oNewLoc.Col = int.Parse(oNode.Value);
                                objFormCtl.SetValidatorControlsPosition(oControl, oNewLoc);
                            }
                        }

                    }
                }
            }

            //update table size
            objFormInfo.CurrentPage.TableColumns = Convert.ToByte(((objFormInfo.CurrentPage.TableColumns + iPosMove) <= 0) ? 1 : (objFormInfo.CurrentPage.TableColumns + iPosMove));
            // The size set just above never drops below one: 3 columns less 5 gives -2 and is
            // stored as 1, while a sum over 255 makes Convert.ToByte throw. The size list then
            // moves to the item with the matching value, and IndexOf yields -1 when none matches.
            lstTableColumns.SelectedIndex = lstTableColumns.Items.IndexOf(lstTableColumns.Items.FindByValue(objFormInfo.CurrentPage.TableColumns.ToString()));

            // The edited XML is saved first, then the form info carrying the new table size is
            // stored through the controller.
            SaveFormDefinition();
            objFormCtl.Update(objFormInfo);
        }

        /// <summary>
        /// Handles the work done during the process of moving a row
        /// </summary>
        /// <param name="loc">Referenced control location</param>
        private void RowManager(ControlLocation loc)
        {
            // Row counterpart of ColumnMgr, shifting controls at or below loc.Row. Example: with 5
            // rows and 1 inserted at row 2, rows 5 to 2 move to 6 to 3, and the page's row total
            // becomes 6.
            XElement oControl;
            XAttribute oNode;
            int iPosMove;
            int start;
            int finish;
            short counter;
            int iRowLoc = 0;
            int iColLoc = 0;
            var oNewLoc = new ControlLocation();

            // Same snapshot as for columns; here the outer loop variable is the row, so it is the
            // first index.
            tAry = objFormCtl.GetTableMatrix(objFormInfo, objFormInfo.CurrentPage.PageNum);

            //convenient place to set this.
            oNewLoc.Page = objFormInfo.CurrentPage.PageNum;

            if (rdoInsert.Checked)
            {
                // Rows to add, processed from the bottom row up so that a row is handled before
                // controls are moved into it.
                iPosMove = int.Parse(lstNumToInsert.SelectedValue);

                start = objFormInfo.CurrentPage.TableRows;
                finish = loc.Row;
                counter = -1;
                for (int i = start; i >= finish; i = i + counter)
                {
                    iRowLoc = i;
                    for (int j = 1; j <= objFormInfo.CurrentPage.TableColumns; j++)
                    {
                        oNewLoc.Col = j;

                        iColLoc = j;

                        if (!tAry[i - 1, j - 1].IsEmpty)
                        {
                            // Finds the control sitting in the current cell by its live TableRow
                            // and TableCol values.
                            oControl = xDoc.Root.Elements("Controls").Elements("Control").Where(p => Convert.ToInt32(p.Attribute("TableRow").Value) == iRowLoc && Convert.ToInt32(p.Attribute("TableCol").Value) == iColLoc).FirstOrDefault();

                            oNode = oControl.Attribute("TableRow");
                            if (oNode != null)
                            {
                                // New row is the old row plus the shift; for example, row 4 with 1
                                // inserted becomes 5.
                                oNode.Value = (i + iPosMove).ToString();

                                //update details on validators.
                                oNewLoc.Row = int.Parse(oNode.Value);
                                objFormCtl.SetValidatorControlsPosition(oControl, oNewLoc);
                            }
                        }

                    }
                }
            }
            else
            {
                // Rows to remove as a negative shift, processed from loc.Row downward through the
                // page so moved controls land on rows already passed.
                iPosMove = int.Parse(lstNumToDelete.SelectedValue) * -1;

                start = loc.Row;
                finish = objFormInfo.CurrentPage.TableRows;
                counter = 1;
                for (int i = start; i <= finish; i = i + counter)
                {
                    iRowLoc = i;
                    for (int j = 1; j <= objFormInfo.CurrentPage.TableColumns; j++)
                    {
                        oNewLoc.Col = j;

                        iColLoc = j;

                        if (!tAry[i - 1, j - 1].IsEmpty)
                        {
                            oControl = xDoc.Root.Elements("Controls").Elements("Control").Where(p => Convert.ToInt32(p.Attribute("TableRow").Value) == iRowLoc && Convert.ToInt32(p.Attribute("TableCol").Value) == iColLoc).FirstOrDefault();

                            oNode = oControl.Attribute("TableRow");
                            if (oNode != null)
                            {
                                // Old row plus the negative shift; for example, row 6 with 2
                                // deleted becomes 4.
                                oNode.Value = (i + iPosMove).ToString();
                                //update details on validators.
                                oNewLoc.Row = int.Parse(oNode.Value);
                                objFormCtl.SetValidatorControlsPosition(oControl, oNewLoc);
                            }
                        }

                    }
                }
            }

            //update table size
            objFormInfo.CurrentPage.TableRows = Convert.ToByte(((objFormInfo.CurrentPage.TableRows + iPosMove) <= 0) ? 1 : (objFormInfo.CurrentPage.TableRows + iPosMove));
            // Row total is clamped to at least one in the line above; for example, 2 rows less 3
            // stores 1. The row list then selects the matching value.
            lstTableRows.SelectedIndex = lstTableRows.Items.IndexOf(lstTableRows.Items.FindByValue(objFormInfo.CurrentPage.TableRows.ToString()));

            // The XML is persisted before the form info with its new row total.
            SaveFormDefinition();
            objFormCtl.Update(objFormInfo);
        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of a cell's lstColSpan list.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void ColSpanHandler(object sender, EventArgs e)
        {
            string[] arrValues = null;
            string strCol = null;
            string strRow = null;
            string strColSpan = null;
            // The cast throws for a sender that is not a DropDownList, so the null test only
            // catches a null sender.
            var list = (DropDownList)sender;
            if (list != null)
            {
                // The selected value packs column, row and span separated by semicolons; for
                // example, "3;2;2" means column 3, row 2, span 2. The controller takes the row
                // before the column.
                arrValues = list.SelectedValue.Split(new char[] { ';' });
                strCol = arrValues[0];
                strRow = arrValues[1];
                strColSpan = arrValues[2];

                objFormCtl.UpdateColSpan(xDoc, strRow, strCol, strColSpan);

                // Saves, then rebuilds the design grid, the rendered form and the move-to list so
                // they show the new span.
                SaveFormDefinition();
                BindDesignForm();
                CreateForm();
                CreateMoveTo();
            }
        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of a cell's lstRowSpan list.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void RowSpanHandler(object sender, EventArgs e)
        {
            string[] arrValues = null;
            string strCol = null;
            string strRow = null;
            string strRowSpan = null;
            var list = (DropDownList)sender;
            if (list != null)
            {
                // Same packed format with a row span as the third part; for example, "1;4;3" gives
                // column 1, row 4, span 3.
                arrValues = list.SelectedValue.Split(new char[] { ';' });
                strCol = arrValues[0];
                strRow = arrValues[1];
                strRowSpan = arrValues[2];

                objFormCtl.UpdateRowSpan(xDoc, strRow, strCol, strRowSpan);

                // Persist first, then redraw all three views, as for column spans.
                SaveFormDefinition();
                BindDesignForm();
                CreateForm();
                CreateMoveTo();
            }
        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of a cell's lstTabIndex list.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void TabIndexHandler(object sender, EventArgs e)
        {
            string[] arrValues = null;
            string strCol = null;
            string strRow = null;
            string strTabIndex = null;
            var list = (DropDownList)sender;
            if (list != null)
            {
                // Packed as column;row;tab index, split in that order and passed to the controller
                // with row before column.
                arrValues = list.SelectedValue.Split(new char[] { ';' });
                strCol = arrValues[0];
                strRow = arrValues[1];
                strTabIndex = arrValues[2];

                objFormCtl.UpdateTabIndex(xDoc, strRow, strCol, strTabIndex);

                // Saved before the redraw, so the rebuilt views read the new tab order.
                SaveFormDefinition();

                BindDesignForm();
                CreateForm();
                CreateMoveTo();
            }
        }

        /// <summary>
        /// Determines whether a column is empty.
        /// </summary>
        /// <param name="col">The col.</param>
        /// <returns>
        /// 	<c>true</c> if [is column empty] [the specified col]; otherwise, <c>false</c>.
        /// </returns>
        private bool IsColumnEmpty(int col)
        {
            // A column counts as empty when its number is not in usedCols, so the answer reflects
            // whatever usedCols held when it was last filled.
            return (!usedCols.Contains(col));
        }

        /// <summary>
        /// Determines whether a row is empty.
        /// </summary>
        /// <param name="row">The row.</param>
        /// <returns>
        /// 	<c>true</c> if [is row empty] [the specified row]; otherwise, <c>false</c>.
        /// </returns>
        private bool IsRowEmpty(int row)
        {
            // Same test for rows against usedRows.
            return (!usedRows.Contains(row));
        }

        /// <summary>
        /// Handles the Click event of the cmdResetForm control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void cmdResetForm_Click(object sender, EventArgs e)
        {
            // The controller resets xDoc, the result is saved, and both size lists return to their
            // first item before the views are rebuilt.
            objFormCtl.ResetForm(xDoc);
            SaveFormDefinition();
            this.lstTableColumns.SelectedIndex = 0;
            this.lstTableRows.SelectedIndex = 0;
            BindDesignForm();
            CreateForm();
            CreateMoveTo();
        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of the lstMode control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void lstMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Index 0 of lstMode means preview. The flag is also handed to Utility.AddSessionItem
            // under the key PreviewMode.
            _previewMode = (lstMode.SelectedIndex == 0);
            Utility.AddSessionItem("PreviewMode", _previewMode);
            // Preview disables update and reset and renders the form; design mode re-enables them
            // and binds the design grid instead.
            if (_previewMode)
            {
                cmdUpdate.Enabled = false;
                cmdResetForm.Enabled = false;
                CreateForm();
            }
            else
            {
                cmdUpdate.Enabled = true;
                cmdResetForm.Enabled = true;
                BindDesignForm();
            }
        }


        /// <summary>
        /// Handles the SelectedIndexChanged event of the lstFormPage control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void lstFormPage_SelectedIndexChanged(object sender, EventArgs e)
        {
            int savePageNum;
            int copyPageNum;
            int curPage = 0;

            // curPage stays 0 when the hidden field is not a number. Only the delete branch reads
            // it.
            Int32.TryParse(currentPage.Value, out curPage);

            try
            {
                // Besides page numbers, the list carries the actions new, copy and delete as
                // values.
                switch (lstFormPage.SelectedValue)
                {
                    case "new":
                        // The new page number is the item count less two; for example, 6 items
                        // give page 4. The hidden field then points at it, so the redraw shows the
                        // new page.
                        savePageNum = lstFormPage.Items.Count - 2;
                        objFormInfo.CurrentPage = AddFormPage(savePageNum);
                        currentPage.Value = savePageNum.ToString();
                        BindDesignForm();
                        CreateForm();
                        CreateMoveTo();
                        break;
                    case "copy":
                        // A copied page is numbered the same way as a new one and becomes current.
                        copyPageNum = lstFormPage.Items.Count - 2;
                        objFormInfo.CurrentPage = CopyFormPage(copyPageNum);
                        currentPage.Value = copyPageNum.ToString();
                        BindDesignForm();
                        CreateForm();
                        CreateMoveTo();
                        break;
                    case "delete":
                        var fpctl = new FormPageController();
                        // Deletes the stored page by form ID and the number in the hidden field,
                        // then drops it from the in-memory page list. int.Parse throws for a
                        // non-number, which the catch reports.
                        fpctl.DeleteFormPageByPageNum(objFormInfo.FormID, int.Parse(currentPage.Value));
                        objFormCtl.Pages.Remove(objFormCtl.Pages.Find(p => p.PageNum == Convert.ToInt32(currentPage.Value)));

                        // The controller checks the numbering of the remaining pages before a new
                        // current page is looked up.
                        objFormCtl.VerifyPageNumbers();

                        // The page before the deleted one becomes current; for example, deleting
                        // page 3 makes page 2 current. Deleting page 1, or a curPage of 0, falls
                        // back to page 1.
                        if (curPage > 1)
                        {
                            currentPage.Value = (curPage - 1).ToString();
                            _curPage = curPage - 1;
                        }
                        else
                        {
                            currentPage.Value = "1";
                            _curPage = 1;
                        }

                        // Find yields null when no remaining page has that number.
                        objFormInfo.CurrentPage = objFormCtl.Pages.Find(p => p.PageNum == _curPage);

                        BindDesignForm();
                        CreateForm();
                        CreateMoveTo();
                        break;
                    default:
                        // Any other value is a page number and becomes current directly.
                        currentPage.Value = lstFormPage.SelectedValue;
                        BindDesignForm();
                        CreateForm();
                        CreateMoveTo();
                        break;
                }
            }
            catch (Exception ex)
            {
                // Errors appear as a red module message and are logged.
                Skin.AddModuleMessage(_loaderCtl, ex.Message, ModuleMessage.ModuleMessageType.RedError);
                Exceptions.LogException(ex);
            }
        }

        /// <summary>
        /// Handles the Click event of the cmdControlUpdate control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void cmdControlUpdate_Click(object sender, EventArgs e)
        {
            FormControlInfo oFormControl = null;
            string strParentControl = string.Empty;

            try
            {
                // Works only when page validation passed and a cell has been picked, as shown by
                // ControlLocation in ViewState; otherwise nothing changes.
                if (Page.IsValid)
                {
                    if (ViewState["ControlLocation"] != null)
                    {
                        // The control at the picked cell is loaded. An empty cell gets a new
                        // control of the type chosen in lstType.
                        oFormControl = GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());

                        if (oFormControl == null)
                        {
                            oFormControl = objFormCtl.AddControl(xDoc, int.Parse(lstType.SelectedItem.Value).ToEnum<ControlType>(), oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());

                        }

                        if (oFormControl != null)
                        {
                            // Cascade flag and parent are read before FillFormControlInfo copies
                            // the editor fields over them, so a change can be detected afterwards.
                            bool cascadeSave = oFormControl.CascadingList;
                            strParentControl = oFormControl.ParentControlID;


                            FillFormControlInfo(oFormControl);

                            // The edited values go into xDoc, and the page data is set to the
                            // whole XML text.
                            objFormCtl.UpdateControlValues(xDoc, oFormControl);

                            objFormCtl.FormInfo.CurrentPage.PageData = xDoc.ToString();

                            // If a dropdown has just turned cascading on, the new parent is used.
                            // In every other case the parent captured before the edit is kept, so
                            // switching cascading off still rewrites the old parent's rule.
                            if (oFormControl.Type == ControlType.DropDownList && cascadeSave != oFormControl.CascadingList)
                            {
                                if (oFormControl.CascadingList)
                                {
                                    strParentControl = oFormControl.ParentControlID;
                                }
                            }

                            if (oFormControl.Type == ControlType.DropDownList)
                            {
                                var strFormFields = string.Empty;
                                // The cascade set is the group tied to that parent, and its one
                                // member with IsChildList false is taken as the parent.
                                // SingleOrDefault throws if more than one matches, which the outer
                                // catch reports.
                                List<FormControlInfo> cascadeSet = objFormCtl.GetCascadeSet(strParentControl);
                                var cascadeParent = cascadeSet.Where(c => c.IsChildList == false).SingleOrDefault();

                                if (cascadeParent != null)
                                {
                                    var frCtl = new FormFieldRulesController();
                                    var frInfoCollection = frCtl.GetByForm(objFormCtl.FormInfo.FormID);

                                    // Only a rule whose source field is the parent is rewritten.
                                    FormFieldRulesInfo curRule = frInfoCollection.Where(r => r.SourceField == cascadeParent.ID).SingleOrDefault(); //must be parent field.

                                    if (curRule != null)
                                    {
                                        // Every member of the set, parent included, joins a comma
                                        // list whose trailing comma is cut next; for example, IDs
                                        // 7, 9 and 12 give "7,9,12," and then "7,9,12". The set
                                        // holds at least the parent here, so the cut never gets a
                                        // negative length.
                                        foreach (FormControlInfo childControl in cascadeSet)
                                        {
                                            strFormFields = strFormFields + childControl.ID + ",";
                                        }

                                        strFormFields = strFormFields.Substring(0, strFormFields.Length - 1);

                                        curRule.FormFields = strFormFields;
                                        // The rule is replaced by deleting it and adding it again
                                        // with the new field list.
                                        frCtl.Delete(curRule.FieldRuleID);
                                        frCtl.Add(curRule);
                                    }
                                }
                            }

                            // Checkbox, label and submit-button controls have each validator
                            // deleted, and a checkbox list keeps only its ChkListValidator. Each
                            // validator is then written back with UpdateControlValues.
                            if (oFormControl.Validators.Count > 0)
                            {
                                FormControlInfo ctlInfo = null;

                                for (IEnumerator enumerator = oFormControl.Validators.GetEnumerator();
                                    enumerator.MoveNext();
                                    )
                                {
                                    ctlInfo = (FormControlInfo)enumerator.Current;

                                    //handle all controls that have an auto includes validator controls.
                                    if (oFormControl.Type == ControlType.CheckBox || oFormControl.Type == ControlType.Label || oFormControl.Type == ControlType.SubmitButton)
                                    {
                                        objFormCtl.DeleteValidatorControl(xDoc, oFormControl, ctlInfo.Type);
                                    }

                                    if (oFormControl.Type == ControlType.CheckBoxList)
                                    {
                                        if (ctlInfo.Type != ControlType.ChkListValidator)
                                        {
                                            objFormCtl.DeleteValidatorControl(xDoc, oFormControl, ctlInfo.Type);
                                        }
                                    }

                                    objFormCtl.UpdateControlValues(xDoc, ctlInfo);
                                }
                            }

                            // Persist the definition, then redraw the grid, the form and the
                            // move-to list.
                            SaveFormDefinition();

                            BindDesignForm();
                            CreateForm();
                            CreateMoveTo();
                        }
                    }
                }
            }
            catch (ThreadAbortException)
            {
            }
            catch (Exception exc)
            {
                // ThreadAbortException is caught above without a message. Any other failure is
                // shown in red and logged.
                Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
                Exceptions.LogException(exc);
            }
        }

        /// <summary>
        /// Handles the Click event of the cmdCancel control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void cmdCancel_Click(object sender, EventArgs e)
        {
            // Rebinds the design grid without saving anything.
            this.BindDesignForm();
        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of the lstType control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void lstType_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                // A submit button is refused when the form has more than one page. The editor is
                // rebound before the throw, and the catch turns the localized text into a red
                // message.
                if (lstType.SelectedValue.ToEnum<ControlType>() == ControlType.SubmitButton)
                {
                    if (objFormCtl.Pages.Count > 1)
                    {
                        BindControlForm();
                        throw new Exception(Localization.GetString("SubmitButtonError", LocalResourceFile));
                    }
                }

                // A file upload is refused unless the current page is the last; for example, on
                // page 2 of 3 the check fails.
                if (lstType.SelectedValue.ToEnum<ControlType>() == ControlType.FileUpload)
                {
                    if (_curPage < objFormCtl.Pages.Count)
                    {
                        BindControlForm();
                        throw new Exception(Localization.GetString("LabelUploadTypeWizardMsg", LocalResourceFile));
                    }
                }

                if (ViewState["ControlLocation"] != null)
                {

                    // The remaining checks apply only to a control that already exists at the
                    // picked cell.
                    FormControlInfo oFormControl = GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());

                    if (oFormControl != null)
                    {
                        // A control in a cascade, as parent or child, must stay a dropdown.
                        if (oFormControl.IsChildList || oFormControl.IsParentList)
                        {
                            if (lstType.SelectedValue.ToEnum<ControlType>() != ControlType.DropDownList)
                            {
                                throw new Exception(Localization.GetString("FieldCascadeChangeTypeViolation", LocalResourceFile));
                            }
                        }

                        if (lstType.SelectedValue.ToEnum<ControlType>() == ControlType.DropDownList)
                        {
                            // If ValidateDropdownList rejects the change, the type list is set
                            // back to the control's stored type and the editor is not rebound.
                            if (!ValidateDropdownList(oFormControl, 1))
                            {
                                //reset value.
                                lstType.SelectedIndex = lstType.Items.IndexOf(lstType.Items.FindByValue(oFormControl.Type.EnumToInt<ControlType>().ToString()));
                                return;

                            }
                        }

                        // A change to a checkbox list stops with a warning while the control has a
                        // validator other than ChkListValidator, since an update would delete such
                        // validators.
                        if (lstType.SelectedValue.ToEnum<ControlType>() == ControlType.CheckBoxList)
                        {
                            if (oFormControl.Validators.Count > 0)
                            {
                                FormControlInfo ctlInfo = null;
                                for (IEnumerator enumerator = oFormControl.Validators.GetEnumerator();
                                    enumerator.MoveNext();
                                    )
                                {
                                    ctlInfo = (FormControlInfo)enumerator.Current;

                                    if (ctlInfo.Type != ControlType.ChkListValidator)
                                    {
                                        Skin.AddModuleMessage(LoaderCtl, Localization.GetString("ChangeToCheckboxListOperation", LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                                        return;
                                    }
                                }
                            }
                        }
                    }

                    // bFormChange is set and the editor rebound for the new type only after every
                    // check passes.
                    bFormChange = true;
                    this.BindControlForm();
                }
            }
            catch (Exception exc)
            {
                // Failures here are shown but, unlike the other handlers, not logged.
                Skin.AddModuleMessage(_loaderCtl, exc.Message, ModuleMessage.ModuleMessageType.RedError);
            }

        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of the lstAutoFillType control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void lstAutoFillType_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The query results row is hidden on every change, and the switch then shows the rows
            // each source needs. A value no case covers leaves the other rows as they were.
            this.trQueryResults.Visible = false;

            switch (int.Parse(this.lstAutoFillType.SelectedValue).ToEnum<FormController.AutoFillType>())
            {
                // No autofill leaves only the default text row.
                case FormController.AutoFillType.None: //no autofill.
                    this.trAutoFillFrom.Visible = false;
                    this.trAutoFillParam.Visible = false;
                    this.trDefaultText.Visible = true;
                    break;
                // Membership shows the source row with the field list and hides the
                // server-variables list.
                case FormController.AutoFillType.Membership:
                    this.trAutoFillFrom.Visible = true;
                    this.trAutoFillParam.Visible = false;
                    this.trDefaultText.Visible = false;
                    this.lstAutoFillFieldFrom.Visible = true;
                    this.lstServerVariables.Visible = false;
                    break;
                // Session, URL and cookie sources, like the two query types below, take a
                // parameter instead of a source list.
                case FormController.AutoFillType.Session:
                case FormController.AutoFillType.Url:
                case FormController.AutoFillType.Cookie:
                    this.trAutoFillFrom.Visible = false;
                    this.trAutoFillParam.Visible = true;
                    this.trDefaultText.Visible = false;
                    break;
                case FormController.AutoFillType.FormQuery:
                    this.trAutoFillFrom.Visible = false;
                    this.trAutoFillParam.Visible = true;
                    this.trDefaultText.Visible = false;
                    break;
                case FormController.AutoFillType.FieldQuery:
                    this.trAutoFillFrom.Visible = false;
                    this.trAutoFillParam.Visible = true;
                    this.trDefaultText.Visible = false;
                    break;
                // Server variables reuse the source row but swap the field list for the
                // server-variables list.
                case FormController.AutoFillType.ServerVariables:
                    this.trAutoFillFrom.Visible = true;
                    this.trAutoFillParam.Visible = false;
                    this.trDefaultText.Visible = false;
                    this.lstAutoFillFieldFrom.Visible = false;
                    this.lstServerVariables.Visible = true;
                    break;
            }

            // Default text stays visible only for text boxes and hidden fields.
            if (trDefaultText.Visible)
            {
                var ctlType = int.Parse(this.lstType.SelectedValue).ToEnum<ControlType>();
                if (ctlType != ControlType.TextBox && ctlType != ControlType.HiddenField)
                {
                    this.trDefaultText.Visible = false;
                }
            }
        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of the lstButtonType control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void lstButtonType_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (ViewState["ControlLocation"] != null)
            {
                // An image button shows the image row. The preview stays hidden unless the control
                // at the picked cell has a stored image file.
                if (int.Parse(lstButtonType.SelectedValue).ToEnum<Business.ButtonType>() == Business.ButtonType.ImageButton)
                {
                    trButtonImage.Visible = true;
                    FormControlInfo info = null;

                    imgButton.Visible = false;
                    info = GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
                    if (info != null)
                    {
                        // ButtonImage holds a file ID, which is parsed and looked up within the
                        // current portal.
                        if (info.ButtonImage != string.Empty)
                        {
                            var ctlFile = new FileController();
                            FileInfo fileInfo = ctlFile.GetFileById(int.Parse(info.ButtonImage), PortalId);
                            if (fileInfo != null)
                            {
                                // The preview URL joins the portal home directory, folder and file
                                // name, and the label appends the same folder and file name.
                                imgButton.ImageUrl = PortalSettings.HomeDirectory + fileInfo.Folder + fileInfo.FileName;
                                imgButton.AlternateText = info.Label;
                                imgButton.Visible = true;
                                lblCurrentFile.Text = Localization.GetString("CurrentFile.Text", LocalResourceFile);
                                lblCurrentFile.Text += fileInfo.Folder + fileInfo.FileName;
                            }
                        }
                    }
                }
                else
                {
                    // Other button types hide the image row.
                    trButtonImage.Visible = false;
                }
            }

        }

        /// <summary>
        /// Handles the Click event of the cmdTestQuery control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void cmdTestQuery_Click(object sender, EventArgs e)
        {
            // Sends the field query text to TestQuery.
            TestQuery(txtFieldQuery.Text);
        }

        /// <summary>
        /// Handles the Click event of the cmdTestCascadingQuery control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void cmdTestCascadingQuery_Click(object sender, EventArgs e)
        {
            // Same test, using the cascading query box instead.
            TestQuery(txtCascadingFieldQuery.Text);
        }

        /// <summary>
        /// Handles the CheckedChanged event of the chkCascadingList control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void chkCascadingList_CheckedChanged(object sender, EventArgs e)
        {
            // Every cascade field, its required validator and the grid's first column follow the
            // checkbox together, so hidden fields are not validated.
            lblCascadeParent.Visible = chkCascadingList.Checked;
            lstCascadeParent.Visible = chkCascadingList.Checked;
            lblPromptText.Visible = chkCascadingList.Checked;
            txtPromptText.Visible = chkCascadingList.Checked;
            lblNotFoundText.Visible = chkCascadingList.Checked;
            txtNotFoundText.Visible = chkCascadingList.Checked;
            lblSelectText.Visible = chkCascadingList.Checked;
            txtSelectText.Visible = chkCascadingList.Checked;
            dgListItems.Columns[0].Visible = chkCascadingList.Checked;
            rfvCascadeParent.Enabled = chkCascadingList.Checked;
            rfvPromptText.Enabled = chkCascadingList.Checked;
            rfvNotFoundText.Enabled = chkCascadingList.Checked;
            rfvSelectText.Enabled = chkCascadingList.Checked;

            // The item grid is disabled while cascading is on and the parent list is still on its
            // first entry.
            if (chkCascadingList.Checked && lstCascadeParent.SelectedIndex == 0)
            {
                dgListItems.Enabled = false;
            }
            else
            {
                dgListItems.Enabled = true;
            }

        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of the lstCascadeParent control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void lstCascadeParent_SelectedIndexChanged(object sender, EventArgs e)
        {
            // With cascading on and the parent list on its first entry, the grid is disabled and
            // the required validator is run so its message shows.
            if (chkCascadingList.Checked && lstCascadeParent.SelectedIndex == 0)
            {
                dgListItems.Enabled = false;
                rfvCascadeParent.Validate();

            }
            else
            {
                // The grid's first child holds its rows. The last row is searched for the
                // lstNewCategory dropdown.
                var lastRowPos = dgListItems.Controls[0].Controls.Count - 1;

                // Looked up by the selected value of the parent list; the dropdown is then filled
                // with that control's list items.
                FormControlInfo oFormControl = objFormCtl.GetFormControlInfo(this.lstCascadeParent.SelectedValue);
                var ddl = (DropDownList)dgListItems.Controls[0].Controls[lastRowPos].FindControl("lstNewCategory");
                if (ddl != null)
                {
                    ddl.DataSource = oFormControl.ListItems;
                    ddl.DataBind();
                }

                dgListItems.Enabled = true;

            }


        }

        /// <summary>
        /// Handles the PageIndexChanged event of the dgListItems control.
        /// </summary>
        /// <param name="source">The source of the event.</param>
        /// <param name="e">The <see cref="System.Web.UI.WebControls.DataGridPageChangedEventArgs"/> instance containing the event data.</param>
        protected void dgListItems_PageIndexChanged(object source, DataGridPageChangedEventArgs e)
        {
            // Paging only applies while a cell is picked, and the editor is rebound to show the
            // new page of items.
            if (ViewState["ControlLocation"] != null)
            {
                dgListItems.CurrentPageIndex = e.NewPageIndex;
                BindControlForm();
            }
        }
    }

}
