/*
 * Keeps a form's XML page data in step with its FormControlInfo objects, working on an XDocument
 * whose root holds Controls/Control elements: each control is found by its TableRow/TableCol (or
 * ID) attributes, and its ListItems and Validators child elements are added, changed or removed in
 * place. Most methods take the caller's XDocument and change only that tree, and the caller must
 * save it afterwards. The exceptions are DoLegacySerializationFixup, which rewrites and saves
 * every page of this controller, and the bind methods, which load the module's pages through a
 * fresh FormController and fill a ListControl. Other helpers filter the field rules by target,
 * build a table-name list, and walk cascading dropdown chains.
 */
using System;
using System.Xml.Linq;
using System.Web;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI.WebControls;
using System.Reflection;
using System.Web.UI;
using DotNetNuke;
using DotNetNuke.Services.Search;

namespace VelsaLia.FormMaster.Business
{
    public partial class FormController
    {
        #region Public Methods
        #region Controls
        #region Form Controls
            #region ListItems
            ///<summary>Adds a ListItem to the Form Control object</summary>  
            public FMListItem AddListItem(XDocument xDoc, FormControlInfo objFormControlInfo, string Category, string Text, string Value, bool selected)
            {
                // Stays null when no control sits at the row/col of objFormControlInfo, so callers
                // must handle a null return; in that case neither the document nor the info object
                // is touched.
                FMListItem objListItem = null;
                XElement xControl = null;
                XElement xListItems = null;
                XElement xlistItem = null;

                //get our control
                xControl = this.GetControlElement(xDoc, objFormControlInfo.TableRow, objFormControlInfo.TableCol);

                // Row and col are matched as strings against the TableRow/TableCol attributes, so
                // the info object's values must be written the same way they appear in the XML.
                if (xControl != null)
                {
                    //get the ListItems element
                    xListItems = xControl.Elements("ListItems").FirstOrDefault();
                    //check to see if it exists...we can have multiple ListItems elements
                    if (xListItems == null)
                    {
                        //need to create it
                        xListItems = new XElement("ListItems");
                        // Only the first ListItems element is reused, so new items always go under
                        // it even when the control holds several ListItems elements.
                        xControl.Add(xListItems);
                    }
                    //we now have our parent ListItems element
                    //create our new ListItem element
                    xlistItem = new XElement("ListItem");
                    // Text, Value and Category are stored as given; null would make the XAttribute
                    // constructor throw, so callers must pass strings.
                    xlistItem.Add(new XAttribute("Text", Text));
                    xlistItem.Add(new XAttribute("Value", Value));
                    // Booleans are written in lower case ("true"/"false") so they match the form
                    // DoLegacySerializationFixup normalizes to.
                    xlistItem.Add(new XAttribute("Selected", selected.ToString().ToLower()));
                    xlistItem.Add(new XAttribute("Category", Category));
                    //add to the ListItems element
                    xListItems.Add(xlistItem);
                    // The same values are mirrored into an FMListItem and appended to the info
                    // object, so the XML and the in-memory list grow together and stay in the same
                    // order.
                    objListItem = new FMListItem(Text, Value);
                    objListItem.Category = Category;
                    objListItem.Selected = selected;
                    objFormControlInfo.ListItems.Add(objListItem);
                }
                // Returns the new FMListItem, or null when the control was not found.
                return objListItem;
            }          
            ///<summary>Updates a ListItem in the Form Control object</summary>  
            public void UpdateListItem(XDocument xDoc, FormControlInfo objFormControlInfo, string Category, string Text, string Value, bool selected, int AtIndex)
            {
                // AtIndex counts ListItem elements across every ListItems element of the control
                // in document order, so index 0 is the first item of the first group.
                XElement xControl = null;
                IEnumerable<XElement> xItems = null;
                XElement xItem = null;
                XAttribute xAttribute = null;

                //get our control
                xControl = this.GetControlElement(xDoc, objFormControlInfo.TableRow, objFormControlInfo.TableCol);

                // Without a matching control the call does nothing; objFormControlInfo.ListItems
                // is never changed here, only the XML.
                if (xControl != null)
                {
                    //get the Items
                    xItems = xControl.Elements("ListItems").Elements("ListItem");
                    //get the requested item
                    if (xItems.ElementAt(AtIndex) != null)
                    {
                        //get our item
                        xItem = xItems.ElementAt(AtIndex);
                        //get the Text
                        xAttribute = xItem.Attribute("Text"); //get the attribute
                        //make sure we have a value in the selected text
                        if (xAttribute != null) { xAttribute.Value = Text; } //set the value
                        //get the Value
                        xAttribute = xItem.Attribute("Value"); //get the attribute
                        //make sure we have a value in the selected text
                        if (xAttribute != null) { xAttribute.Value = Value; } //set the value
                        //get the Selected
                        xAttribute = xItem.Attribute("Selected"); //get the attribute
                        //make sure we have a value in the selected text
                        if(xAttribute != null)
                        {
                            // An existing Selected attribute is overwritten with the lower-case
                            // boolean.
                            xAttribute.Value = selected.ToString().ToLower(); 
                        }
                        else
                        {
                            // Older items may lack Selected, so it is added rather than skipped;
                            // Text and Value, by contrast, are only updated when they already
                            // exist.
                            xItem.Add(new XAttribute("Selected", selected.ToString().ToLower()));
                        }
                        //get the Category
                        xAttribute = xItem.Attribute("Category"); //get the attribute
                        //make sure we have a value in the selected text
                        if(xAttribute != null)
                        {
                            // An existing Category attribute is replaced with the new category.
                            xAttribute.Value = Category;
                        }else
                        {
                            // Category is created when missing, like Selected, so every updated
                            // item ends up carrying both attributes.
                            xItem.Add(new XAttribute("Category", Category));
                        }
                    }
                }
            }
            ///<summary>Deletes a ListItem in the Form Control object</summary>  
            public void DeleteListItem(XDocument xDoc, FormControlInfo objFormControlInfo, int AtIndex)
            {
                // Removes one item from the XML only; the caller must drop the matching entry from
                // objFormControlInfo.ListItems itself to keep the two aligned.
                XElement xControl = null;
                IEnumerable<XElement> xItems = null;

                //get our control
                xControl = this.GetControlElement(xDoc, objFormControlInfo.TableRow, objFormControlInfo.TableCol);

                // AtIndex uses the same flattened numbering as UpdateListItem, across every
                // ListItems element of the control.
                if (xControl != null)
                {
                    //get the Items
                    xItems = xControl.Elements("ListItems").Elements("ListItem");
                    //get the requested item
                    if (xItems.ElementAt(AtIndex) != null) { xItems.ElementAt(AtIndex).Remove(); }
                }
            }            
            ///<summary>Removes all ListItem in the Form Control object</summary>  
            public void DeleteAllListItems(XDocument xDoc, FormControlInfo objFormControlInfo)
            {
                // Clears items from the XML only; objFormControlInfo.ListItems is left as it is.
                XElement xControl = null;
                XElement xListItems = null;

                //get our control
                xControl = this.GetControlElement(xDoc, objFormControlInfo.TableRow, objFormControlInfo.TableCol);

                // Element returns just the first ListItems element, so items under any later
                // ListItems elements survive.
                if (xControl != null)
                {
                    //get the Items element
                    xListItems = xControl.Element("ListItems");
                    //get the requested item
                    if (xListItems != null) { xListItems.RemoveAll(); }
                }
            }
            #endregion
            #region Field Rules
            /// <summary>
            /// Collects every rule in _fieldRules whose source field's FormFields contains
            /// targetId; the result is empty, never null, when none match.
            /// </summary>
            public List<FieldRulesScriptInfo> GetAllFieldRuleScriptInfoByTarget(string targetId)
            {
                List<FieldRulesScriptInfo> newList = new List<FieldRulesScriptInfo>();

                foreach (FieldRulesScriptInfo rule in _fieldRules)
                {
                    // A rule is kept once even if targetId appears in its FormFields more than
                    // once, since each rule is tested a single time.
                    if (rule.SourceField.FormFields.Contains(targetId)) { newList.Add(rule); }
                }

                return newList;
            }
            /// <summary>
            /// Returns the source field of the first matching rule in _fieldRules order, or null
            /// when no rule names targetId.
            /// </summary>
            public FormFieldRulesInfo GetSourceFieldByTarget(string targetId)
            {
                foreach (FieldRulesScriptInfo rule in _fieldRules)
                {
                    if (rule.SourceField.FormFields.Contains(targetId)) { return rule.SourceField; }
                }
                return null;
            }
            #endregion
            #region Dynamic Controls
            ///<summary>Binds a DropDownList RadComboBox to all controls collection</summary>
            public void BindDynamicControls(ListControl oListControl, int moduleId, bool excludeHidden = false, bool excludeCommand = true, bool excludeLabels = true, bool excludeUploads = true, bool excludeChildDropdowns = true)
            {
                // Fills oListControl with the controls of every page of the module, shown by
                // FieldName with the control ID as the value.
                XDocument xDoc = null;
                List<ListItem> ctrlList = new List<ListItem>();
                // A new controller is built for moduleId to get its pages, while parsing still
                // goes through this instance's GetFormControlArray.
                FormController objFormController = new FormController(moduleId);
                List<FormControlInfo> arrControls = null;

                // The list is cleared first, so when the module has no pages the control is left
                // empty and DataBind is never called.
                oListControl.Items.Clear();
                //loop all pages...
                if (objFormController.Pages.Count > 0)
                {
                    foreach (FormPageInfo pInfo in objFormController.Pages)
                    {
                        // Pages with no stored XML are skipped rather than parsed, since
                        // XDocument.Parse would throw on an empty string.
                        if (!string.IsNullOrEmpty(pInfo.PageData)) //make sure we have some page data
                        {
                            //parse to xml
                            xDoc = XDocument.Parse(pInfo.PageData);
                            //populate the Controls comboBox
                            arrControls = this.GetFormControlArray(xDoc);
                            foreach (FormControlInfo control in arrControls)
                            {
                                // The type decides inclusion: the hidden, submit, label and upload
                                // cases each obey their own exclude flag, and every other type is
                                // always listed.
                                switch (control.Type)
                                {
                                    // Hidden fields are listed by default, because excludeHidden
                                    // defaults to false.
                                    case ControlType.HiddenField:
                                        if (!excludeHidden){ ctrlList.Add(new ListItem(control.FieldName, control.ID)); }
                                        break;
                                    // Submit buttons are left out unless excludeCommand is passed
                                    // as false.
                                    case ControlType.SubmitButton:
                                        if (!excludeCommand) { ctrlList.Add(new ListItem(control.FieldName, control.ID)); }
                                        break;
                                    // Labels are left out unless excludeLabels is passed as false.
                                    case ControlType.Label:
                                        if (!excludeLabels) { ctrlList.Add(new ListItem(control.FieldName, control.ID)); }
                                        break;
                                    // File uploads are left out unless excludeUploads is passed as
                                    // false.
                                    case ControlType.FileUpload:
                                        if (!excludeUploads) { ctrlList.Add(new ListItem(control.FieldName, control.ID)); }
                                        break;
                                    // A dropdown that is not a child list is always added; a child
                                    // list is added only when excludeChildDropdowns is false.
                                    case ControlType.DropDownList:
                                        if (control.IsChildList && !excludeChildDropdowns)
                                        {
                                            ctrlList.Add(new ListItem(control.FieldName, control.ID));
                                        }
                                        else if (!control.IsChildList)
                                        {
                                            ctrlList.Add(new ListItem(control.FieldName, control.ID));
                                        }
                                        break;
                                    // Every other control type is listed with no filter.
                                    default:
                                        ctrlList.Add(new ListItem(control.FieldName, control.ID));
                                        break;
                                }
                            }
                        }
                    }
                    // Sorting happens after all pages are read, so the list is ordered by display
                    // text across the whole module rather than page by page; string.CompareTo
                    // compares by the current culture.
                    ctrlList.Sort((p1, p2) => p1.Text.CompareTo(p2.Text));
                    // The items are ListItem objects, so binding reads their Text and Value
                    // properties by these names.
                    oListControl.DataTextField = "Text";
                    oListControl.DataValueField = "Value";
                    oListControl.DataSource = ctrlList;
                    oListControl.DataBind();
                }
            }
            ///<summary>Binds all controls on the Selected Page to a list control</summary>
            public void BindPageDynamicControls(ListControl oListControl, int moduleId, int pageNum, bool excludeHidden = false, bool excludeCommand = true, bool excludeLabels = true, bool excludeUploads = true)
            {
                // Same binding as BindDynamicControls, limited to the page whose PageNum equals
                // pageNum.
                XDocument xDoc = null;
                List<ListItem> ctrlList = new List<ListItem>();
                FormController objFormController = new FormController(moduleId);
                List<FormControlInfo> arrControls = null;
                FormPageInfo pInfo = null;

                // The items are cleared first, so a module with no pages leaves the control empty
                // and unbound.
                oListControl.Items.Clear();
                // When the module has pages but none matches pageNum, the control is still bound,
                // to an empty list.
                if (objFormController.Pages.Count > 0)
                {
                    //find our page
                    pInfo = (from p in objFormController.Pages
                             where p.PageNum == pageNum
                             select p).FirstOrDefault();
                    // FirstOrDefault takes the first page with that number; any later page with
                    // the same number is ignored.
                    if (pInfo != null)
                    {
                        if (!string.IsNullOrEmpty(pInfo.PageData)) //make sure we have some page data
                        {
                            //parse to xml
                            xDoc = XDocument.Parse(pInfo.PageData);
                            //populate the Controls comboBox
                            arrControls = this.GetFormControlArray(xDoc);
                            // This switch has no dropdown case, so child dropdown lists fall to
                            // the default branch and are always listed here.
                            foreach (FormControlInfo control in arrControls)
                            {
                                switch (control.Type)
                                {
                                    case ControlType.HiddenField:
                                        if (!excludeHidden) { ctrlList.Add(new ListItem(control.FieldName, control.ID)); }
                                        break;
                                    case ControlType.SubmitButton:
                                        if (!excludeCommand) { ctrlList.Add(new ListItem(control.FieldName, control.ID)); }
                                        break;
                                    case ControlType.Label:
                                        if (!excludeLabels) { ctrlList.Add(new ListItem(control.FieldName, control.ID)); }
                                        break;
                                    case ControlType.FileUpload:
                                        if (!excludeUploads) { ctrlList.Add(new ListItem(control.FieldName, control.ID)); }
                                        break;
                                    // Every type without its own case, dropdowns included, is
                                    // added to the list.
                                    default:
                                        ctrlList.Add(new ListItem(control.FieldName, control.ID));
                                        break;
                                }
                            }
                        }
                    }
                    // Sorting by the display text orders the single page's controls, with the same
                    // culture comparison as BindDynamicControls.
                    ctrlList.Sort((p1, p2) => p1.Text.CompareTo(p2.Text));
                    oListControl.DataTextField = "Text";
                    oListControl.DataValueField = "Value";
                    oListControl.DataSource = ctrlList;
                    oListControl.DataBind();
                }
            }
            #endregion
            #region Table Mask
             /// <summary>
             /// Adds one entry per table name to the FormMasterExtTableMask list, shared by all
             /// portals through PortalID -1.
             /// </summary>
             public void CreateExtTableMaskList(string[] tables)
            {
                DotNetNuke.Common.Lists.ListController objListController = new DotNetNuke.Common.Lists.ListController();
                // A single ListEntryInfo is reused for every entry; only Text and Value change
                // between AddListEntry calls, so any other field it holds is the same for all.
                DotNetNuke.Common.Lists.ListEntryInfo listEntryInfo = new DotNetNuke.Common.Lists.ListEntryInfo();
                listEntryInfo.PortalID = -1;
                listEntryInfo.ListName = "FormMasterExtTableMask";
                string name = null;

                foreach (string item in tables)
                {
                    name = item;
                    // Names beginning with "aspnet_" are stored as given; all others get the data
                    // provider's object qualifier in front, so with a qualifier of "Q_" the table
                    // "Users" becomes "Q_Users".
                    if(!item.StartsWith("aspnet_"))
                    {
                        name = Data.DataProvider.Instance().ObjectQualifier + item;
                    }
                    // Text and Value are both set to the full name, so the entry's display and
                    // value match.
                    listEntryInfo.Text = name;
                    listEntryInfo.Value = name;
                    objListController.AddListEntry(listEntryInfo);
                }
            }
            #endregion
        #endregion
        #endregion
        #endregion
        #region Form Static Methods
        /// <summary>
        /// Counts the non-Label controls on the form's current page; static, so it needs no
        /// controller state.
        /// </summary>
        public static int GetControlCount(FormInfo oFormInfo) {
                XDocument xDoc = null;
                int ctrlCount = 0;

                try
                {
                    // The root element must be named Form for the query below to find anything;
                    // another root name gives a count of 0 with no exception.
                    xDoc = XDocument.Parse(oFormInfo.CurrentPage.PageData);
                    // Only direct Controls/Control children are counted, so validator Control
                    // elements nested under a control are not included.
                    var query = from c in xDoc.Elements("Form").Elements("Controls").Elements("Control")
                                where c.Attributes("Type").First().Value != "Label"
                                select c;
                    ctrlCount = query.ToList().Count;
                }
                catch (Exception exc)
                {
                    DotNetNuke.Services.Exceptions.Exceptions.LogException(exc);
                    // Every failure reports 0 controls instead of passing the exception to the
                    // caller.
                    ctrlCount = 0;
                }
                return ctrlCount;
            }
        #endregion
        #region Control Static Methods
            ///<summary>Returns the element with the row, col provided.</summary>
            public XElement GetControlElement(XDocument xDoc, string row, string col)
            {
                //get our control element row=tableRow & col=tableColumn values
                var query = from c in xDoc.Root.Elements("Controls").Elements("Control")
                            where c.Attributes("TableRow").First().Value == row
                                && c.Attributes("TableCol").First().Value == col
                            select c;
                // Returns the first control at that cell or null; the && means TableCol is read
                // only after TableRow matches, and a Control element with no TableRow attribute
                // makes First throw.
                return query.FirstOrDefault();
            }
            ///<summary>Returns the element with the ctrlId provided.</summary>
            public XElement GetControlElement(XDocument xDoc, string controlId)
            {
                //get our control element by its ID value
                var query = from c in xDoc.Root.Elements("Controls").Elements("Control")
                            where c.Attributes("ID").First().Value == controlId
                            select c;
                // Only direct Controls/Control children are searched, so validator elements that
                // carry an ID are never returned here; every control must have an ID attribute or
                // First throws.
                return query.FirstOrDefault();
            }

