/*
 * Helpers for the form editing control. They measure how far a grid cell can span, fill drop-downs
 * with the fields defined in the in-memory XML form definition, and inject a client script and
 * edit CSS read from files beside the control. They also auto-fill a list control with country or
 * region entries from the DotNetNuke list store. The fill handlers find or create the control at
 * the current grid location, add items to xDoc, then call SaveFormDefinition so the page data is
 * persisted. Grid lookups read the tAry cell array, and warnings go through LoaderCtl.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Web;
using System.Web.SessionState;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Linq;
using Microsoft.VisualBasic;

using DotNetNuke;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Security;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.UI.Skins;
using DotNetNuke.Framework.JavaScriptLibraries;
using System.Xml.Linq;
using VelsaLia.FormMaster.Business;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace VelsaLia.FormMaster
{
    public partial class FormMasterEdit : PortalModuleBase 
    {
        private string m_fieldToFind = string.Empty;

        private bool bFormChange = false;

        /// <summary>
        /// Module that warning messages are attached to. It falls back to this control whenever no
        /// other is assigned, so the getter never returns null.
        /// </summary>
        public PortalModuleBase LoaderCtl
        {
            get
            {
                if (this._loaderCtl == null)
                {
                    this._loaderCtl = this;
                }
                return this._loaderCtl;
            }
            set { this._loaderCtl = value; }
        }

        private string strLocation = "1,1";

        /// <summary>
        /// Layout grid of cells indexed zero-based by row and column; GetMaxColSpanValue reads it
        /// with 1-based row and column numbers minus one.
        /// </summary>
        CellInfo[,] tAry = new CellInfo[2, 2];

        /// <summary>
        /// Returns how many columns the control at the 1-based row and col could span. The count
        /// starts at 1 for its own column and adds each following column whose cells, across every
        /// row the control already spans, are empty or belong to the same control. Scanning stops
        /// at the first blocked column. Example: in a 4-column table with col 2 and row span 1, if
        /// column 3 is free and column 4 holds another control, the result is 2.
        /// </summary>
        protected int GetMaxColSpanValue(FormInfo objFormInfo, FormControlInfo objFormControlInfo, int row, int col)
        {
            int curVal = 1;
            bool isBlocked = false;

            CellInfo oTestCell = tAry[row - 1, col - 1];
            for (int i = col; i <= objFormInfo.CurrentPage.TableColumns - 1; i++)
            {
                // Rows are 1-based here, hence j - 1 below; i is already the zero-based index of
                // the column after col.
                for (int j = oTestCell.Row; j <= oTestCell.Row + oTestCell.RowSpan - 1; j++)
                {
                    CellInfo temp = tAry[j - 1, i];


                    // Occupied or spanned cells block only when owned by a different control, so a
                    // span the control already has can be kept or widened.
                    if ((!temp.IsEmpty) || (temp.IsSpanned))
                    {

                        if (!(oTestCell.FormControlInfo.IsEqualTo(temp.SpanOwner)))
                        {
                            isBlocked = true;
                            // This leaves only the row loop; the isBlocked check below ends the
                            // column scan.
                            break;
                        }
                    }
                }
                if (!isBlocked)
                {
                    curVal += 1;
                }
                else
                {
                    break;
                }
            }

            return curVal;
        }

        private bool _hasSubmitButton = false;
        private bool _hasRequiredFieldValidators = false;
        private List<int> usedRows = new List<int>();
        private List<int> usedCols = new List<int>();

        private void BindDynamicControls(DropDownList oListControl, bool includeCheckboxControls = true)
        {
            string sFieldID = null;
            string sFieldName = null;
            ControlType oType = ControlType.None;

            // The list is cleared only when the definition has at least one control, so with none
            // its existing items stay.
            if (xDoc.Root.Elements("Controls").Elements("Control").Count() > 0)
            {
                oListControl.Items.Clear();
            }
            foreach (XElement element in xDoc.Root.Elements("Controls").Elements("Control"))
            {
                // First() throws if a Control element lacks the Type, ID or FieldName attribute.
                oType = FormController.GetControlType(element.Attributes("Type").First().Value);
                if ((oType == ControlType.CheckBox || oType == ControlType.CheckBoxList) && !includeCheckboxControls)
                {
                    //if not including checkboxes then skip them
                }
                else
                {
                    sFieldID = element.Attributes("ID").First().Value;
                    sFieldName = element.Attributes("FieldName").First().Value;
                    // Labels are never offered; items show the field name and carry the control ID
                    // as their value.
                    if (!(oType == ControlType.Label))
                    {
                        oListControl.Items.Add(new ListItem(sFieldName, sFieldID));
                    }
                }
            }
        }
 
#region Web Form Designer Generated Code

        //This call is required by the Web Form Designer.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
        }

        private void Page_Init(System.Object sender, EventArgs e)
        {
            //CODEGEN: This method call is required by the Web Form Designer
            //Do not modify it using the code editor.
            InitializeComponent();
        }

#endregion

        private void AddInsertAtCursorScript()
        {
            // Without the script file the insert button is hidden rather than left wired to a
            // missing function.
            if (System.IO.File.Exists(Server.MapPath(base.ControlPath + "assets/js/InsertAtCursor.js")))
            {
                // The script is registered under the control type's name, so repeated calls on one
                // page don't duplicate the block.
                if (!(Page.ClientScript.IsClientScriptBlockRegistered(GetType(), GetType().ToString())))
                {
                    StreamReader fp;
                    fp = File.OpenText(Server.MapPath(base.ControlPath + "assets/js/InsertAtCursor.js"));
                    Page.ClientScript.RegisterClientScriptBlock(GetType(), GetType().ToString(), fp.ReadToEnd(), false);
                    fp.Close();
                }

                // The client function gets the query textbox and the token list by client ID. This
                // is set on every call, even when the script was already registered.
                cmdInsertQueryToken.OnClientClick = "return PELNEREL_InsertAtCursor('" + txtFieldQuery.ClientID + "','" + lstQueryTokens.ClientID + "'); ";
            }
            else
            {
                cmdInsertQueryToken.Visible = false;
            }
        }

        /// <summary>
        /// Reads editcss.txt, replaces the [TEMPLATEPATH] token with this control's template
        /// directory, and places the CSS in the page head. When the file is missing or neither
        /// placeholder exists, nothing is added.
        /// </summary>
        private void AddEditStyles()
        {
            if (System.IO.File.Exists(Server.MapPath(base.ControlPath + "editcss.txt")))
            {
                StreamReader fp;
                fp = File.OpenText(Server.MapPath(base.ControlPath + "editcss.txt"));
                string sCSS = fp.ReadToEnd();
                fp.Close();
                sCSS = sCSS.Replace("[TEMPLATEPATH]", this.TemplateSourceDirectory);

                var stylePlaceholder = (System.Web.UI.HtmlControls.HtmlGenericControl)Page.FindControl("StylePlaceholder");
                if (stylePlaceholder != null)
                {
                    // Only raw CSS goes here, since the StylePlaceholder element holds it
                    // directly; the fallback placeholder needs the style tag wrapped around it
                    // below.
                    stylePlaceholder.InnerText = sCSS;
                }
                else
                {
                    var headCssPlaceholder = (PlaceHolder)Page.FindControl("ClientDependencyHeadCss");
                    if (headCssPlaceholder != null)
                    {
                        sCSS = String.Format("<style type=\"text/css\">{0}</style>", sCSS);
                        var lc = new LiteralControl();
                        lc.Text = sCSS;
                        headCssPlaceholder.Controls.Add(lc);
                    }
                }



            }
        }

        /// <summary>
        /// Adds the regions of the country chosen in lstCountries as items of the list control at
        /// the current location. If that cell is empty, the control is created first.
        /// </summary>
        protected void cmdFillStates_Click(object sender, System.EventArgs e)
        {
            DotNetNuke.Common.Lists.ListEntryInfoCollection oList = null;

            ControlType oType = ControlType.DropDownList;

            if (Page.IsValid)
            {
                _objFormControlInfo = this.GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());

                if (_objFormControlInfo == null)
                {
                    // Maps the type drop-down value to a list control type; any other value keeps
                    // the DropDownList default.
                    switch (lstType.SelectedItem.Value)
                    {
                        case "2":
                            oType = ControlType.DropDownList;
                            break;
                        case "8":
                            oType = ControlType.ListBox;
                            break;
                        case "5":
                            oType = ControlType.RadioButtonList;
                            break;
                        case "4":
                            oType = ControlType.CheckBoxList;
                            break;
                    }

                    // A new control is filled from the edit form, written to xDoc and saved before
                    // any items are added.
                    _objFormControlInfo = objFormCtl.AddControl(xDoc, oType, oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
                    this.FillFormControlInfo(_objFormControlInfo);

                    objFormCtl.UpdateControlValues(xDoc, _objFormControlInfo);
                    SaveFormDefinition();
                }

                if (_objFormControlInfo != null)
                {
                    var listController = new DotNetNuke.Common.Lists.ListController();
                    // Regions are looked up under the parent key Country.<selected value>, and
                    // that same key is passed to AddListItem.
                    string listName = "Country." + lstCountries.SelectedValue;

                    oList = listController.GetListEntryInfoCollection("Region", listName);

                    foreach (DotNetNuke.Common.Lists.ListEntryInfo oEntry in oList)
                    {
                        // A value of 1 makes each item's display text the entry's value; otherwise
                        // the entry's text is shown, and its value is still kept as the item
                        // value.
                        if (lstAutoFillDisplayValue.SelectedValue == "1")
                        {
                            objFormCtl.AddListItem(xDoc, _objFormControlInfo, listName, oEntry.Value, oEntry.Value, false);
                        }
                        else
                        {
                            objFormCtl.AddListItem(xDoc, _objFormControlInfo, listName, oEntry.Text, oEntry.Value, false);
                        }

                    }
                    // One save after the loop persists all added items; the grid is then rebound
                    // to the control's updated items.
                    SaveFormDefinition();

                    dgListItems.DataSource = _objFormControlInfo.ListItems;
                    dgListItems.DataBind();
                }
                else
                {
                    // This is reached only when no control existed and AddControl returned none.
                    DotNetNuke.UI.Skins.Skin.AddModuleMessage(LoaderCtl, Localization.GetString("ListItemFill.ErrorMessage", this.LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                }
            }
        }

        /// <summary>
        /// Same flow as cmdFillStates_Click, but fills the whole country list and passes an empty
        /// key to AddListItem.
        /// </summary>
        protected void cmdFillCountries_Click(object sender, System.EventArgs e)
        {
            DotNetNuke.Common.Lists.ListEntryInfoCollection oList = null;

            ControlType oType = ControlType.DropDownList;

            if (Page.IsValid)
            {
                _objFormControlInfo = this.GetFormControlInfo(oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());

                if (_objFormControlInfo == null)
                {
                    switch (lstType.SelectedItem.Value)
                    {
                        case "2":
                            oType = ControlType.DropDownList;
                            break;
                        case "8":
                            oType = ControlType.ListBox;
                            break;
                        case "5":
                            oType = ControlType.RadioButtonList;
                            break;
                        case "4":
                            oType = ControlType.CheckBoxList;
                            break;
                    }

                    _objFormControlInfo = objFormCtl.AddControl(xDoc, oType, oCtlLoc.Row.ToString(), oCtlLoc.Col.ToString());
                    this.FillFormControlInfo(_objFormControlInfo);

                    objFormCtl.UpdateControlValues(xDoc, _objFormControlInfo);
                    SaveFormDefinition();
                }

                if (_objFormControlInfo != null)
                {
                    var listController = new DotNetNuke.Common.Lists.ListController();
                    oList = listController.GetListEntryInfoCollection("Country");

                    foreach (DotNetNuke.Common.Lists.ListEntryInfo oEntry in oList)
                    {
                        if (lstAutoFillDisplayValue.SelectedValue == "1")
                        {
                            objFormCtl.AddListItem(xDoc, _objFormControlInfo, string.Empty, oEntry.Value, oEntry.Value, false);
                        }
                        else
                        {
                            objFormCtl.AddListItem(xDoc, _objFormControlInfo, string.Empty, oEntry.Text, oEntry.Value, false);
                        }

                    }
                    SaveFormDefinition();

                    dgListItems.DataSource = _objFormControlInfo.ListItems;
                    dgListItems.DataBind();
                }
                else
                {
                    DotNetNuke.UI.Skins.Skin.AddModuleMessage(LoaderCtl, Localization.GetString("ListItemFill.ErrorMessage", this.LocalResourceFile), ModuleMessage.ModuleMessageType.YellowWarning);
                }
            }
        }

        private bool bAjaxDisabled = false;
        private bool _previewMode = false;
        private bool canEditQuery = true;
    }
}
