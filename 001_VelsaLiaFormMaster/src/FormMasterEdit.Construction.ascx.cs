/*
 * Builds the edit view's server-side control trees by hand: the grid of move/copy targets for
 * every form page, the list of fields that calculations can reference, and the design-time form
 * grid with its row and column manager links. Each builder reads the page layout from
 * objFormCtl.GetTableMatrix, which returns a zero-based [row, column] array of CellInfo, while the
 * loops run one-based from 1 to TableRows or TableColumns. CreateMoveTo switches
 * objFormInfo.CurrentPage to each page in turn and then restores it. CreateCalxWizard and
 * CreateForm both overwrite the shared tAry field. CreateForm also rebuilds the shared usedRows
 * and usedCols lists and hands the collected page scripts to objFormCtl.GeneratePageScripts after
 * the form table is placed in phForm.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using DotNetNuke.Entities;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Localization;
using Telerik.Web.UI;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Data.SqlClient;
using System.Transactions;
using VelsaLia.FormMaster.Business;
using VelsaLia.ClientFramework.Business;
using DotNetNuke.Entities.Users;

namespace VelsaLia.FormMaster
{
    public partial class FormMasterEdit : PortalModuleBase
    {
        #region "Construction"
        /// <summary>
        /// Fills tblMoveTo with a header, a pin and cancel bar, a page picker, and one
        /// hidden-or-shown grid per form page whose empty cells are LinkButtons raising the MoveTo
        /// command. The dropdown item values and the grid row IDs share the form "page" + PageNum,
        /// so client code can show the grid that matches the chosen page.
        /// </summary>
        private void CreateMoveTo()
        {
            // Rows are cleared before the preview check, so in preview mode the table is left
            // empty rather than holding a stale grid.
            tblMoveTo.Rows.Clear();

            Table tblPage;
            TableRow tr = null;
            TableCell tc = null;

            if (_previewMode == true)
            {
               return;  
            }
         
            //add header rows
            tr = new TableRow();
            tc = new TableCell();
            // The header cell spans the column count of the page being edited, which matches the
            // width of the spanning cells added further down.
            tc.ColumnSpan = objFormInfo.CurrentPage.TableColumns;
            tc.HorizontalAlign = HorizontalAlign.Center;
            tc.Attributes.Add("style", "white-space:nowrap;");
            
            Label lblHeader = new Label();
            lblHeader.ID = "lblMoveCopyHeader";
            lblHeader.Font.Bold = true;
            lblHeader.Font.Size = FontUnit.Point(10);
            lblHeader.ForeColor = System.Drawing.Color.Black;
            lblHeader.Text = Localization.GetString("MoveCtlHeader", LocalResourceFile);

            tc.Controls.Add(lblHeader);

            tr.Cells.Add(tc);
            tblMoveTo.Rows.Add(tr);

            //next add controls table (pin, cancel, dropdown list of pages)
            Table tblControls = new Table();
            tblControls.Width = Unit.Percentage(100);
            tblControls.BorderStyle = BorderStyle.None;
            tblControls.CellPadding = 0;
            tblControls.CellSpacing = 0;


            //first row of the controls: pin and cancel
            tr = new TableRow();
            tr.Attributes.Add("style", "border-bottom:1px solid black;");
            tc = new TableCell();
            tc.Attributes.Add("style", "border-right:1px solid black;");
            tc.Width = Unit.Percentage(50);
            tc.BorderStyle = BorderStyle.None;
            tc.HorizontalAlign = HorizontalAlign.Center;
            //***************************************************
            HyperLink cmdActionToggle = new HyperLink();
            cmdActionToggle.CssClass = "CommandButton";
            cmdActionToggle.TabIndex = 1000;
            cmdActionToggle.Font.Bold = true;
            cmdActionToggle.EnableViewState = false;
            cmdActionToggle.Text = Localization.GetString("Pin", LocalResourceFile);
            cmdActionToggle.ID = "hlPin";
            cmdActionToggle.NavigateUrl = "#";
            tc.Controls.Add(cmdActionToggle);
            tr.Cells.Add(tc);
            //***************************************************
            tc = new TableCell();
            tc.Width = Unit.Percentage(50);
            tc.BorderStyle = BorderStyle.None;
            tc.HorizontalAlign = HorizontalAlign.Center;
            // CausesValidation is off so that cancelling a move is not blocked by the form's
            // validators.
            LinkButton cmdCancelMove = new LinkButton();
            cmdCancelMove.Text = Localization.GetString("Cancel", LocalResourceFile);
            cmdCancelMove.ID = "cmdCancelMove";
            cmdCancelMove.CausesValidation = false;
            cmdCancelMove.CssClass = "CommandButton";
            cmdCancelMove.TabIndex = 1000;
            cmdCancelMove.Font.Bold = true;
            cmdCancelMove.EnableViewState = false;
            tc.Controls.Add(cmdCancelMove);
            tr.Cells.Add(tc);
            tblControls.Rows.Add(tr);
            
            //second row of the controls: page dropdownlist
            tr = new TableRow();
            tc = new TableCell();
            tc.BorderStyle = BorderStyle.None;
            tc.ColumnSpan = 2;
            tc.HorizontalAlign = HorizontalAlign.Center;
            // Each item's value is "page" + PageNum. For example, page 2 becomes "page2", which is
            // the ID given to that page's grid row below. The page being edited is preselected.
            DropDownList lstMoveToPage = new DropDownList();
            lstMoveToPage.ID = "lstMoveToPage";
            lstMoveToPage.CssClass = "tinyDropdown";
            lstMoveToPage.Width = Unit.Pixel(60);
            foreach (FormPageInfo objPageInfo in objFormCtl.Pages)
            {
                ListItem item = new ListItem(objPageInfo.ShortName, "page" + objPageInfo.PageNum);
                if (objFormInfo.CurrentPage.PageNum == objPageInfo.PageNum)
                {
                    item.Selected = true;
                }
                lstMoveToPage.Items.Add(item);
                
            }
            Label lblToPage = new Label();
            lblToPage.Text = Localization.GetString("ToPage", LocalResourceFile);
            lblToPage.CssClass = "tinylabel";
            lblToPage.Font.Bold = true;
            
            tc.Controls.Add(lblToPage);
            tc.Controls.Add(lstMoveToPage);
            tr.Cells.Add(tc);
            tblControls.Rows.Add(tr);


            //add controls table
            tc = new TableCell();
            tc.ColumnSpan = objFormInfo.CurrentPage.TableColumns;
            tc.Attributes.Add("style", "margin:0px;padding:0px;");
            tc.Controls.Add(tblControls);
            tr = new TableRow();
            tr.Cells.Add(tc);
            tblMoveTo.Rows.Add(tr);

            // Keeps the page being edited so it can be put back after the loop points CurrentPage
            // at every page in turn.
            FormPageInfo objCurrentPageInfo = objFormInfo.CurrentPage;
            foreach (FormPageInfo objPageInfo in objFormCtl.Pages)
            {
                tblPage = new Table();
                tblPage.CssClass = "PELNEREL_movetopage";
                tblPage.Width = Unit.Percentage(100);
                tblPage.BorderStyle = BorderStyle.None;
                tblPage.CellPadding = 0;
                tblPage.CellSpacing = 0;

                // Sets the form info to the page whose matrix is requested, so the form info and
                // the page number passed to GetTableMatrix agree.
                objFormInfo.CurrentPage = objPageInfo;
                CellInfo[,] tblAry = objFormCtl.GetTableMatrix(objFormInfo, objPageInfo.PageNum);
                // The loops are one-based while tblAry is zero-based, hence the r - 1 and c - 1
                // indexing. The last row drops its border.
                for (int r = 1; r <= objPageInfo.TableRows; r++)
                {
                    tr = new TableRow();
                    if (r == objPageInfo.TableRows)
                    {
                        tr.BorderStyle = BorderStyle.None;
                    }
                    for (int c = 1; c <= objPageInfo.TableColumns; c++)
                    {
                        tc = new TableCell();
                        if (c == objPageInfo.TableColumns)
                        {
                            //Last column, don't draw border to existing table, that would be a double border
                            tc.Attributes.Add("style", "border-right:none;");
                        }
                        if (objPageInfo.TableColumns == 1)
                        {
                            //this is for the condition where the site has a 1 column table but the user elected to use 2 and we had to add 
                            //label and control cells - two in the cellgrid but only one in that public table.  We need to make sure
                            //we are flush with the label and the control, so span the 1 real column with colspan = 2.
                            tc.ColumnSpan = 2;
                        }
                        tc.Wrap = false;
                        CellInfo objCell = tblAry[r - 1, c - 1];
                        // Spanned cells still get an empty TableCell, because the Add at the end
                        // of the column loop runs for every cell.
                        if (objCell.IsSpanned == false)
                        {
                            // Only free cells become move targets. Occupied cells are drawn as
                            // blank placeholders.
                            if (objCell.IsEmpty == true)
                            {
                                //emulate action links added to the spans
                                LinkButton cmdMoveTo = null;
                                cmdMoveTo = new LinkButton();
                                cmdMoveTo.Text = "R:" + r.ToString() + "-C:" + c.ToString();
                                // Page, row and column make the ID unique across all page grids.
                                // For example, page 2, row 3, column 1 gives ID
                                // "cmdMoveToCell2_3_1" and argument "2,3,1", which cmdMove_Click
                                // receives through the Command event.
                                cmdMoveTo.ID = string.Format("cmdMoveToCell{0}_{1}_{2}", objPageInfo.PageNum, r, c); 
                                cmdMoveTo.CommandName = FormController.MoveDirection.MoveTo.ToString();
                                cmdMoveTo.CommandArgument = string.Format("{0},{1},{2}", objPageInfo.PageNum, r, c);
                                cmdMoveTo.CausesValidation = false;
                                cmdMoveTo.CssClass = "CommandButton";
                                cmdMoveTo.ToolTip = string.Format(Localization.GetString("MoveCopyToolTip", LocalResourceFile), r, c); ;
                                cmdMoveTo.TabIndex = 1000;
                                cmdMoveTo.Font.Bold = false;
                                cmdMoveTo.Font.Size = FontUnit.XXSmall;
                                cmdMoveTo.EnableViewState = false;
                                cmdMoveTo.OnClientClick = "jQuery().HideMoveCopyTo();";
                                // The handler is attached each time the grid is built. Dynamic
                                // controls must be recreated with the same IDs on postback for
                                // ASP.NET to raise this Command event.
                                cmdMoveTo.Command += new CommandEventHandler(cmdMove_Click);
                                tc.Attributes.Add("onmouseover", " this.className='cellHoverON'; ");
                                tc.Attributes.Add("onmouseout", " this.className='cellHoverOFF'; ");
                                tc.CssClass = "cellHoverOFF";
                                tc.Controls.Add(cmdMoveTo);
                                
                            }
                            else
                            {
                                // An occupied cell shows a non-breaking space. If hdnManagerLoc
                                // holds a location, the matching cell is marked with the
                                // MoveSource class.
                                tc.Text = "&#160;";
                                if (String.IsNullOrEmpty(hdnManagerLoc.Value) == false)
                                {
                                    // Only Row and Col are compared, so a cell at the same
                                    // position is marked on every page grid that has an occupied
                                    // cell there.
                                    ControlLocation objMgrLoc = new ControlLocation(hdnManagerLoc.Value);
                                    if (objCell.Row == objMgrLoc.Row && objCell.Col == objMgrLoc.Col)
                                    {
                                        tc.CssClass = "MoveSource";
                                    }
                                }
                            }
                        }
                        tr.Cells.Add(tc);
                    }
                    tblPage.Rows.Add(tr);
                }

                tc = new TableCell();
                tc.BorderStyle = BorderStyle.None;
                tc.ColumnSpan = objPageInfo.TableColumns;
                tc.Attributes.Add("style", "margin:0px;padding:0px;border-right:1px solid black;");
                tc.Controls.Add(tblPage);
                tr = new TableRow();
                // The row ID matches the dropdown value. Every grid except the page being edited
                // starts hidden with display:none.
                tr.ID = "page" + objPageInfo.PageNum;
                if (objPageInfo.PageNum != objCurrentPageInfo.PageNum)
                {
                    tr.Attributes.Add("style", "display:none;");
                }
                tr.CssClass = "PELNEREL_movetablerow";
                tr.Cells.Add(tc);
               
                tblMoveTo.Rows.Add(tr);
              
            }
            // Restores the page being edited, since later rendering reads objFormInfo.CurrentPage.
            objFormInfo.CurrentPage = objCurrentPageInfo;

        }
        /// <summary>
        /// Writes an h5 heading per page followed by a ul of the fields that calculations can
        /// reference, then adds the whole div to pnlCalxFields. Each li carries its reference in
        /// data-value.
        /// </summary>
        private void CreateCalxWizard()
        {
            HtmlGenericControl d = new HtmlGenericControl("div");
            CellInfo c = null;
            foreach (FormPageInfo objFormPageInfo in objFormCtl.Pages)
            {
                HtmlGenericControl h = new HtmlGenericControl("h5");
                h.InnerText = objFormPageInfo.ShortName;
                d.Controls.Add(h);
                HtmlGenericControl u = new HtmlGenericControl("ul");
                u.Attributes.Add("class", "fields");
                // Overwrites the shared tAry with each page's matrix, so after this method tAry
                // holds the last page's matrix.
                this.tAry = objFormCtl.GetTableMatrix(objFormInfo, objFormPageInfo.PageNum);
                // The outer loop walks columns, so fields are listed down column 1 first, then
                // down column 2, and so on.
                for (int col = 1; col <= objFormPageInfo.TableColumns; col++)
                {
                    for (int row = 1; row <= objFormPageInfo.TableRows; row++)
                    {
                        // An index outside the matrix is caught, and that position is skipped.
                        try
                        {
                            if (tAry[row - 1, col - 1] != null)
                            {
                                c = tAry[row - 1, col - 1];
                            }
                        }
                        catch (Exception)
                        {
                            continue;
                        }
                        if (c != null && !c.IsEmpty)
                        {
                            // Only the six listed value-holding control types get an entry. Any
                            // other type falls through the switch and is left out.
                            switch (c.FormControlInfo.Type)
                            {
                                case ControlType.TextBox:
                                case ControlType.DropDownList:
                                case ControlType.CheckBox:
                                case ControlType.CheckBoxList:
                                case ControlType.RadioButtonList:
                                case ControlType.HiddenField:
                                    HtmlGenericControl li = new HtmlGenericControl("li");
                                    // For CalcId 4 and FieldName "Email", data-value is "$4" and
                                    // both the title and the text are "$4-Email".
                                    li.Attributes.Add("data-value", string.Format("${0}", c.FormControlInfo.CalcId));
                                    string txt = string.Format("${0}-{1}", c.FormControlInfo.CalcId, c.FormControlInfo.FieldName);
                                    li.Attributes.Add("title", txt);
                                    li.InnerText = txt;
                                    u.Controls.Add(li);
                                    break;
                            }
                        }
                    }
                }
                // A page with no listed fields keeps its heading but gets no list. After a
                // non-empty list a clear:both div ends any floating of its items.
                if (u.Controls.Count > 0)
                {
                    d.Controls.Add(u);
                    HtmlGenericControl div = new HtmlGenericControl("div");
                    div.Attributes.Add("style", "clear:both");
                    d.Controls.Add(div);
                }
                
            }
            pnlCalxFields.Controls.Add(d);
            
        }
        /// <summary>
        /// Renders the current page as an editable design grid inside phForm. The outer table holds
        /// a nested form table whose first row has column manager links and whose first cell in
        /// each row is a row manager link. Label and control cells come from AddCellControls. Rows
        /// for CC-me, a placeholder submit button and the required-field note follow, and page
        /// scripts are generated last.
        /// </summary>
        private void CreateForm()
        {

            Table tblTotal = new Table();
            Table tbl = new Table();
            TableRow tr = null;
            TableCell tcL = null;
            TableCell tcR = null;
            int r = 0;
            int c = 0;
            CellInfo objCell = null;
            bool bolShowLabelInRow = false;

            string style = string.Empty;
            string formTableStyle = string.Empty;
            // The scripts dictionary is fetched at the start and passed to GeneratePageScripts
            // only after the table has been placed in phForm.
            Dictionary<string, List<string>> pageScripts = Utility.GetPageScriptsDictionary();

            phForm.Controls.Clear();

            // Preview mode hands rendering to the controller, using the responsive builder when
            // ResponsiveLayout is set, and skips all design-time markup.
            if (this._previewMode == true)
            {
                if (this.objFormSettings.ResponsiveLayout)
                {
                    this.objFormCtl.CreateFormRwd(this.ModuleId, this.phForm, true);
                }
                else
                {
                    this.objFormCtl.CreateForm(this.ModuleId, this.phForm, true);
                }
                return;

            }
            

            //add tables for better form rendering
            tblTotal.ID="PELNEREL_MainFormTable";

            Utility.GetPageDocType(phForm);

            //Figure out inline CSS width, if it's set by user               
            if (string.IsNullOrEmpty(objFormSettings.TableWidth) == false)
            {
                // Unit.Parse normalises the setting. For example, "500" becomes "500px" and "80%"
                // stays "80%", which makes the style "width: 500px;". Text that Unit.Parse cannot
                // read throws a FormatException.
                style += string.Format("width: {0};", System.Web.UI.WebControls.Unit.Parse(objFormSettings.TableWidth).ToString());
            }
            //Figure out inline CSS alignment, if it's set by user
            switch (objFormSettings.TableAlignment)
            {
                case HorizontalAlign.Left:
                    style += "margin: 0px auto 0px 0px;";
                    break;
                case HorizontalAlign.Right:
                    style += "margin: 0px 0px 0px auto;";
                    break;
                case HorizontalAlign.Center:
               
                    style += "margin: 0px auto;";
                    break;
                default:
               
                    break;
            }
            //Create table
            if (string.IsNullOrEmpty(style) == false)
            {
                tblTotal.Attributes.Add("style", style);
            }

            //Figure out inline CSS alignment for nested table
            switch (objFormSettings.FormTableAlignment)
            {
                case HorizontalAlign.Left:
                    formTableStyle += "margin: 0px auto 0px 0px;";
                    break;
                case HorizontalAlign.Right:
                    formTableStyle += "margin: 0px 0px 0px auto;";
                    break;
                case HorizontalAlign.Center:

                    formTableStyle += "margin: 0px auto;";
                    break;
                default:

                    break;
            }

             //Figure out inline CSS width for nested table, if it's set by user          
            if (string.IsNullOrEmpty(objFormSettings.FormTableWidth) == false)
            {
                formTableStyle += string.Format("width: {0};", System.Web.UI.WebControls.Unit.Parse(objFormSettings.FormTableWidth).ToString());
            }

            //Figure out inline CSS height for nested table, if it's set by user
            if (string.IsNullOrEmpty(objFormSettings.FormTableHeight) == false)
            {
                formTableStyle += string.Format("height: {0};", System.Web.UI.WebControls.Unit.Parse(objFormSettings.FormTableHeight).ToString());
            }

            //Add inline style for nested table if necessary
            if (string.IsNullOrEmpty(formTableStyle) == false)
            {
                tbl.Attributes.Add("style", formTableStyle);
            }


            // The outer table takes its class from objFormInfo.TableClass, while the nested table
            // below takes objFormSettings.TableClass.
            if (string.IsNullOrEmpty(this.objFormInfo.TableClass) == false)
            {
                tblTotal.CssClass = this.objFormInfo.TableClass;
            }
            //Add css class from admin options for first table if it's defined
            if (string.IsNullOrEmpty(objFormSettings.TableClass) == false)
            {
                tbl.CssClass = objFormSettings.TableClass;
            }
            
            //Empty row
            tr = new TableRow();

            //Empty cell
            tcR = new TableCell();

           //Add actual form table to cell
            tcR.Controls.Add(tbl);

            //Add cell to row
            tr.Cells.Add(tcR);

            //Add row to form table
            tblTotal.Rows.Add(tr);

            // The design-time classes are appended with a leading space, so they combine with any
            // class set above.
            if (objFormSettings.UseDefaultFieldFormatting == true)
            {
                tbl.CssClass += " designTimeTable PELNEREL_FormItem";
            }
            else
            {
                tbl.CssClass += " designTimeTable";
            }
            
            tbl.CellPadding = 0;
            tbl.CellSpacing = 0;

            // The current page's matrix is stored in the shared tAry, which the usage scan, the
            // cell loop and the final recount all read.
            this.tAry = objFormCtl.GetTableMatrix(objFormInfo, objFormInfo.CurrentPage.PageNum);

            // The header row starts with a blank corner cell above the column of row manager
            // links.
            tr = new TableRow();
            tcL = null;
            tcR = null;
            //Header row
            tcL = new TableCell();
            tcL.CssClass = "RowColMgrOFF";
            tr.Cells.Add(tcL);

            // In this scan r walks columns and c walks rows, so tAry[c - 1, r - 1] is still
            // indexed as [row, column]. A row or column is recorded as used when any cell in it is
            // filled or covered by a span.
            usedRows.Clear();
            usedCols.Clear();

            for (r = 1; r <= objFormInfo.CurrentPage.TableColumns; r++)
            {
                for (c = 1; c <= objFormInfo.CurrentPage.TableRows; c++)
                {
                    if (tAry[c - 1, r - 1] != null)
                    {
                        if (tAry[c - 1, r - 1].IsEmpty == false || tAry[c - 1, r - 1].IsSpanned == true)
                        {
                            //This row/column has data, so it needs to be drawn
                            if (!usedRows.Contains(c))
                                usedRows.Add(c);

                            if (!usedCols.Contains(r))
                                usedCols.Add(r);
                        }
                    }

                }
            }

            // maxDelete counts how many consecutive empty columns start at this one. For example,
            // with columns 3 and 4 empty and column 5 used, column 3 gets 2, column 4 gets 1 and
            // column 5 gets 0.
            int firstEmpty = 0;
            int maxDelete = 0;

            for (r = 1; r <= objFormInfo.CurrentPage.TableColumns; r++)
            {
                firstEmpty = 0;
                maxDelete = 0;
                if (IsColumnEmpty(r) == true)
                {
                    firstEmpty = r;
                    for (int t = firstEmpty; t <= objFormInfo.CurrentPage.TableColumns; t++)
                    {
                        if (IsColumnEmpty(t) == true)
                        {
                            ++maxDelete;
                        }
                        else
                        {
                            break;
                        }

                    }
                }
                tcL = new TableCell();
                tcL.HorizontalAlign = HorizontalAlign.Center;
                tcL.VerticalAlign = VerticalAlign.Middle;
                tcL.CssClass = "RowColMgrOFF";
                // With side labels each grid column is drawn as a label cell plus a control cell,
                // so its header spans 2.
                if (objFormInfo.CurrentPage.LabelPosition == LabelPosition.Side)
                {
                    //Allow for Left/Right to have two cells for header labels
                    tcL.ColumnSpan = 2;
                }

                LinkButton cmdColMgr = null;
                cmdColMgr = new LinkButton();
                cmdColMgr.Text = string.Format(Localization.GetString("ColMgr", this.LocalResourceFile), r);
                cmdColMgr.ID = "cmdColMgr_" + r.ToString();
                cmdColMgr.CommandName = "ManageColumn";
                // Arguments take the form "page,0,column". For example, page 1, column 3 gives
                // "1,0,3".
                cmdColMgr.CommandArgument = string.Format("{0},0,{1}", this._curPage, r);
                cmdColMgr.CausesValidation = false;
                cmdColMgr.CssClass = "CommandButton";
                cmdColMgr.ForeColor = System.Drawing.Color.Black;
                cmdColMgr.ToolTip = string.Format(Localization.GetString("ColMgrToolTip", this.LocalResourceFile), r);
                cmdColMgr.TabIndex = 1000;
                cmdColMgr.Font.Bold = true;
                cmdColMgr.EnableViewState = false;
                // The onclick returns the result of ShowRowColCont, and a false return stops the
                // postback. The call passes the page, row '0', the column, 15 minus the column
                // count, and maxDelete.
                cmdColMgr.OnClientClick = string.Format("return jQuery().ShowRowColCont('{0}','0','{1}','{2}','{3}');", this._curPage, r, 15 - this.objFormInfo.CurrentPage.TableColumns, maxDelete);
                tcL.Attributes.Add("onmouseover", " this.className='RowColMgrON'; ");
                tcL.Attributes.Add("onmouseout", " this.className='RowColMgrOFF'; ");
                tcL.Controls.Add(cmdColMgr);

                tr.Cells.Add(tcL);

            }
            tbl.Rows.Add(tr);

            // Each data row computes maxDelete for consecutive empty rows the same way the header
            // loop did for columns.
            for (r = 1; r <= objFormInfo.CurrentPage.TableRows; r++)
            {
                firstEmpty = 0;
                maxDelete = 0;
                if (IsRowEmpty(r) == true)
                {
                    firstEmpty = r;
                    for (int t = firstEmpty; t <= objFormInfo.CurrentPage.TableRows; t++)
                    {
                        if (IsRowEmpty(t) == true)
                        {
                            ++maxDelete;
                        }
                        else
                        {
                            break;
                        }

                    }
                }

                tr = new TableRow();
                tcL = null;
                tcR = null;
              

                //Track row
                tcR = new TableCell();
                tcR.HorizontalAlign = HorizontalAlign.Center;
                tcR.VerticalAlign = VerticalAlign.Middle;
                tcR.CssClass = "RowColMgrOFF";
                LinkButton cmdRowMgr = null;
                cmdRowMgr = new LinkButton();
                cmdRowMgr.Text = string.Format(Localization.GetString("RowMgr", this.LocalResourceFile), r);
                cmdRowMgr.ID = "cmdRowMgr_" + r.ToString();
                cmdRowMgr.CommandName = "ManageRow";
                // Row arguments take the form "row,page,0", while the client call below passes
                // page, row and '0' in that order.
                cmdRowMgr.CommandArgument = string.Format("{0},{1},0", r, this._curPage);
                cmdRowMgr.CausesValidation = false;
                cmdRowMgr.CssClass = "CommandButton";
                cmdRowMgr.ForeColor = System.Drawing.Color.Black;
                cmdRowMgr.ToolTip = string.Format(Localization.GetString("RowMgrToolTip", this.LocalResourceFile), r);
                cmdRowMgr.TabIndex = 1000;
                cmdRowMgr.Font.Bold = true;
                cmdRowMgr.EnableViewState = false;
                // The client call passes 200 minus the current row count, together with this row's
                // run of empty rows.
                cmdRowMgr.OnClientClick = string.Format("return jQuery().ShowRowColCont('{0}','{1}','0','{2}','{3}');", this._curPage, r, 200 - this.objFormInfo.CurrentPage.TableRows, maxDelete);
                tcR.Attributes.Add("onmouseover", " this.className='RowColMgrON'; ");
                tcR.Attributes.Add("onmouseout", " this.className='RowColMgrOFF'; ");
                tcR.Controls.Add(cmdRowMgr);
                tr.Cells.Add(tcR);
                
                //Enter and track data in columns
                for (c = 1; c <= objFormInfo.CurrentPage.TableColumns; c++)
                {
                    bolShowLabelInRow = false;
                    
                    try
                    {
                        if (tAry[r - 1, c - 1] != null)
                        {
                            objCell = tAry[r - 1, c - 1];
                        }
                    }
                    catch (Exception)
                    {

                    }
                    
                    // A spanned position adds no cell at all, because the cell that spans it
                    // already covers the slot through its RowSpan and ColumnSpan.
                    if (objCell.IsSpanned == false)
                    {
                        //normal cell
                        tcR = new TableCell();
                        tcR.VerticalAlign = VerticalAlign.Top;
                        tcR.RowSpan = objCell.RowSpan;
                        tcR.ColumnSpan = objCell.ColSpan;

                        // With side labels a label cell precedes the control cell. A cell spanning
                        // several grid columns must also cover the label slots inside its span.
                        // For example, ColSpan 2 gives a control span of 3, which with its label
                        // cell fills 4 slots.
                        if(objFormInfo.CurrentPage.LabelPosition == LabelPosition.Side)
                        {
                            //Allow for Left/Right to have two cells for table
                            tcL = new TableCell();
                            tcL.VerticalAlign = VerticalAlign.Top;
                            if (objCell.ColSpan > 1)
                            {
                                tcR.ColumnSpan = (objCell.ColSpan + 1);
                            }

                            tcL.RowSpan = objCell.RowSpan;
                        }


                        //Make label cells narrower
                        if (objCell.FormControlInfo != null)
                        {
                            // Labels and submit buttons have no separate caption. With HideLabel
                            // set, the label cell takes the whole width (ColSpan 2 gives span 4),
                            // the content goes into it, and the control cell is not added.
                            // Otherwise the control cell spans ColSpan * 2 - 1.
                            if(objCell.FormControlInfo.Type == ControlType.Label || objCell.FormControlInfo.Type == ControlType.SubmitButton)
                            {
                                if (objFormInfo.CurrentPage.LabelPosition == LabelPosition.Side)
                                {
                                    if(objCell.FormControlInfo.HideLabel)
                                    {
                                        tcL.ColumnSpan = (objCell.ColSpan * 2);
                                        bolShowLabelInRow = true;
                                    }
                                    else
                                    {
                                        tcR.ColumnSpan = ((objCell.ColSpan * 2) - 1);
                                    }
                                }
                                
                            }
                            
                            // When the content sits in the label cell it follows ControlAlign,
                            // defaulting to Left. Otherwise the label cell takes LabelAlign as it
                            // is.
                            if (tcL != null)
                            {
                                if(bolShowLabelInRow == true)
                                {
                                    if (objCell.FormControlInfo.ControlAlign == System.Web.UI.WebControls.HorizontalAlign.NotSet)
                                    {
                                        tcL.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Left;
                                    }
                                    else
                                    {
                                        tcL.HorizontalAlign = objCell.FormControlInfo.ControlAlign;
                                    }
                                }
                                else
                                {
                                    if (objCell.FormControlInfo.LabelAlign == System.Web.UI.WebControls.HorizontalAlign.NotSet)
                                    {
                                        tcL.HorizontalAlign = objCell.FormControlInfo.LabelAlign;
                                    }
                                    else
                                    {
                                        tcL.HorizontalAlign = objCell.FormControlInfo.LabelAlign;
                                    }
                                }
                                
                            }
                    
                            // A control cell with no alignment set falls back to Left.
                            if (objCell.FormControlInfo.ControlAlign == System.Web.UI.WebControls.HorizontalAlign.NotSet)
                            {
                                tcR.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Left; 
                            }
                            else
                            {
                                tcR.HorizontalAlign = objCell.FormControlInfo.ControlAlign;
                            }
                        }
                          
                        // When the label cell holds the content, AddCellControls receives null for
                        // the label cell and tcL as the control cell.
                        if (bolShowLabelInRow == true)
                        {
                            AddCellControls(objCell.FormControlInfo, null, tcL, r.ToString(), c.ToString());
                        }
                        else
                        {
                            AddCellControls(objCell.FormControlInfo, tcL, tcR, r.ToString(), c.ToString());
                        }
                        

                        //add cells
                        if (tcL != null)
                        {
                            tr.Cells.Add(tcL);
                        }
                        if (bolShowLabelInRow == false)
                        {
                            tr.Cells.Add(tcR);
                        }
                        
                    }
                   
                }
                //add row to table
                tbl.Rows.Add(tr);
            }


            // The CC-me row covers the grid columns plus the manager column. With side labels an
            // empty leading cell is added and the checkbox cell spans the rest. For example, 3
            // columns give 1 + 7 = 8 slots.
            if (objFormInfo.ShowCcMe == true)
            {
                tr = new TableRow();
                tcL = new TableCell();

                if (objFormInfo.CurrentPage.LabelPosition == LabelPosition.Side)
                {
                    //Allow for Left/Right to have two cells for buttons
                    
                    tcL.ColumnSpan = (objFormInfo.CurrentPage.TableColumns + 1) * 2 - 1;

                    TableCell c2 = new TableCell();
                    
                    tr.Cells.Add(c2);

                }
                else
                {
                    tcL.ColumnSpan = objFormInfo.CurrentPage.TableColumns + 1;
                }
               
                CheckBox chkCcMe = new CheckBox();
                chkCcMe.ID = "chkCcMe";
                chkCcMe.CssClass = "SubHead";
                chkCcMe.Text = Localization.GetString("ControlCcMe", LocalResourceFile);
                tcL.Controls.Add(chkCcMe);
                tr.Cells.Add(tcL);

                //add row to table
                tbl.Rows.Add(tr);
            }
            // When _hasSubmitButton is false after all cells are added, a disabled submit link is
            // shown so the designer still sees where the button will appear.
            if (_hasSubmitButton == false)
            {
                tr = new TableRow();
                tcL = new TableCell();

                if (objFormInfo.CurrentPage.LabelPosition == LabelPosition.Side)
                {
                    //Allow for Left/Right to have two cells for buttons
                    tcL.ColumnSpan = (objFormInfo.CurrentPage.TableColumns + 1) * 2;
                }
                else
                {
                    tcL.ColumnSpan = objFormInfo.CurrentPage.TableColumns + 1;
                }

                tcL.HorizontalAlign = HorizontalAlign.Center;
                tcL.Attributes.Add("style", "padding:5px;");
                LinkButton cmdControlDisabled = new LinkButton();
                cmdControlDisabled.ID = "cmdDisabledSubmit";
                cmdControlDisabled.Text = Localization.GetString("cmdSubmit.Text", LocalResourceFile);
                cmdControlDisabled.CssClass = "CommandButton";
                cmdControlDisabled.Enabled = false;
                tcL.Controls.Add(cmdControlDisabled);
                tr.Cells.Add(tcL);

                //add row to table
                tbl.Rows.Add(tr);
            }
           

            //If the form contains a required field, print a note on the bottom right corner about the required field(s)
            if (_hasRequiredFieldValidators == true)
            {
                tr = new TableRow();
                tcL = new TableCell();
                
                // The required-field note uses the same width as the rows above: (columns + 1) * 2
                // with side labels, or columns + 1 otherwise.
                if (objFormInfo.CurrentPage.LabelPosition == LabelPosition.Side)
                {
                    //Allow for Left/Right to have two cells for notes
                    tcL.ColumnSpan = (objFormInfo.CurrentPage.TableColumns + 1) * 2;
                }
                else
                {
                    tcL.ColumnSpan = objFormInfo.CurrentPage.TableColumns + 1;
                }
                
                tcL.HorizontalAlign = HorizontalAlign.Center;
                tcL.VerticalAlign = VerticalAlign.Middle;
                tcL.Attributes.Add("style", "padding:5px;");
                Label lblNotes = new Label();
                lblNotes.ID = "lblRequired";
                lblNotes.CssClass = "normal";
                // The note begins with the configured required-field symbol, followed by the
                // localized text.
                lblNotes.Text = objFormSettings.RequiredFieldSymbol + Localization.GetString("Required.Text", LocalResourceFile);
                tcL.Controls.Add(lblNotes);
                tr.Cells.Add(tcL);

                //add row to table
                tbl.Rows.Add(tr);
            }
                 
            // phForm is cleared again before the finished outer table is added, so it holds only
            // this render.
            phForm.Controls.Clear();
            phForm.Controls.Add(tblTotal);

            //recalculate the used rows and columns
            usedRows.Clear();
            usedCols.Clear();

            for (c = 1; c <= objFormInfo.CurrentPage.TableColumns; c++)
            {
                for (r = 1; r <= objFormInfo.CurrentPage.TableRows; r++)
                {
                    if (tAry[r - 1, c - 1] != null)
                    {
                        if (tAry[r - 1, c - 1].IsEmpty == false || tAry[r - 1, c - 1].IsSpanned == true)
                        {
                            //This row/column has data, so it needs to be drawn
                            if (!usedRows.Contains(r))
                                usedRows.Add(r);

                            if (!usedCols.Contains(c))
                                usedCols.Add(c);
                        }
                    }
                    
                }
            }
            
            // The Dispatcher control of the module that LoaderCtl points to decides whether the
            // page scripts are generated with partial rendering support.
            ModuleController moduleCtl = new ModuleController();
            ModuleInfo currentModuleInfo = moduleCtl.GetModule(LoaderCtl.ModuleId);
            ModuleControlInfo control = ModuleControlController.GetModuleControlByControlKey("Dispatcher", currentModuleInfo.ModuleDefID);
            objFormCtl.GeneratePageScripts(phForm, pageScripts, true, control.SupportsPartialRendering);
  
        }
        #endregion "Construction"
    }
}
