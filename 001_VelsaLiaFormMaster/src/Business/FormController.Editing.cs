/*
 * Edits a form's layout and loads and saves the form record. Each page's layout is XML: a Form
 * root holding Controls/Control elements, each placed by its TableRow and TableCol attributes. The
 * XDocument passed in is usually the current page, and most methods change it in place.
 * AddControl, MoveControl and CopyControl also write serialized page XML back into FormPageInfo
 * objects, and the last two save those pages through FormPageController. GetFormInfo fills the
 * shared _formInfo and _pages fields for _moduleId and creates page 1 when the form has no pages.
 * The editing methods rely on those fields, through FormInfo and Pages, already being loaded.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Xml.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Profile;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.Localization;
using VelsaLia.FormMaster.Data;
using Telerik.Web.UI;
using VelsaLia.FormMaster.Business;
using System.Linq;
using System.Xml.XPath;

namespace VelsaLia.FormMaster.Business
{
    public partial class FormController
    {
        #region Public Methods
        /// <summary>
        /// Fills a list control from the rows returned by the control's query. If the named text or
        /// value column is missing from the result, the first cell of the first row is added as the
        /// only item. When FillListItemValue is empty, the text column is also used as the value
        /// column. For example, with text "Name" and no value column set, a row whose Name is "Ann"
        /// becomes the item Ann/Ann.
        /// </summary>
        public void FillControlFromQuery(ListControl control, FormControlInfo controlInfo)
        {
            // Cleared once a fallback single item has been added, so the row loop is skipped.
            bool process = true;
            DataTable dt = null;
            string text = null;
            string val = null;
            string fieldText = null;
            string fieldValue = null;
            // An empty query leaves the control untouched.
            if (controlInfo.FieldQuery != string.Empty)
            {
                fieldText = controlInfo.FillListItemText;
                fieldValue = fieldText;
                if (controlInfo.FillListItemValue != string.Empty)
                {
                    fieldValue = controlInfo.FillListItemValue;
                }
                string query = controlInfo.FieldQuery;
                // A child list in a cascade uses CascadingFieldQuery when one is set, and
                // otherwise falls back to FieldQuery.
                if (controlInfo.IsChildList)
                {
                    if(!string.IsNullOrEmpty(controlInfo.CascadingFieldQuery))
                    {
                        query = controlInfo.CascadingFieldQuery;
                    }
                }
                // A null table or a table with no rows adds nothing.
                dt = GetQueryData(controlInfo.ConnectionString, query);
                if (dt != null)
                {
                    if (dt.Rows.Count > 0)
                    {
                        // DataColumnCollection returns null for an unknown column name, and that
                        // is what this check relies on.
                        if (dt.Columns[fieldText] == null)
                        {
                            control.Items.Add(dt.Rows[0][0].ToString());
                            process = false;
                        }
                        if (dt.Columns[fieldValue] == null && process)
                        {
                            control.Items.Add(dt.Rows[0][0].ToString());
                            process = false;
                        }
                        if (process)
                        {
                            foreach (DataRow dr in dt.Rows)
                            {
                                // Rows where either the text cell or the value cell holds DBNull
                                // are skipped, and no item is added for them.
                                if (dr[fieldText].GetType().ToString() != "System.DBNull")
                                {
                                    if (dr[fieldValue].GetType().ToString() != "System.DBNull")
                                    {
                                        text = dr[fieldText].ToString();
                                        val = dr[fieldValue].ToString();
                                        if (controlInfo.EncryptField)
                                        {
                                            // Only the value is encrypted, and only when the value
                                            // is what gets saved; the displayed text stays plain.
                                            if (controlInfo.ListItemToSave == ListItemToSave.Value)
                                            {
                                                val = Utility.EncryptString(val);
                                            }
                                        }
                                        control.Items.Add(new ListItem(text, val));
                                    }//if
                                }//if
                            }//foreach
                        }//if(process)
                    }//if(dt.Rows.Count > 0)
                }//if(dt != null)
            }//if (controlInfo.FieldQuery != string.Empty)
        }//public void FillControlFromQuery(ListControl control, FormControlInfo controlInfo)

        /// <summary>
        /// Returns the portal's profile property definitions with extra Email, FirstName and
        /// LastName entries added. Each extra entry carries a localized display name, and its
        /// PropertyValue holds the key used to read it. The Email entry is always added. First and
        /// last name are added only when no property already exists whose name matches the
        /// localized label with its spaces removed. For example, "First" + " " + "Name" is looked
        /// up as "FirstName".
        /// </summary>
        public ProfilePropertyDefinitionCollection GetProfileProperties()
        {
            ProfilePropertyDefinitionCollection properties = DotNetNuke.Entities.Profile.ProfileController.GetPropertyDefinitionsByPortal(_formInfo.PortalID);
            //// Inserting these properties into the collection to give them the proper name
            string firstName = DotNetNuke.Services.Localization.Localization.GetString("MembershipFirst.Text", _sharedResourceFile) + " ";
            firstName += DotNetNuke.Services.Localization.Localization.GetString("MembershipName.Text", _sharedResourceFile);

            string lastName = DotNetNuke.Services.Localization.Localization.GetString("MembershipLast.Text", _sharedResourceFile) + " ";
            lastName += DotNetNuke.Services.Localization.Localization.GetString("MembershipName.Text", _sharedResourceFile);

            ProfilePropertyDefinition first = null;
            ProfilePropertyDefinition last = null;
            ProfilePropertyDefinition email = new ProfilePropertyDefinition();
            email.PropertyCategory = DotNetNuke.Services.Localization.Localization.GetString("MembershipContactInfo.Text", _sharedResourceFile);
            email.PropertyName = DotNetNuke.Services.Localization.Localization.GetString("MembershipEmail.Text", _sharedResourceFile);
            email.PropertyValue = "Email";
            // A fixed view order places Email among the sorted properties.
            email.ViewOrder = 24;
            properties.Add(email);
            if( properties.GetByName( firstName.Replace(" ", "") ) == null )
            {
                first = new ProfilePropertyDefinition();
                first.PropertyCategory = DotNetNuke.Services.Localization.Localization.GetString("MembershipName.Text", _sharedResourceFile);
                first.PropertyName = firstName;
                first.PropertyValue = "FirstName";
                properties.Add(first);
            }
            if (properties.GetByName(lastName.Replace(" ", "")) == null)
            {
                last = new ProfilePropertyDefinition();
                last.PropertyCategory = DotNetNuke.Services.Localization.Localization.GetString("MembershipName.Text", _sharedResourceFile);
                last.PropertyName = lastName;
                last.PropertyValue = "LastName";
                properties.Add(last);
            }
            // The collection is sorted only after the extra entries are added, so they land among
            // the real properties.
            properties.Sort();
            return properties;
        }

        /// <summary>
        /// Throws when any other control on any page already uses this field name. The xDoc
        /// argument is replaced by each page's parsed PageData, so the stored pages are searched,
        /// not unsaved edits in the document passed in. A control whose ID equals the edited
        /// control's ID counts as itself and is allowed.
        /// </summary>
        public void CheckDuplicateFieldName(XDocument xDoc, FormControlInfo oFormControlInfo)
        {
            // Checks the field names of all pages to see if a duplicated field name exists
            IEnumerable<XElement> elements = null;

            string controlID = string.Empty;
            string fieldName = string.Empty;

            foreach (FormPageInfo page in Pages)
            {
                xDoc = XDocument.Parse(page.PageData);
                elements = xDoc.Root.Elements("Controls").Elements("Control");
                foreach (XElement element in elements)
                {
                    if (element.AttributeExists("ID"))
                    {
                        controlID = element.Attributes("ID").First().Value;
                    }
                    if (element.AttributeExists("FieldName"))
                    {
                        fieldName = element.Attributes("FieldName").First().Value;
                    }
                    else if (element.AttributeExists("Label"))
                    {
                        // A control with no FieldName is compared by its Label, turned into a
                        // control ID the same way labels are turned elsewhere.
                        fieldName = Utility.GetValidControlID(element.Attributes("Label").First().Value);
                    }
                    if (!string.IsNullOrEmpty(controlID) && !string.IsNullOrEmpty(fieldName))
                    {
                        // The comparison ignores case, so "Email" and "email" count as a
                        // duplicate.
                        if (fieldName.ToLower() == oFormControlInfo.FieldName.ToLower())
                        {
                            if (controlID != oFormControlInfo.ID)
                            {
                                // The message names the clashing field and the short name of the
                                // page where the clash was found.
                                throw new Exception(string.Format(Localization.GetString("DuplicateFieldError", Utility.GetSharedResourceFile()), oFormControlInfo.FieldName, page.ShortName));
                            }
                        }
                    }
                }
            }//foreach 
        }//public void CheckDuplicateFieldName(XDocument xDoc, FormControlInfo oFormControlInfo)

        /// <summary>
        /// Replaces a control's XML with a full serialization of oFormControlInfo. The duplicate
        /// name check runs first, so a clash throws before the document is changed. Validator types
        /// are located as the validator element belonging to the control in the same cell. If
        /// nothing is found at that row and column, the document is left unchanged.
        /// </summary>
        public void UpdateControlValues(XDocument xDoc, FormControlInfo oFormControlInfo)
        {
            XElement element = null;

            // Check for duplicated field names
            CheckDuplicateFieldName(xDoc, oFormControlInfo);

            // Regular controls, except validators - need to call GetValidatorControlElement for validator controls
            switch (oFormControlInfo.Type)
            {
                case ControlType.RequiredFieldValidator:
                case ControlType.RegularExpressionValidator:
                case ControlType.CompareValidator:
                case ControlType.ChkListValidator:
                    // The validator element is looked up under the host control found at the same
                    // row and column, using the validator's own type.
                    element = GetValidatorControlElement(GetControlElement(xDoc, oFormControlInfo.TableRow, oFormControlInfo.TableCol), oFormControlInfo.Type);
                    break;
                default:
                    element = GetControlElement(xDoc, oFormControlInfo.TableRow, oFormControlInfo.TableCol);
                    break;
            }
            if( element != null)
            {
                string formControlInfo = Utility.XmlSerialize<FormControlInfo>(oFormControlInfo);
                XElement fci = XElement.Parse(formControlInfo);
                // The parent is captured before Remove, because a removed element no longer has a
                // parent. The new element is appended at the parent's end, so the control's
                // position among its siblings changes.
                XElement parent = element.Parent;
                element.Remove();
                parent.Add(fci);
            }
        }//public void UpdateControlValues(XDocument xDoc, FormControlInfo oFormControlInfo)

        /// <summary>
        /// Updates a control's attributes in place without reserializing it. For validator types,
        /// the element is found using the type argument, and then only its Type attribute is set to
        /// oFormControlInfo.Type. Other controls also get their Label, FieldName, TextMode (only if
        /// the attribute already exists) and Required values refreshed.
        /// </summary>
        public void UpdateTempControlValues(XDocument xDoc, FormControlInfo oFormControlInfo, ControlType type = ControlType.None)
        {
            XElement element = null;
            XAttribute att = null;
            XElement label = null;
            // Regular controls, except validators - need to call GetValidatorControlElement for validator controls but the control type needs to stay the same
            switch (oFormControlInfo.Type)
            {
                case ControlType.RequiredFieldValidator:
                case ControlType.RegularExpressionValidator:
                case ControlType.CompareValidator:
                case ControlType.ChkListValidator:
                    element = GetValidatorControlElement(GetControlElement(xDoc, oFormControlInfo.TableRow, oFormControlInfo.TableCol), type);
                    break;
                default:
                    element = GetControlElement(xDoc, oFormControlInfo.TableRow, oFormControlInfo.TableCol);
                    break;
            }
            if (element != null)
            {
                // Type is overwritten only when the attribute already exists; it is never added
                // here.
                att = element.Attribute("Type");
                if (att != null)
                {
                    att.Value = oFormControlInfo.Type.ToString();
                }
                switch (oFormControlInfo.Type)
                {
                    case ControlType.RequiredFieldValidator:
                    case ControlType.RegularExpressionValidator:
                    case ControlType.CompareValidator:
                    case ControlType.ChkListValidator:
                        // Do not update the rest of the attributes on validator controls
                        return;
                    // A ListBox gets the same updates as any other non-validator control.
                    case ControlType.ListBox:
                        break;
                }
                label = element.Element("Label");
                if (label == null)
                {
                    element.Add(new XElement("Label", new XCData(oFormControlInfo.Label)));
                }
                else
                {
                    // Setting Value to empty drops the old text and CDATA children, so the new
                    // CDATA becomes the label's only content.
                    label.Value = string.Empty;
                    label.Add(new XCData(oFormControlInfo.Label));
                }
                att = element.Attribute("FieldName");
                if (att == null)
                {
                    element.Add(new XAttribute("FieldName", oFormControlInfo.FieldName));
                }
                else
                {
                    att.Value = oFormControlInfo.FieldName;
                }
                att = element.Attribute("TextMode");
                if (att != null)
                {
                    att.Value = oFormControlInfo.TextMode.ToString();
                }
                // Required is stored as "1" when true and removed when false, instead of being set
                // to "0".
                att = element.Attribute("Required");
                if (oFormControlInfo.Required)
                {
                    if (att == null)
                    {
                        element.Add(new XAttribute("Required", "1"));
                    }
                    else
                    {
                        att.Value = "1";
                    }
                }
                else
                {
                    if (att != null)
                    {
                        att.Remove();
                    }
                }
            }
        }//public void UpdateTempControlValues(XDocument xDoc, FormControlInfo oFormControlInfo, ControlType type)

        /// <summary>
        /// Adds a blank control of the given type to an empty cell and returns its info. If the
        /// cell already holds a control, that control's info is returned and nothing is added. The
        /// new ID is "ctl_" followed by the 32 hex digits of a GUID with its dashes removed. Labels
        /// get TabIndex "0" and every other type gets "1".
        /// </summary>
        public FormControlInfo AddControl(XDocument xDoc, ControlType type, string row, string col)
        {
            FormControlInfo inf = null;
            string controlId = string.Empty;
            XElement controls = null;

            //Check to see if the control is already there
            inf = GetFormControlInfo(this.FormInfo, row, col, true);
            if (inf == null)
            {
                controls = xDoc.Elements("Form").Elements("Controls").First();
                if (controls != null)
                {
                    controlId = "ctl_" + Guid.NewGuid().ToString().Replace("-", "");
                    controls.Add(new XElement("Control",
                                        new XAttribute("ID", controlId),
                                        new XAttribute("Type", type.ToString()),
                                        new XAttribute("FieldName", ""),
                                        new XAttribute("TableRow", row),
                                        new XAttribute("TableCol", col),
                                        new XAttribute("Required", "0"),
                                        new XAttribute("CssClass", "NormalTextBox"),
                                        new XAttribute("ColSpan", "1"),
                                        new XAttribute("RowSpan", "1"),
                                        new XAttribute("TabIndex", type.ToString() == "Label" ? "0" : "1"),
                                        new XElement("Label", new XCData(""))
                                        )
                                    );//controls.Add
                    // The current page's PageData is refreshed from xDoc before the new control is
                    // read back by its ID. No page is saved to the database here.
                    this.FormInfo.CurrentPage.PageData = xDoc.ToString();
                    inf = GetFormControlInfo(controlId);
                }//if (controls != null)
            }//if (inf == null)
            return inf;
        }//public FormControlInfo AddControl(XDocument xDoc, ControlType type, string row, string col)

        /// <summary>
        /// Removes the control at the given cell from the document. Does nothing when the cell is
        /// empty.
        /// </summary>
        public void DeleteControl(XDocument xDoc, string row, string col)
        {
            XElement element = null;
            
            element = GetControlElement(xDoc, row, col);
            if (element != null)
            {
                element.Remove();
            }
        }

        /// <summary>
        /// Moves a control to an empty cell, which may be on another page, and rewrites position
        /// references in formulas on every page. A reference is "$", then the column letter, then
        /// the page, then the row. Column 2 becomes 'B' because 2 + 64 = 66, so page 1, row 3 gives
        /// "$B13". Nothing happens if there is no source control, if the target cell is occupied,
        /// or if the source lacks a Page, TableRow or TableCol attribute.
        /// </summary>
        public void MoveControl(XDocument xDoc, FormInfo oFormInfo, ControlLocation oMoveSource, ControlLocation oMoveTarget)
        {
            XElement sourceElement = null;
            XElement targetElement = null;
            XAttribute page = null;
            XAttribute row = null;
            XAttribute col = null;
            string oldAlias = string.Empty;
            string newAlias = string.Empty;
            int colInt = 0;
            // The source is looked up by row and column in the document passed in.
            sourceElement = GetControlElement(xDoc, oMoveSource.Row.ToString(), oMoveSource.Col.ToString());
            if (sourceElement != null)
            {
                // Create the "old" alias for pattern matching formulas in other pages
                if (int.TryParse(oMoveSource.Col.ToString(), out colInt))
                {
                    // Converting the column number to its letter in the alphabet
                    colInt += 64;
                }
                // Page + Alpha/Num Position - a $ designates a formula reference by position
                oldAlias = string.Format("${0}{1}{2}", (char)colInt, sourceElement.Attribute("Page").Value, oMoveSource.Row.ToString());
                int.TryParse(sourceElement.Attribute("Page").Value, out colInt);
                // Create the "new" alias for pattern matching formulas in other pages
                if (int.TryParse(oMoveTarget.Col.ToString(), out colInt))
                {
                    // Converting the column number to its letter in the alphabet
                    colInt += 64;
                }
                // Page + Alpha/Num Position
                newAlias = string.Format("${0}{1}{2}", (char)colInt, oMoveTarget.Page.ToString(), oMoveTarget.Row.ToString());
                // The target page's stored XML is parsed separately, so occupancy is checked
                // against that page's saved layout.
                FormPageInfo page1 = Pages.Where(p => p.PageNum == oMoveTarget.Page).FirstOrDefault();
                XDocument xDoc1 = XDocument.Parse(page1.PageData);
                targetElement = GetControlElement(xDoc1, oMoveTarget.Row.ToString(), oMoveTarget.Col.ToString());
                if (targetElement == null)
                {
                    page = sourceElement.Attribute("Page");
                    if (page != null)
                    {
                        row = sourceElement.Attribute("TableRow");
                        if (row != null)
                        {
                            col = sourceElement.Attribute("TableCol");
                            if (col != null)
                            {
                                // Spans are reset to 1 so the moved control covers only its new
                                // cell and cannot overlap neighbours there.
                                XAttribute ColSpan = sourceElement.Attribute("ColSpan");
                                if (ColSpan == null)
                                {
                                    sourceElement.Add(new XAttribute("ColSpan", "1"));
                                }
                                else
                                {
                                    ColSpan.Value = "1";
                                }
                                XAttribute RowSpan = sourceElement.Attribute("RowSpan");
                                if (RowSpan == null)
                                {
                                    sourceElement.Add(new XAttribute("RowSpan", "1"));
                                }
                                else
                                {
                                    RowSpan.Value = "1";
                                }
                                page.Value = oMoveTarget.Page.ToString();
                                row.Value = oMoveTarget.Row.ToString();
                                col.Value = oMoveTarget.Col.ToString();

                                // Moving Validators with the controls
                                SetValidatorControlsPosition(sourceElement, oMoveTarget);

                                // For a move to another page, the element is taken out of the
                                // current document and appended to the target page's XML, which is
                                // then stored as that page's PageData.
                                if (oMoveSource.Page != oMoveTarget.Page)
                                {
                                    sourceElement.Remove();
                                    xDoc1.Element("Form").Element("Controls").Add(sourceElement);
                                    page1.PageData = xDoc1.ToString();
                                }
                                FormPageController oPageController = new FormPageController();
                                oPageController.UpdateFormPage(page1);

                                // Now check page data for any formulas that might contain the moved control reference
                                foreach (FormPageInfo page2 in Pages)
                                {
                                    XDocument xDoc2 = XDocument.Parse(page2.PageData);
                                    foreach (XElement control in xDoc2.Root.XPathSelectElements("//Controls/Control"))
                                    {
                                        XElement formula = control.Element("Formula");
                                        if (formula != null && formula.Value.Contains(oldAlias))
                                        {
                                            // formula contained an old reference to a moved control - need to update with the new position
                                            formula.Value = formula.Value.Replace(oldAlias, newAlias);
                                            // Now find the correct control displayed on the page and and change it as well
                                            if (page2.PageNum == oFormInfo.CurrentPage.PageNum)
                                            {
                                                XElement current =
                                                    xDoc.Root.Element("Controls").Elements("Control").Where(
                                                                e => (e.Attribute("Page").Value == control.Attribute("Page").Value &&
                                                                        e.Attribute("TableRow").Value == control.Attribute("TableRow").Value &&
                                                                        e.Attribute("TableCol").Value == control.Attribute("TableCol").Value &&
                                                                        e.Attribute("FieldName").Value == control.Attribute("FieldName").Value
                                                                    )
                                                            ).FirstOrDefault();
                                                if (current != null)
                                                {
                                                    current.Element("Formula").Value = formula.Value;
                                                }
                                            }
                                        }
                                    }
                                    page2.PageData = xDoc2.ToString();
                                    oPageController.UpdateFormPage(page2);
                                }
                            }//if (col != null)
                        }//if (row != null)
                    }//if (page != null)
                }//if (targetElement == null)
            }//if (sourceElement != null)
        }//public void MoveControl(XDocument xDoc, FormInfo oFormInfo, ControlLocation oMoveSource, ControlLocation oMoveTarget)

        /// <summary>
        /// Copies a control, together with its validators, into a target cell and saves the target
        /// page. The copy gets a new "ctl_" GUID ID, spans of 1, and its field name with the
        /// current tick count appended, such as "Email" followed by digits, to keep names apart.
        /// Cascading-list links, the prompt text and the not-found text are cleared, so the copy
        /// stands alone. Nothing happens when the source cell is empty.
        /// </summary>
        public void CopyControl(XDocument xDoc, FormInfo oFormInfo, ControlLocation oCopySource, ControlLocation oCopyTarget)
        {
            FormControlInfo ctlInfo = null;
            FormPageInfo page = null;
            XDocument xDoc1 = null;
            string xml = string.Empty;
            XElement element = null;
            // The last argument asks for the control's validators as well, which are then rebuilt
            // for the copy.
            ctlInfo = GetFormControlInfo(oFormInfo, oCopySource.Row.ToString(), oCopySource.Col.ToString(), true);
            if (ctlInfo != null)
            {
                page = Pages.Where(p => p.PageNum == oCopyTarget.Page).FirstOrDefault();
                xDoc1 = XDocument.Parse(page.PageData);

                // Start Changing the control info for the copy
                ctlInfo.Page = oCopyTarget.Page;
                ctlInfo.TableRow = oCopyTarget.Row.ToString();
                ctlInfo.TableCol = oCopyTarget.Col.ToString();
                ctlInfo.ColSpan = "1";
                ctlInfo.RowSpan = "1";
                ctlInfo.ID = "ctl_" + Guid.NewGuid().ToString().Replace("-", "");
                ctlInfo.FieldName = ctlInfo.FieldName + DateTime.Now.Ticks;
                ctlInfo.CascadingList = false;
                ctlInfo.IsParentList = false;
                ctlInfo.IsChildList = false;
                ctlInfo.ParentControlID = string.Empty;
                ctlInfo.ChildControlID = string.Empty;
                ctlInfo.ChildControlName = string.Empty;
                ctlInfo.PromptText = string.Empty;
                ctlInfo.NotFoundText = string.Empty;
                // Each validator is pointed at the copy's new ID and cell. It also gets a fresh ID
                // whose prefix matches its type; other validator types keep their old ID.
                foreach (FormControlInfo vld in ctlInfo.Validators)
                {
                    vld.ControlToValidate = ctlInfo.ID;
                    vld.Page = oCopyTarget.Page;
                    vld.TableRow = ctlInfo.TableRow;
                    vld.TableCol = ctlInfo.TableCol;
                    switch (vld.Type)
                    {
                        case ControlType.RequiredFieldValidator:
                            vld.ID = "rfv_" + Guid.NewGuid().ToString().Replace("-", "");
                            break;
                        case ControlType.RegularExpressionValidator:
                            vld.ID = "rev_" + Guid.NewGuid().ToString().Replace("-", "");
                            break;
                        case ControlType.CompareValidator:
                            vld.ID = "cv_" + Guid.NewGuid().ToString().Replace("-", "");
                            break;
                        case ControlType.ChkListValidator:
                            vld.ID = "clv_" + Guid.NewGuid().ToString().Replace("-", "");
                            break;
                    }
                }//foreach
                xml = Utility.XmlSerialize<FormControlInfo>(ctlInfo);
                element = null;
                element = XElement.Parse(xml);
                // When the target is the page currently being edited, the copy is added to xDoc,
                // so the displayed document and the saved PageData agree. Otherwise it is added to
                // the target page's own parsed XML.
                if (oFormInfo.CurrentPage.PageNum == page.PageNum)
                {
                    xDoc.Element("Form").Element("Controls").Add(element);
                    page.PageData = xDoc.ToString();
                }
                else
                {
                    xDoc1.Element("Form").Element("Controls").Add(element);
                    page.PageData = xDoc1.ToString();
                }
                FormPageController oPageController = new FormPageController();
                oPageController.UpdateFormPage(page);
            }

        }//public void CopyControl(XDocument xDoc, FormInfo oFormInfo, ControlLocation oCopySource, ControlLocation oCopyTarget)

        /// <summary>
        /// Sets or adds the ColSpan attribute of the control at the given cell. The string is
        /// stored as given, without checking. Does nothing when the cell is empty.
        /// </summary>
        public void UpdateColSpan(XDocument xDoc, string row, string col, string colSpan)
        {
            XElement element = null;
            XAttribute att = null;
            element = GetControlElement(xDoc, row, col);
            if (element != null)
            {
                att = element.Attribute("ColSpan");
                if (att == null)
                {
                    element.Add(new XAttribute("ColSpan", colSpan));
                }
                else
                {
                    att.Value = colSpan;
                }
            }
        }//public void UpdateColSpan(XDocument xDoc, string row, string col, string colSpan)

        /// <summary>
        /// Sets or adds RowSpan the same way UpdateColSpan sets ColSpan, as an unchecked string.
        /// </summary>
        public void UpdateRowSpan(XDocument xDoc, string row, string col, string rowSpan)
        {
            XElement element = null;
            XAttribute att = null;
            element = GetControlElement(xDoc, row, col);
            if (element != null)
            {
                att = element.Attribute("RowSpan");
                if (att == null)
                {
                    element.Add(new XAttribute("RowSpan", rowSpan));
                }
                else
                {
                    att.Value = rowSpan;
                }
            }
        }//public void UpdateRowSpan(XDocument xDoc, string row, string col, string rowSpan)

        /// <summary>
        /// Sets or adds TabIndex as the given string. Does nothing when no control sits at the
        /// cell.
        /// </summary>
        public void UpdateTabIndex(XDocument xDoc, string row, string col, string tabIndex)
        {
            XElement element = null;
            XAttribute att = null;
            element = GetControlElement(xDoc, row, col);
            if (element != null)
            {
                att = element.Attribute("TabIndex");
                if (att == null)
                {
                    element.Add(new XAttribute("TabIndex", tabIndex));
                }
                else
                {
                    att.Value = tabIndex;
                }
            }
        }//public void UpdateTabIndex(XDocument xDoc, string row, string col, string tabIndex)

        /// <summary>
        /// Parses the page's stored XML and builds its control list from it.
        /// </summary>
        public List<FormControlInfo> GetFormControlArray(FormPageInfo page)
        {
            return GetFormControlArray(XDocument.Parse(page.PageData));
        }

        /// <summary>
        /// Builds one FormControlInfo for each Control directly under Form/Controls, in document
        /// order. Elements that GetFormControlInfo cannot turn into info are left out.
        /// </summary>
        public List<FormControlInfo> GetFormControlArray(XDocument xDoc)
        {
            List<FormControlInfo> arr = new List<FormControlInfo>();
            FormControlInfo formControl = null;

            IEnumerable<XElement> elements = xDoc.Elements("Form").Elements("Controls").Elements("Control");
            foreach (XElement element in elements)
            {
                formControl = GetFormControlInfo(element);
                if (formControl != null)
                {
                    arr.Add(formControl);
                }
            }
            return arr;
        }

        /// <summary>
        /// Returns the FieldName attribute of the control with the given ID, falls back to a Label
        /// attribute, and returns "" when neither exists or no control has that ID. A Label child
        /// element is not read here.
        /// </summary>
        public string GetControlNameById(XDocument xDoc, string controlId)
        {
            string val = "";

            XElement element = null;
            XAttribute att = null;
            element = GetControlElement(xDoc, controlId);
            if (element != null)
            {
                att = element.Attribute("FieldName");
                if (att == null)
                {
                    att = element.Attribute("Label");
                }
                if (att != null)
                {
                    val = att.Value;
                }
            }//if (element != null)
            return val;
        }


        /// <summary>
        /// Clears a form back to one row and one column with no external table, and deletes its
        /// field rules and mappings. Control elements are removed from xDoc only; no page's
        /// PageData is written here, so the caller must save the emptied document.
        /// </summary>
        public void ResetForm(XDocument xDoc)
        {
            this.FormInfo.TableColumns = 1;
            this.FormInfo.TableRows = 1;
            this.FormInfo.ExtIdentityColumn = string.Empty;
            this.FormInfo.ExtTableConnStr = string.Empty;
            this.FormInfo.ExtTableName = string.Empty;
            this.FormInfo.UseExtTable = false;
            // Update also replaces _formInfo with this.FormInfo, so the FormID used by the deletes
            // below comes from that object.
            Update(this.FormInfo);
            
            xDoc.Descendants("Form").Elements("Controls").Elements("Control").Remove();
            
            Update(this.FormInfo);
            FormFieldRulesController frfc = new FormFieldRulesController();
            frfc.DeleteFormFieldRulesByForm(_formInfo.FormID);

            FormMappingController fmc = new FormMappingController();
            fmc.Delete(_formInfo.FormID);
        }
        #endregion
        #region Database Methods

        /// <summary>
        /// Loads the form for _moduleId into _formInfo and leaves the fields unchanged in meaning
        /// when no form exists. It decrypts the two connection strings, which Add and Update
        /// encrypt before saving, and loads the form's pages. When there are no pages, page 1 is
        /// created from the form-level settings. It sets CurrentPage to page 1 when no current page
        /// is set.
        /// </summary>
        private void GetFormInfo()
        {
            _formInfo = CBO.FillObject<FormInfo>(DataProvider.Instance().GetForm(_moduleId));
            if (_formInfo != null)
            {
                _formSettings = Utility.GetFormSettings(_moduleId, 60d);
                _formInfo.ConnectionString = Utility.DecryptString(_formInfo.ConnectionString);
                _formInfo.ExtTableConnStr = Utility.DecryptString(_formInfo.ExtTableConnStr);
                FormPageController oFormPageController = new FormPageController();
                _pages = oFormPageController.ListFormPagesByFormID( _formInfo.FormID );
                if (Pages.Count == 0)
                {
                    FormPageInfo oPageInfo = new FormPageInfo();
                    oPageInfo.FormID = _formInfo.FormID;
                    oPageInfo.PageNum = 1;
                    oPageInfo.TableColumns = _formInfo.TableColumns;
                    oPageInfo.TableRows = _formInfo.TableRows;
                    oPageInfo.LabelPosition = _formInfo.LabelPosition;
                    oPageInfo.ShortName = string.Format(Localization.GetString("FormPage", Utility.GetSharedResourceFile()), 1);
                    if (String.IsNullOrEmpty(_formInfo.FormDefinition))
                    {   // Add default form control XML since new form is created  ///
                        // A new form starts with an empty heading and no controls.
                        oPageInfo.PageData = "<Form><Heading></Heading><Controls/></Form>";
                    }
                    else
                    {   // Convert Modules created with version 4  that used older Label tag to new Label tag with CData to be compatible with 5
                        // Caused issues when the data was saved from v5  and label was updated to the new format but the page data still was the old format.
                        oPageInfo.PageData = Utility.FixLegacyLabels(_formInfo.FormDefinition);
                    }
                    oPageInfo.ExtIdentityColumn = _formInfo.ExtIdentityColumn;
                    oPageInfo.ExtTableConnStr = _formInfo.ExtTableConnStr;
                    oPageInfo.ExtTableName = _formInfo.ExtTableName;
                    // The page is credited to the signed-in user, or to the portal administrator
                    // for anonymous requests. This needs a current HTTP context.
                    if (HttpContext.Current.User.Identity.IsAuthenticated)
                    {
                        oPageInfo.CreatedByID = UserController.GetCurrentUserInfo().UserID;
                        oPageInfo.LastModifiedByID = oPageInfo.CreatedByID;
                    }
                    else
                    {
                        oPageInfo.CreatedByID = PortalController.GetCurrentPortalSettings().AdministratorId;
                        oPageInfo.LastModifiedByID = oPageInfo.CreatedByID;
                    }
                    oPageInfo.CreatedDate = DateTime.Now;
                    oPageInfo.LastModifiedDate = DateTime.Now;
                    // The page ID returned by the insert is kept on the object, so later updates
                    // reach the new row.
                    oPageInfo.FormPageID = oFormPageController.AddFormPage(oPageInfo);
                    _formInfo.CurrentPage = oPageInfo;
                    Pages.Add(oPageInfo);
                }
                if (_formInfo.CurrentPage == null)
                {
                    // Find returns null when no page has PageNum 1, and CurrentPage then stays
                    // null.
                    _formInfo.CurrentPage = Pages.Find(delegate(FormPageInfo p) { return p.PageNum == 1; });
                }
            }
        }

        /// <summary>
        /// Returns every form the data provider lists, mapped to FormInfo objects.
        /// </summary>
        public List<FormInfo> List()
        {
            return CBO.FillCollection<FormInfo>(DataProvider.Instance().ListForm());
        }

        /// <summary>
        /// Inserts a form with its connection strings encrypted and returns the ID the provider
        /// gives back. Afterwards the shared state is reloaded through GetFormInfo, which reads by
        /// _moduleId and creates page 1 for a new form.
        /// </summary>
        public int Add(FormInfo objForm)
        {
            int formID = -1;
            formID = DataProvider.Instance().AddForm(
                objForm.PortalID,
                objForm.ModuleID,
                objForm.FormName,
                objForm.EmailFromAction,
                objForm.FromAddress,
                objForm.EmailSendFromControl,
                objForm.BccAddress,
                objForm.EmailSendAction,
                objForm.EmailSendTo,
                objForm.EmailSendToControl,
                objForm.SaveData,
                objForm.TableColumns,
                objForm.TableRows,
                objForm.TableClass,
                objForm.LabelPosition,
                objForm.ShowCcMe,
                objForm.EmailCcMeControl,
                Utility.EncryptString(objForm.ConnectionString),
                objForm.FormQuery,
                objForm.UseCaptcha,
                objForm.CaptchaCharacters,
                objForm.UseExtTable,
                objForm.ExtIdentityColumn,
                Utility.EncryptString(objForm.ExtTableConnStr),
                objForm.ExtTableName,
                objForm.ReplyToAction,
                objForm.ReplyTo,
                objForm.ReplyToControl,
                objForm.FormDefinition,
                objForm.CreatedByID,
                objForm.ExtTableForEachPage
                );
            GetFormInfo();
            return formID;
        }

        /// <summary>
        /// Saves a form keyed by its ModuleID, encrypting both connection strings. _formInfo is
        /// replaced with the object passed in before the write. PortalID and CreatedByID are not
        /// sent, so they cannot be changed here.
        /// </summary>
        public void Update(FormInfo objForm)
        {
            _formInfo = objForm;
            DataProvider.Instance().UpdateForm(
                objForm.ModuleID,
                objForm.FormName,
                objForm.EmailFromAction,
                objForm.FromAddress,
                objForm.EmailSendFromControl,
                objForm.BccAddress,
                objForm.EmailSendAction,
                objForm.EmailSendTo,
                objForm.EmailSendToControl,
                objForm.SaveData,
                objForm.TableColumns,
                objForm.TableRows,
                objForm.TableClass,
                objForm.LabelPosition,
                objForm.ShowCcMe,
                objForm.EmailCcMeControl,
                Utility.EncryptString(objForm.ConnectionString),
                objForm.FormQuery,
                objForm.UseCaptcha,
                objForm.CaptchaCharacters,
                objForm.UseExtTable,
                objForm.ExtIdentityColumn,
                Utility.EncryptString(objForm.ExtTableConnStr),
                objForm.ExtTableName,
                objForm.ReplyToAction,
                objForm.ReplyTo,
                objForm.ReplyToControl,
                objForm.FormDefinition,
                objForm.LastModifiedByID,
                objForm.ExtTableForEachPage
                );
        }

        /// <summary>
        /// Deletes the form row with this ID through the data provider.
        /// </summary>
        public void Delete(int formID)
        {
            DataProvider.Instance().DeleteForm(formID);
        }

        /// <summary>
        /// Writes the definition to the database first, then mirrors it into _formInfo, which must
        /// already be loaded.
        /// </summary>
        public void UpdateFormDefinition(int moduleId, string formDefinition, int lastModifiedById)
        {
            DataProvider.Instance().UpdateFormDefinition(moduleId, formDefinition, lastModifiedById);
            _formInfo.FormDefinition = formDefinition;
        }

        /// <summary>
        /// Asks the data provider whether this user has submitted this module's form.
        /// </summary>
        public bool HasUserPosted(int moduleId, int userId)
        {
            return DataProvider.Instance().HasUserPosted(moduleId, userId);
        }


        #endregion
    }
}