        #endregion
        #region Control Validator
            ///<summary>Returns the validator element with the type provided.</summary>
            public XElement GetValidatorControlElement(XElement xControl, ControlType type)
            {
                //get our validator element by its Type value
                var query = from c in xControl.Elements("Validators").Elements("Control")
                            where c.Attributes("Type").First().Value == type.ToString()
                            select c;
                // Searches every Validators element of the control and matches the Type attribute
                // against the enum name, returning the first hit or null.
                return query.FirstOrDefault();
            }
        #endregion
        #region Misc Methods
            /// <summary>
            /// Returns one cascading dropdown chain in order from its top parent down, for any
            /// control in the chain; an unknown ctlID gives an empty list.
            /// </summary>
            internal List<FormControlInfo> GetCascadeSet(string ctlID) {
                List<FormControlInfo> oSet = new List<FormControlInfo>();

                // GetFormControlInfo resolves an ID to its info object, and this chain walks
                // parent and child links through it.
                FormControlInfo objFormControlInfo = GetFormControlInfo(ctlID);
                if (objFormControlInfo != null) {
                    //find the highest cascade member by either being the parent or a child in a single cascade set...
                    //if we find an issue we need to move up higher...for example a is the parent for b and c.  a cannot be a child for another widget.
                    while (objFormControlInfo.CascadingList) {
                        objFormControlInfo = GetFormControlInfo(objFormControlInfo.ParentControlID);
                        // When a parent ID cannot be resolved the variable is null, so the
                        // downward loop never runs and the result is empty.
                        if (objFormControlInfo == null) { break; } //some how we have an issue.
                    }
                    //add the parent first...
                    while (objFormControlInfo != null) {
                        // The parent is added before moving on, so the list order follows the
                        // chain from the top down.
                        oSet.Add(objFormControlInfo);
                        objFormControlInfo = GetFormControlInfo(objFormControlInfo.ChildControlID);
                        if (objFormControlInfo == null) { break; } //some how we have an issue.
                    }
                }
                // Returns the collected chain, which is empty when the start control or one of its
                // parents could not be resolved.
                return oSet;
            }
            ///<summary>Applies a way to save all boolean values as true or false so serialization filter in DNN does not mangle the values</summary>
            public void DoLegacySerializationFixup()
            {
                //loop all pages...
                XDocument xDoc = null;
                // Reused for each attribute visited below; it holds no state between controls.
                XAttribute xAttribute = null;
                // Reflection supplies one pass per FormControlInfo property name, so each case
                // below runs once per control element.
                PropertyInfo[] ControlProperties = typeof(FormControlInfo).GetProperties();
                FormPageController objFormPageController = new FormPageController();
                // Only this controller's pages are rewritten, and every page with data is saved at
                // the end even when nothing changed.
                foreach (FormPageInfo pInfo in this.Pages)
                {
                    // Pages with no XML are skipped, since there is nothing to parse.
                    if (string.IsNullOrEmpty(pInfo.PageData)) { continue; }
                    //parse to xml
                    xDoc = XDocument.Parse(pInfo.PageData);
                    // Descendants also returns validator Control elements nested under Validators,
                    // so they are fixed up the same way as top-level controls.
                    var ctrls = xDoc.Root.Descendants("Control");
                    foreach (var ctrlElement in ctrls)
                    {
                        foreach (PropertyInfo FormControlInfoProperty in ControlProperties)
                        {
                            switch (FormControlInfoProperty.Name)
                            {
                                case "Validators":
                                    //this member is now an object not an xml attribute
                                    // so we have to fix that here
                                    // we also need to check the required property
                                    // if the list contains a RequiredFieldValidator
                                    // ensure that the Required property is true
                                    // which is an inverter for the Allow Blank option
                                    // but that's not important anymore...so take that
                                    // through the morphing...
                                    var validators = ctrlElement.Elements("Validators").Elements("Control");
                                    // The Required flag is raised for a RequiredFieldValidator,
                                    // and every "True"/"FALSE" style value on each validator is
                                    // lower-cased.
                                    foreach (var e in validators)
                                    {
                                        // Requires every validator element to carry a Type
                                        // attribute, since First throws otherwise.
                                        if (e.Attributes("Type").First().Value == ControlType.RequiredFieldValidator.ToString())
                                        {
                                            //make sure the Required property is set...
                                            ctrlElement.SetAttributeValue("Required", "true");
                                        }
                                        // Only values that read as true or false, ignoring case,
                                        // are changed; other values are left alone.
                                        foreach (var attrib in e.Attributes())
                                        {
                                            xAttribute = attrib;
                                            if (xAttribute.Value.ToLower() == "true")
                                            {
                                                xAttribute.Value = "true";
                                            }
                                            else if (xAttribute.Value.ToLower() == "false")
                                            {
                                                xAttribute.Value = "false";
                                            }
                                            //if the cookie expires is not set we need to set those values to zero so they will pass boolean serialization
                                            if (xAttribute.Name == "CookieExpires")
                                            {
                                                if (string.IsNullOrEmpty(xAttribute.Value)) { xAttribute.Value = "0"; }
                                            }
                                        }
                                    }                                    
                                    break;
                                case "ListItems":
                                    // The list is copied first, and it finds ListItem elements at
                                    // any depth below the control's child elements, not just under
                                    // ListItems.
                                    var listItems = ctrlElement.Elements().Descendants("ListItem").ToList();
                                    foreach (var e in listItems)
                                    {
                                        // Case-insensitive true/false values are rewritten in
                                        // lower case; other attributes such as Text are untouched
                                        // unless they read exactly as true or false.
                                        foreach (var attrib in e.Attributes())
                                        {
                                            xAttribute = attrib;
                                            if (xAttribute.Value.ToLower() == "true")
                                            {
                                                xAttribute.Value = "true";
                                            }
                                            else if (xAttribute.Value.ToLower() == "false")
                                            {
                                                xAttribute.Value = "false";
                                            }
                                        }
                                    }
                                    break;
                                // When no Label child element exists, one is created from the
                                // Label attribute; a control with neither makes First throw and
                                // stops the whole fixup.
                                case "Label":
                                    if (!ctrlElement.ElementExists("Label")) { ctrlElement.Add(new XElement("Label", ctrlElement.Attributes("Label").First().Value)); }
                                    break;
                                // A missing FieldName is derived from the Label attribute: first
                                // CleanInputAll, then GetValidDbFieldName.
                                case "FieldName":
                                    if (!ctrlElement.AttributeExists("FieldName")) { ctrlElement.Add(new XAttribute("FieldName", Utility.GetValidDbFieldName(Utility.CleanInputAll(ctrlElement.Attributes("Label").First().Value)))); }
                                    break;
                                default:
                                    //get the original attribute so we can see what type we have
                                    xAttribute = ctrlElement.Attributes(FormControlInfoProperty.Name).FirstOrDefault();

                                    if (xAttribute != null)
                                    {
                                        switch (FormControlInfoProperty.PropertyType.Name)
                                        {
                                            // Any value other than a case-insensitive "true",
                                            // blank or "yes" included, is rewritten as "false".
                                            case "Boolean":
                                                if (xAttribute.Value.ToLower() == "true")
                                                {
                                                    xAttribute.Value = "true";
                                                }
                                                else
                                                {
                                                    xAttribute.Value = "false";
                                                }
                                                break;
                                            // A property type named "Integer" is deliberately left
                                            // unchanged.
                                            case "Integer":
                                                break;
                                            case "Int32":
                                                // Int32 properties get "0" in place of an empty
                                                // value; other non-empty text is left as it is.
                                                if (string.IsNullOrEmpty(xAttribute.Value)) { xAttribute.Value = "0"; }
                                                break;
                                        }
                                    }
                                    break;
                            }
                        }
                    }
                    //update the page
                    pInfo.PageData = xDoc.ToString();
                    objFormPageController.UpdateFormPage(pInfo);
                }
            }
        #endregion
        #region Validators
            ///<summary>Adds a validator control to the list of validators on the provided Form Control object</summary>  
            public FormControlInfo AddValidatorControl(XDocument xDoc, FormControlInfo oFormControlInfo, ControlType type)
            {
                // Remains null when the control is missing or already has a validator of this
                // type, so a duplicate add returns null and changes nothing.
                FormControlInfo oValidatorControlInfo = null;
                XElement xControl = null;
                XElement xValidatorControl = null;
                XElement xItems = null;

                //get our control
                xControl = this.GetControlElement(xDoc, oFormControlInfo.TableRow, oFormControlInfo.TableCol);

                if (xControl != null)
                {
                    //check to see whether or not this element already exists
                    xValidatorControl = this.GetValidatorControlElement(xControl, type);
                    //if null then we add it
                    if (xValidatorControl == null)
                    {
                        //need to create it
                        xItems = new XElement("Validators");
                        xControl.Add(xItems);

                        //we now have our parent validators element
                        //create our new Validator control element
                        xValidatorControl = new XElement("Control");
                        //add to the Validators element
                        xItems.Add(xValidatorControl);

                        // Type, an empty Label element and the control's cell are written for
                        // every validator type; no Page attribute is written.
                        xValidatorControl.Add(new XAttribute("Type", type.ToString()));
                        xValidatorControl.Add(new XElement("Label"));
                        xValidatorControl.Add(new XAttribute("TableCol", oFormControlInfo.TableCol.ToString()));
                        xValidatorControl.Add(new XAttribute("TableRow", oFormControlInfo.TableRow.ToString()));
                        //add the default attributes based on the type
                        switch (type)
                        {
                            // The ID is the prefix plus a GUID without hyphens, 32 hex characters,
                            // giving a new unique ID on each add.
                            case ControlType.RequiredFieldValidator:
                                xValidatorControl.Add(new XAttribute("ID", "rfv_" + Guid.NewGuid().ToString().Replace("-", "")));
                                xValidatorControl.Add(new XAttribute("ControlToValidate", oFormControlInfo.ID));
                                xValidatorControl.Add(new XAttribute("Display", "Dynamic"));
                                xValidatorControl.Add(new XAttribute("ErrorMessage", "A value is required"));
                                xValidatorControl.Add(new XAttribute("CssClass", "NormalRed"));
                                // A required-field validator also marks the owning control as
                                // Required, which is then written back by UpdateControlValues.
                                oFormControlInfo.Required = true;
                                break;
                            case ControlType.ChkListValidator:
                                xValidatorControl.Add(new XAttribute("ID", "clv_" + Guid.NewGuid().ToString().Replace("-", "")));
                                xValidatorControl.Add(new XAttribute("ControlToValidate", oFormControlInfo.ID));
                                xValidatorControl.Add(new XAttribute("Display", "Dynamic"));
                                xValidatorControl.Add(new XAttribute("ErrorMessage", "A value is required"));
                                xValidatorControl.Add(new XAttribute("CssClass", "NormalRed"));
                                // MinChecked 1 and MaxChecked 0 are the defaults for a new
                                // checklist validator.
                                xValidatorControl.Add(new XAttribute("MinChecked", "1"));
                                xValidatorControl.Add(new XAttribute("MaxChecked", "0"));
                                oFormControlInfo.Required = true;
                                break;
                            case ControlType.RegularExpressionValidator:
                                xValidatorControl.Add(new XAttribute("ID", "rev_" + Guid.NewGuid().ToString().Replace("-", "")));
                                xValidatorControl.Add(new XAttribute("ControlToValidate", oFormControlInfo.ID));
                                xValidatorControl.Add(new XAttribute("Display", "Dynamic"));
                                xValidatorControl.Add(new XAttribute("ErrorMessage", "A value is required"));
                                xValidatorControl.Add(new XAttribute("CssClass", "NormalRed"));
                                // The expression starts empty, so the caller must set
                                // ValidationExpression before it is useful.
                                xValidatorControl.Add(new XAttribute("ValidationExpression", ""));
                                break;
                            case ControlType.CompareValidator:
                                xValidatorControl.Add(new XAttribute("ID", "cv_" + Guid.NewGuid().ToString().Replace("-", "")));
                                xValidatorControl.Add(new XAttribute("ControlToValidate", oFormControlInfo.ID));
                                xValidatorControl.Add(new XAttribute("Display", "Dynamic"));
                                xValidatorControl.Add(new XAttribute("ErrorMessage", "A value is required"));
                                xValidatorControl.Add(new XAttribute("CssClass", "NormalRed"));
                                // New compare validators start as a String data-type check with no
                                // control or value to compare against.
                                xValidatorControl.Add(new XAttribute("Operator", ValidationCompareOperator.DataTypeCheck.ToString()));
                                xValidatorControl.Add(new XAttribute("ControlToCompare", ""));
                                xValidatorControl.Add(new XAttribute("ValDataType", ValidationDataType.String.ToString()));
                                xValidatorControl.Add(new XAttribute("ValueToCompare", ""));
                                break;
                            // A ListBox type gets only the common attributes, with no ID or
                            // ControlToValidate.
                            case ControlType.ListBox:

                                break;

                        }
                        // The finished element is converted to an info object and appended to the
                        // control's Validators list, so the XML and the object gain the validator
                        // together.
                        oValidatorControlInfo = GetFormControlInfo(xValidatorControl);
                        oFormControlInfo.Validators.Add(oValidatorControlInfo);
                        //save the updated control to the DOC
                        UpdateControlValues(xDoc, oFormControlInfo);
                    }
                }
                return oValidatorControlInfo;
            }
            ///<summary>Removes a validator control from the list of validators on the provided Form Control object</summary>  
            public void DeleteValidatorControl(XDocument xDoc, FormControlInfo oFormControlInfo, ControlType type)
            {
                // Only the validator element is removed; its Validators wrapper stays in place,
                // even when it ends up empty.
                XElement xControl = null;
                XElement xValidatorControl = null;

                //get our control
                xControl = this.GetControlElement(xDoc, oFormControlInfo.TableRow, oFormControlInfo.TableCol);

                if (xControl != null)
                {
                    //check to see whether or not this element already exists
                    xValidatorControl = this.GetValidatorControlElement(xControl, type);
                    //if found then we remove it
                    if (xValidatorControl != null)
                    {
                        //remove the element
                        xValidatorControl.Remove();
                        //alter our local Form Control info based on the provided type
                        if (type == ControlType.RequiredFieldValidator)
                        {
                            // Only removing a required-field validator clears Required; the info
                            // object's Validators list is not changed here.
                            oFormControlInfo.Required = false;
                            // UpdateTempControlValues is passed ControlType.None after the flag is
                            // cleared, and it works on the same document.
                            UpdateTempControlValues(xDoc, oFormControlInfo, ControlType.None);
                        }
                    }
                }
            }
            /// <summary>
            /// Read-only lookup: returns the validator of this type as an info object, or null when
            /// the control or the validator is missing.
            /// </summary>
            public FormControlInfo GetValidatorControlInfo(XDocument xDoc, FormControlInfo oFormControlInfo, ControlType type)
            {
                FormControlInfo oValidatorControlInfo = null;
                XElement xControl = null;
                XElement xValidatorControl = null;

                //get our control
                xControl = this.GetControlElement(xDoc, oFormControlInfo.TableRow, oFormControlInfo.TableCol);

                if (xControl != null)
                {
                    //check to see whether or not this element already exists
                    xValidatorControl = this.GetValidatorControlElement(xControl, type);
                    //if null then return null
                    if(xValidatorControl != null){ oValidatorControlInfo = GetFormControlInfo(xValidatorControl);}
                }
                // Returns null when no control or no matching validator was found.
                return oValidatorControlInfo;
            }
            ///<summary>Applies a row/col locative onto the validators within a Form Control element</summary>  
            public void SetValidatorControlsPosition(XElement xControl, ControlLocation oMoveTarget)
            {
                // Moves each validator along with its control, changing only attributes that
                // already exist.
                XAttribute xAttribute = null;

                foreach (var item in xControl.Elements("Validators").Elements("Control"))
                {
                    //TabPage
                    xAttribute = item.Attribute("Page");
                    if (xAttribute != null) { xAttribute.Value = oMoveTarget.Page.ToString(); }
                    //TabRow
                    xAttribute = item.Attribute("TableRow");
                    // The row and column are copied from the move target, so the validators keep
                    // the same cell attributes as their parent control.
                    if (xAttribute != null) { xAttribute.Value = oMoveTarget.Row.ToString(); }
                    //TabCol
                    xAttribute = item.Attribute("TableCol");
                    if (xAttribute != null) { xAttribute.Value = oMoveTarget.Col.ToString(); }
                }
            }
        #endregion
        }
    }
