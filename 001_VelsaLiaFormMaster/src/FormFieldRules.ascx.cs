/*
 * Lets an editor define field rules for a module's form: each rule ties a source field and a value
 * (or a checked state) to a set of target fields. BindData fills the source dropdown, the target
 * checkbox list and the grid of existing rules, and every add or delete calls it again. The add
 * handler builds a comma-separated list of target ids, follows cascaded dropdown chains, and
 * rejects rules that target their own source or reverse an existing rule. Row binding turns the
 * stored ids into display names and wires up delete buttons; this relies on targetFields being
 * loaded in BindData before the grid binds. Errors are caught, logged and shown as red module
 * messages on the loader control set in Page_Load.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{
    public class FormFieldRules : DotNetNuke.Entities.Modules.PortalModuleBase
    {
        #region [ Web Form Designer Generated Code ]
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
        }
        private System.Object designerPlaceholderDeclaration;
        /// <summary>
        /// Control that receives module messages. Page_Load sets it to the grandparent; if it is
        /// never set, the LoaderCtl getter falls back to this control.
        /// </summary>
        private DotNetNuke.Entities.Modules.PortalModuleBase _loaderCtl = null;
        private FormSettings objFormSettings;
        private string strOperationSuccess;
        private string strInvalidQuery;
        /// <summary>
        /// Ids that the rule controller reports as targets for this form. RowDataBound reads it, so
        /// it has to be filled in BindData before the grid binds.
        /// </summary>
        private List<string> targetFields;

        protected System.Web.UI.WebControls.Label lblHeading;
        protected System.Web.UI.WebControls.GridView gvFieldRules;
        protected System.Web.UI.WebControls.DropDownList lstSourceField;
        protected System.Web.UI.WebControls.TextBox txtContains;
        protected System.Web.UI.WebControls.RequiredFieldValidator rfvContains;
        protected System.Web.UI.WebControls.LinkButton cmdAddRule;
        protected System.Web.UI.WebControls.Label lblChecked;
        protected System.Web.UI.WebControls.CheckBoxList chkLstFields;


        protected System.Web.UI.UserControl lblSourceField;

        protected System.Web.UI.WebControls.RequiredFieldValidator rfvSourceField;
        protected System.Web.UI.UserControl lblContains;
        protected System.Web.UI.UserControl lblShow;
        protected Fortunate.Web.CheckBoxListRequiredFieldValidator cblvFields;
        protected System.Web.UI.UserControl dummy;
        protected System.Web.UI.WebControls.Label lblCascadeNote;


        protected System.Web.UI.UserControl dummy2;
        protected System.Web.UI.WebControls.Label lblExistingRules;
        private void Page_Init(System.Object sender, System.EventArgs e)
        {
            //CODEGEN: This method call is required by the Web Form Designer
            //Do not modify it using the code editor.
            InitializeComponent();
        }
        #endregion

        #region [ Events ]

        private void Page_Load(object sender, System.EventArgs e)
        {
            try
            {

                //get the parent/loader control
                LoaderCtl = (DotNetNuke.Entities.Modules.PortalModuleBase)this.Parent.Parent;
                strOperationSuccess = DotNetNuke.Services.Localization.Localization.GetString("OperationSuccess", LocalResourceFile);
                strInvalidQuery = DotNetNuke.Services.Localization.Localization.GetString("InvalidQuery", LocalResourceFile);
                objFormSettings = Utility.GetFormSettings(ModuleId, 60);

                Utility.LocalizeGridView(gvFieldRules, LocalResourceFile);

				// The lists and grid are rebuilt only on the first request; on postbacks they keep
				// their view state so selections survive, and the event handlers rebind them after
				// a change.
				if (!Page.IsPostBack) {
					BindData ();
				}
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
            }

        }



        protected void lstSourceField_SelectedIndexChanged(object sender, EventArgs e)
        {
            txtContains.Visible = true;
            rfvContains.Enabled = true;
            lblChecked.Visible = false;

            // Index 0 is the "-1" placeholder added in BindData, so a field is looked up only when
            // a real one is chosen. Before that, the controls above reset the form to text-entry
            // mode.
            if (lstSourceField.SelectedIndex > 0)
            {
                FormController objFormController = new FormController(ModuleId);
                FormControlInfo objSourceField = objFormController.GetFormControlInfo(lstSourceField.SelectedValue);

                //Hide the contains field if this is a checkbox list
                if (objSourceField.Type == ControlType.CheckBox)
                {
                    txtContains.Visible = false;
                    rfvContains.Enabled = false;
                    lblChecked.Visible = true;
                }
            }
        }

        protected void cmdAddRule_Click(object sender, EventArgs e)
        {
            // Stops the add if the validators fail, for example when no source field or target
            // field is chosen.
            if (!Page.IsValid)
            {
                return;
            }

            try
            {
                FormFieldRulesController objController = new FormFieldRulesController();
                FormFieldRulesInfo objFieldRule = new FormFieldRulesInfo();
                FormController objFormController = new FormController(ModuleId);
                FormControlInfo objSourceField = objFormController.GetFormControlInfo(lstSourceField.SelectedValue);


                objFieldRule.FormID = objFormController.FormInfo.FormID;
                objFieldRule.SourceField = lstSourceField.SelectedValue;
                // The source's name and type are copied here because objSourceField is reused
                // further down for each target field.
                objFieldRule.SourceFieldName = objSourceField.FieldName;
                objFieldRule.FieldType = Convert.ToByte(objSourceField.Type);
                objFieldRule.ContainsValue = objSourceField.Type == Business.ControlType.CheckBox ? DotNetNuke.Services.Localization.Localization.GetString("Checked", LocalResourceFile).ToString() : txtContains.Text;

                string strTargetFields = string.Empty;
                // Builds a comma-separated id list with a trailing comma. For example, if 5 and 8
                // are checked and 8 is a parent list with child 9, whose child 10 is not a parent,
                // the result is "5,8,9,10,".
                foreach (ListItem objItem in chkLstFields.Items)
                {
                    if (objItem.Selected)
                    {
                        //Do not let the existing source field to be the source field itself
                        if (objItem.Value == objFieldRule.SourceField)
                        {
                            throw new Exception(DotNetNuke.Services.Localization.Localization.GetString("TargetSourceFieldError.Text", LocalResourceFile));
                        }

                        strTargetFields += objItem.Value + ",";
                        objSourceField = objFormController.GetFormControlInfo(objItem.Value);

                        //CASCADING LOGIC - IF THIS IS A PARENT LIST, THEN ALSO ADD ALL OF THE CHILD CONTROLS
                        if (objSourceField.Type == ControlType.DropDownList)
                        {
                            // Walks down the ChildControlID chain, adding each child, until it
                            // reaches a control that is not a parent list or a lookup returns
                            // null. A child that is also checked by itself is added again.
                            while (objSourceField != null && objSourceField.IsParentList)
                            {
                                strTargetFields += objSourceField.ChildControlID + ",";
                                objSourceField = objFormController.GetFormControlInfo(objSourceField.ChildControlID);
                            }
                        }
                    }
                }

                //Remove last comma
                strTargetFields = strTargetFields.Substring(0, strTargetFields.Length - 1);

                objFieldRule.FormFields = strTargetFields;

                //Do not let circular rules to be set
                //If the source field was targeted to show or hide a checkbox, then do not let them be the target
                foreach (GridViewRow objRow in gvFieldRules.Rows)
                {
                    // Cell 3 holds the names of the existing rule's targets, as rendered by
                    // RowDataBound, and cell 1 holds its source field's display text. The check is
                    // a substring match on the new rule's source field name.
                    if (objRow.Cells[3].Text.Contains(objFieldRule.SourceFieldName))
                    {
                        ListItem objFoundItem = lstSourceField.Items.FindByText(objRow.Cells[1].Text);
                        // Rejects the rule if the existing rule's source is among the new rule's
                        // targets. For example, if rule "A targets B" exists, then adding "B
                        // targets A" throws.
                        if (objFoundItem != null && Array.IndexOf(objFieldRule.FormFields.Split(','), objFoundItem.Value) >= 0)
                        {
                            throw new Exception(DotNetNuke.Services.Localization.Localization.GetString("CirularRuleViolaton.Text", LocalResourceFile));
                        }
                    }
                }

                objController.Add(objFieldRule);

                BindData();
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
            }
        }

        protected void gvFieldRules_DataBound(object sender, EventArgs e)
        {
            // AJAX is turned off for requests whose user agent lacks "MSIE" or whose platform
            // contains "Mac", but only when DotNetNuke AJAX is installed.
            if (!Request.UserAgent.Contains("MSIE") || Request.Browser.Platform.Contains("Mac"))
            {
                if (DotNetNuke.Framework.AJAX.IsInstalled())
                {
                    Utility.DisableAjax(this);
                }
            }
        }



        protected void gvFieldRules_RowCommand(object sender, GridViewCommandEventArgs e)
        {
            if (e.CommandName == "DeleteRule")
            {
                int fieldRuleID = DotNetNuke.Common.Utilities.Null.NullInteger;
                // The rule id arrives as the CommandArgument that RowDataBound stored on the row's
                // delete button.
                int.TryParse(e.CommandArgument.ToString(), out fieldRuleID);

                if (fieldRuleID != DotNetNuke.Common.Utilities.Null.NullInteger)
                {
                    FormFieldRulesController objController = new FormFieldRulesController();
                    objController.Delete(fieldRuleID);
                    // Rebinding refreshes the grid and the targetFields list after the rule is
                    // removed.
                    BindData();
                }
            }
        }

        /// <summary>
        /// Runs for every row type. Only rows whose template contains cmdDeleteRule get a button,
        /// and the name lookup applies only to data rows.
        /// </summary>
        protected void gvFieldRules_RowDataBound(object sender, GridViewRowEventArgs e)
        {
            //Get the Delete button for this row
            LinkButton objButton = (LinkButton)e.Row.FindControl("cmdDeleteRule");

            if (objButton != null)
            {
                objButton.Text = DotNetNuke.Services.Localization.Localization.GetString("Delete.CommandText", LocalResourceFile);

                //Add an "Are you sure?" alert in case the user accidentally clicks on the button
                objButton.Attributes.Add("onclick", "javascript:return " + "confirm('" + DotNetNuke.Services.Localization.Localization.GetString("DeleteItemMessage", LocalResourceFile) + "');");

                //get the itemid value of the current row of data
                FormFieldRulesInfo objRule = e.Row.DataItem as FormFieldRulesInfo;
                
                if (objRule != null)
                {
                    //store the itemid value in the btn's commandargument
                    objButton.CommandArgument = objRule.FieldRuleID.ToString();
                }
            }

            if (e.Row.RowType == DataControlRowType.DataRow)
            {
                // Replaces the stored comma-separated ids with their display names from
                // chkLstFields. Ids not found in targetFields or in the checkbox list are skipped.
                if (!string.IsNullOrEmpty(e.Row.Cells[3].Text))
                {
                    string[] arrFilteredFormFields = e.Row.Cells[3].Text.Split(',');

                    string strFieldNames = string.Empty;


                    //Loop through all fields to show actual names

                    for (int i = 0; i <= arrFilteredFormFields.Length - 1; i++)
                    {
                        if (targetFields.Contains(arrFilteredFormFields[i]))
                        {
                            ListItem objFoundItem = chkLstFields.Items.FindByValue(arrFilteredFormFields[i]);
                            if (objFoundItem != null)
                            {
                                strFieldNames += objFoundItem.Text;

                                // A "<br/>" is added after each kept name except one at the last
                                // array position. For example, "5,8" becomes "Name5<br/>Name8".
                                if (i < arrFilteredFormFields.Length - 1)
                                {
                                    strFieldNames += "<br/>";
                                }
                            }
                        }
                    }
                    e.Row.Cells[3].Text = strFieldNames;
                }
            }
        }

        protected void gvFieldRules_RowDeleting(object sender, GridViewDeleteEventArgs e)
        {
            // Handling this event stops GridView from throwing its unhandled-RowDeleting exception
            // when a Delete command fires on a grid bound through DataSource.
            e.Cancel = false;
        }

        private void BindData()
        {
            try
            {
                //SOURCE FIELD LIST

                FormController objController = new FormController(ModuleId);
                FormInfo objFormInfo = objController.FormInfo;

                lstSourceField.Items.Clear();
                // The source list and the target list are filled with different flag sets, so they
                // may offer different controls. The cascade and self-target checks in
                // cmdAddRule_Click match items across both lists by value.
                objController.BindDynamicControls(lstSourceField, ModuleId, true, true, true, true, true);
                // Puts the placeholder at index 0 with value "-1".
                // lstSourceField_SelectedIndexChanged treats index 0 as no selection.
                lstSourceField.Items.Insert(0, new ListItem(DotNetNuke.Services.Localization.Localization.GetString("Select.Text", Utility.GetSharedResourceFile()), "-1"));

                chkLstFields.Items.Clear();
                objController.BindDynamicControls(chkLstFields, ModuleId, true, false, false, false, true);

                //EXISTING RULE LIST
                FormFieldRulesController objRuleController = new FormFieldRulesController();
                // Must run before DataBind because gvFieldRules_RowDataBound reads targetFields
                // for each row.
                targetFields = objRuleController.GetTargetFields(objFormInfo.FormID);

                gvFieldRules.DataSource = objRuleController.GetByForm(objFormInfo.FormID);
                gvFieldRules.DataBind();

                //UTILITIES
                txtContains.Text = string.Empty;
            }
            catch (Exception ex)
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(_loaderCtl, ex.Message, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
            }
        }


        #endregion

        #region [ Properties ]

        public DotNetNuke.Entities.Modules.PortalModuleBase LoaderCtl
        {
            get
            {
                // Falls back to this control so that message calls that use the property always
                // have a target.
                if (_loaderCtl == null)
                {
                    _loaderCtl = this;
                }
                return _loaderCtl;
            }
            set
            {
                _loaderCtl = value;
            }
        }
        #endregion





    }
}
