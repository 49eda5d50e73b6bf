/*
 * Builds ASP.NET WebForms controls for a form's fields from their stored XML definitions and works
 * out each field's starting value. The constructor records the module ID, creates the shared lists
 * and then calls GetFormInfo. FormCreationSetup loads the form's field rules and page scripts only
 * once. GetFormControlInfo turns a control's XML element into a FormControlInfo, repairing
 * elements that fail to deserialize and raising _saveSerializationFixups whenever it changes
 * something. GetFormControl and FillListItems build the matching WebControl from that info, and
 * GetAutoFillValue reads an initial value from the user profile, session, query string, cookies,
 * SQL queries or server variables, encrypting it when the field asks.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Linq;
using System.Xml;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.FileSystem;


namespace VelsaLia.FormMaster.Business
{
    public partial class FormController
    {
        #region Private Fields

        private bool _hasRequiredFieldValidators = false;
        private bool _hasCascadingDropdowns = false;

        #endregion Private Fields

        #region Constructors

        /// <summary>
        /// Creates the disabled-validator and button lists before GetFormInfo is called, so both
        /// are non-null once construction finishes. _sharedResourceFile and _moduleId are also
        /// assigned before that call.
        /// </summary>
        public FormController(int moduleId)
        {
            _sharedResourceFile = Utility.GetSharedResourceFile();
            _moduleId = moduleId;
            _disabledValidators = new List<BaseValidator>();
            _buttons = new List<WebControl>();
            
           GetFormInfo();
        }

        /// <summary>
        /// Loads the field rules at most once: the null check on _fieldRules makes every later call
        /// do nothing. It reads FormInfo.FormID, so FormInfo must already be set. Each source field
        /// of the form becomes one FieldRulesScriptInfo in _fieldRules, and the target fields are
        /// fetched alongside.
        /// </summary>
        private void FormCreationSetup()
        {
            if (_fieldRules == null)
            {
                FormFieldRulesController frController = new FormFieldRulesController();
                _fieldRules = new List<FieldRulesScriptInfo>();
                _sourceFields = frController.GetSourceFields(this.FormInfo.FormID);
                _targetFields = frController.GetTargetFields(this.FormInfo.FormID);

                foreach (FormFieldRulesInfo item in _sourceFields)
                {
                    _fieldRules.Add(new FieldRulesScriptInfo(item));
                }
                // Loaded inside the same guard as the rules, so the page script dictionary is also
                // fetched only on the first call.
                _pageScripts = Utility.GetPageScriptsDictionary();

            }
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Set once in the constructor from Utility.GetSharedResourceFile.
        /// </summary>
        public string SharedResourceFile
        {
            get
            {
                return _sharedResourceFile;
            }
        }

        /// <summary>
        /// Returns the list itself rather than a copy, so controls added by callers are seen
        /// through this controller.
        /// </summary>
        public List<WebControl> FormButtons
        {
            get { return _buttons; }
        }

        public FormInfo FormInfo
        {
            get
            {
                return _formInfo;
            }
        }

        /// <summary>
        /// Pages searched by the GetFormControlInfo lookups below; each page's PageData is parsed
        /// as an XML document to find a control's element.
        /// </summary>
        public List<FormPageInfo> Pages
        {
            get { return _pages; }
        }

        /// <summary>
        /// Plain read/write flag over _hasCalculation; nothing in this file sets or reads it.
        /// </summary>
        public bool HasCalculation
        {
            get { return _hasCalculation; }
            set { _hasCalculation = value; }
        }

        /// <summary>
        /// Plain read/write flag over _hasValidators, with no logic of its own.
        /// </summary>
        public bool HasValidators
        {
            get { return _hasValidators; }
            set { _hasValidators = value; }
        }

        #endregion Public Properties

        #region Methods
        #region Serialization methods

        /// <summary>
        /// Maps a stored type name to ControlType by exact, case-sensitive match. Any other string,
        /// including null or "checkbox" in lower case, falls through every case and yields
        /// ControlType.None.
        /// </summary>
        public static ControlType GetControlType(string typeName)
        {
            ControlType ct = ControlType.None;

            switch (typeName)
            {
                case "CheckBox":
                    ct = ControlType.CheckBox;
                    break;
                case "CheckBoxList":
                    ct = ControlType.CheckBoxList;
                    break;
                case "DropDownList":
                    ct = ControlType.DropDownList;
                    break;
                case "RadioButtonList":
                    ct = ControlType.RadioButtonList;
                    break;
                case "RegularExpressionValidator":
                    ct = ControlType.RegularExpressionValidator;
                    break;
                case "RequiredFieldValidator":
                    ct = ControlType.RequiredFieldValidator;
                    break;
                case "TextBox":
                    ct = ControlType.TextBox;
                    break;
                case "ListBox":
                    ct = ControlType.ListBox;
                    break;
                case "CompareValidator":
                    ct = ControlType.CompareValidator;
                    break;
                case "Label":
                    ct = ControlType.Label;
                    break;
                case "FileUpload":
                    ct = ControlType.FileUpload;
                    break;
                case "SubmitButton":
                    ct = ControlType.SubmitButton;
                    break;
                case "HiddenField":
                    ct = ControlType.HiddenField;
                    break;
                case "ChkListValidator":
                    ct = ControlType.ChkListValidator;
                    break;
                case "HTMLEditor":
                    ct = ControlType.HTMLEditor;
                    break;
            }

            return ct;
        }

        /// <summary>
        /// Set to true whenever GetFormControlInfo adds to or rewrites a control's XML element, or
        /// corrects a deserialized value, so callers can tell that the stored definition no longer
        /// matches what was read.
        /// </summary>
        private bool _saveSerializationFixups = false;
        /// <summary>
        /// Deserializes one control element into a FormControlInfo. On success it fills in a
        /// missing Label and FieldName and makes Required agree with the validators. If anything in
        /// the try block throws, it patches the element's attributes in place and deserializes
        /// again. The element passed in is changed in either path. Label and Text are HTML-decoded
        /// last through HttpContext.Current, so this needs a live request.
        /// </summary>
        public FormControlInfo GetFormControlInfo(XElement ctl)
        {
            FormControlInfo fci = null;
            XmlReader xRdr = null;
            try
            {
                // MoveToContent puts the reader on the element itself, so ReadOuterXml returns the
                // element's full markup, attributes and children included.
                xRdr = ctl.CreateReader();
                xRdr.MoveToContent();
                fci = Utility.XmlDeserialize<FormControlInfo>(xRdr.ReadOuterXml());

                // An empty or missing Label falls back to the Label attribute, or to an empty
                // string when that attribute is absent. Example: <Control Label="Name"> with no
                // Label child gets <Label>Name</Label> appended, and fci.Label becomes "Name".
                if (string.IsNullOrEmpty(fci.Label))
                {
                    string l = string.Empty;
                    if (ctl.AttributeExists("Label")) l = ctl.Attributes("Label").First().Value;
                    ctl.Add(new XElement("Label", l));
                    fci.Label = l;
                    _saveSerializationFixups = true;
                }
                // FieldName is derived from the label: the label is cleaned first and then turned
                // into a valid database field name. The result is stored on both the info and the
                // element.
                if (!ctl.AttributeExists("FieldName"))
                {
                    fci.FieldName = Utility.GetValidDbFieldName(Utility.CleanInputAll(fci.Label));
                    ctl.Add(new XAttribute("FieldName", fci.FieldName));
                    _saveSerializationFixups = true;

                }

                // Any RequiredFieldValidator among the validators forces Required to true. The
                // fixup flag is raised only when the value actually changes.
                if (fci.Validators.Where(v => v.Type == ControlType.RequiredFieldValidator).Count() > 0)
                {
                    if (!fci.Required)
                    {
                        fci.Required = true;
                        _saveSerializationFixups = true;
                    }
                }

            }
            catch
            {
                {

                    // Reached when the first deserialization throws. The element is patched
                    // property by property and then read a second time further down. That second
                    // read is outside any try block here, so a second failure propagates to the
                    // caller.
                    _saveSerializationFixups = true;

                    XAttribute att = null;
                    // Walks every public property of FormControlInfo by name. Validators,
                    // ListItems, Label and FieldName get their own repair. Any other property is
                    // normalised by its type, and only when the element has an attribute with the
                    // same name.
                    foreach (System.Reflection.PropertyInfo pi in typeof(FormControlInfo).GetProperties())
                    {

                        switch (pi.Name)
                        {
                            // Each validator Control element is expected to have a Type attribute,
                            // because First throws when none exists. A RequiredFieldValidator sets
                            // Required="true" on the parent control, matching the rule used in the
                            // success path.
                            case "Validators":
                                // handle Required field-validator deserialize problem
                                IEnumerable<XElement> valFields = ctl.Elements("Validators").Elements("Control");

                                foreach (XElement vldElm in valFields)
                                {
                                    if (vldElm.Attributes("Type").First().Value == "RequiredFieldValidator")
                                    {
                                        ctl.SetAttributeValue("Required", "true");
                                    }

                                    // handle capital/lower case booleans
                                    foreach (XAttribute att2 in vldElm.Attributes())
                                    {
                                        // XmlSerializer accepts booleans only as lowercase
                                        // "true"/"false" (or 1/0), so any casing such as "True" or
                                        // "FALSE" is rewritten in lowercase. Other values are left
                                        // unchanged.
                                        att = att2;
                                        if (att.Value.ToLower() == "true")
                                        {
                                            att.Value = "true";
                                        }
                                        else if (att.Value.ToLower() == "false")
                                        {
                                            att.Value = "false";
                                        }

                                        // assign default values to attributes that need it
                                        if (att.Name == "CookieExpires")
                                        {
                                            // An empty CookieExpires would fail numeric parsing,
                                            // so it is given "0".
                                            if (string.IsNullOrEmpty(att.Value))
                                            {
                                                att.Value = "0";
                                            }
                                        }
                                    }
                                }

                                break;
                            // The same lowercase normalisation is applied to every attribute of
                            // each ListItem found at any depth below the control's child elements.
                            case "ListItems":
                                //handle true/false booleans
                                IEnumerable<XElement> listItems = ctl.Elements().Descendants("ListItem").ToList();
                                foreach (XElement liElm in listItems)
                                {
                                    foreach (XAttribute att2 in liElm.Attributes())
                                    {
                                        att = att2;
                                        if (att.Value.ToLower() == "true")
                                        {
                                            att.Value = "true";
                                        }
                                        else if (att.Value.ToLower() == "false")
                                        {
                                            att.Value = "false";
                                        }
                                    }
                                }
                                break;
                            case "Label":
                                // Copies the Label attribute into a Label element when the element
                                // is missing. This path needs the Label attribute, because First
                                // throws without it.
                                if (!ctl.ElementExists("Label"))
                                {
                                    ctl.Add(new XElement("Label", ctl.Attributes("Label").First().Value));
                                }
                                break;
                            case "FieldName":
                                // Same derivation as the success path, but taken from the Label
                                // attribute because the info object could not be built.
                                if (!ctl.AttributeExists("FieldName"))
                                {
                                    ctl.Add(new XAttribute("FieldName", Utility.GetValidDbFieldName(Utility.CleanInputAll(ctl.Attributes("Label").First().Value))));
                                }
                                break;
                            default:
                                // Finds an attribute named after the property; a missing attribute
                                // leaves nothing to fix.
                                att = ctl.Attributes(pi.Name).FirstOrDefault();
                                if (att != null)
                                {
                                    switch (pi.PropertyType.Name)
                                    {
                                        case "Boolean":
                                            // Any value other than "true" in some casing becomes
                                            // "false", so "Yes" or "1" turns into "false".
                                            if (att.Value.ToLower() == "true")
                                            {
                                                att.Value = "true";
                                            }
                                            else
                                            {
                                                att.Value = "false";
                                            }
                                            break;
                                        case "Integer":
                                        case "Int32":
                                            // An empty value for an Int32 property becomes "0",
                                            // which XmlSerializer can parse.
                                            if (string.IsNullOrEmpty(att.Value))
                                            {
                                                att.Value = "0";
                                            }
                                            break;
                                        default:
                                            break;
                                    }
                                }
                                break;
                        }
                    }
                    // Reads the patched element again. The result replaces fci, which is still
                    // null when the first attempt threw inside XmlDeserialize.
                    xRdr = ctl.CreateReader();
                    xRdr.MoveToContent();
                    fci = Utility.XmlDeserialize<FormControlInfo>(xRdr.ReadOuterXml());

                }
            }
            // Runs on both paths, so entities stored in the XML come back as plain text, for
            // example "Q&amp;A" becomes "Q&A".
            fci.Label = System.Web.HttpContext.Current.Server.HtmlDecode(fci.Label);
            fci.Text = System.Web.HttpContext.Current.Server.HtmlDecode(fci.Text);
            return fci;
        }

        /// <summary>The field with this control ID on any page of the form, or null.</summary>
        public FormControlInfo GetFormControlInfo(string controlId)
        {
            // Searches every page in order through the shared loop below, matching on control ID.
            return GetFormControlInfo(Pages, xDoc => GetControlElement(xDoc, controlId));
        }

        /// <summary>The field in this row and column of the form's current page (of any page, first match, when useCurrentPage is false), or null.</summary>
        public FormControlInfo GetFormControlInfo(FormInfo oFormInfo, string row, string col, bool useCurrentPage)
        {
            // Wrapping CurrentPage in a one-item list lets both cases share the same search loop.
            return GetFormControlInfo(useCurrentPage ? new List<FormPageInfo> { oFormInfo.CurrentPage } : Pages, xDoc => GetControlElement(xDoc, row, col));
        }

        /// <summary>
        /// Parses each page's PageData afresh and returns the first page's match, in page order. A
        /// null result means no page matched or the list was empty. Fixups are made on the parsed
        /// copy, so page.PageData itself is not changed here.
        /// </summary>
        private FormControlInfo GetFormControlInfo(IEnumerable<FormPageInfo> pages, Func<XDocument, XElement> findControl)
        {
            foreach (FormPageInfo page in pages)
            {
                XElement ctl = findControl(XDocument.Parse(page.PageData));
                if (ctl != null)
                {
                    return GetFormControlInfo(ctl);
                }
            }
            return null;
        }

        #endregion
        #region Control Creation Methods
        /// <summary>
        /// Builds one WebControl from the info, chosen by Type. Types with no case here, such as
        /// HiddenField, FileUpload, HTMLEditor or None, leave both returnControl and placeHolder
        /// null, so the method returns null for them. isDesignTime only affects the validator text.
        /// </summary>
        public Control GetFormControl(FormControlInfo oFormControlInfo, bool isDesignTime = false)
        {
            WebControl returnControl = null;
            Control placeHolder = null;
            
            Table tbl = new Table();
            // Module settings are read on every call; only the validator branches use them.
            FormSettings Settings = Utility.GetFormSettings(_moduleId, 60d);

            switch (oFormControlInfo.Type)
            {

                #region Regular Form Controls

                // Width accepts a percentage or a pixel count. For example, "50%" gives
                // Unit.Percentage(50), "200" gives Unit.Pixel(200), and blank gives Unit.Empty.
                // Any other text makes int.Parse throw.
                case ControlType.TextBox:
                    returnControl = new TextBox();
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.Width = Unit.Empty;
                    ((TextBox)returnControl).Text = oFormControlInfo.Text;

                    if (!string.IsNullOrWhiteSpace(oFormControlInfo.Width))
                        if (oFormControlInfo.Width.EndsWith("%"))
                            returnControl.Width = Unit.Percentage(double.Parse(oFormControlInfo.Width.Replace("%", "")));
                        else
                            returnControl.Width = Unit.Pixel(int.Parse(oFormControlInfo.Width));

                    // Height, Columns, Rows, MaxLength and TabIndex are only compared with the
                    // empty string. Each must therefore be empty or a string that parses as an
                    // integer.
                    if (oFormControlInfo.Height != string.Empty)
                        returnControl.Height = Unit.Pixel(int.Parse(oFormControlInfo.Height));
                    else
                        returnControl.Height = Unit.Empty;

                    if (oFormControlInfo.Columns != string.Empty) ((TextBox)returnControl).Columns = int.Parse(oFormControlInfo.Columns);
                    returnControl.CssClass = oFormControlInfo.CssClass;
                    ((TextBox)returnControl).TextMode = oFormControlInfo.TextMode;
                    // Rows applies only to multi-line boxes, so a stored Rows value is ignored in
                    // single-line mode.
                    if (oFormControlInfo.TextMode == TextBoxMode.MultiLine)
                    {
                        if (oFormControlInfo.Rows != string.Empty) ((TextBox)returnControl).Rows = int.Parse(oFormControlInfo.Rows);
                    }

                    if (oFormControlInfo.MaxLength != string.Empty) ((TextBox)returnControl).MaxLength = int.Parse(oFormControlInfo.MaxLength);
                    // TabIndex is parsed as a short, so values above 32767 throw an
                    // OverflowException.
                    if (oFormControlInfo.TabIndex != string.Empty) returnControl.TabIndex = short.Parse(oFormControlInfo.TabIndex);

                    break;
                case ControlType.CheckBox:
                    returnControl = new C5CheckBox();
                    returnControl.ID = oFormControlInfo.ID;
                    ((C5CheckBox)returnControl).Text = oFormControlInfo.Text;

                    returnControl.CssClass = oFormControlInfo.CssClass;

                    // Checked is assigned only when true; otherwise the control keeps its default
                    // unchecked state.
                    if (oFormControlInfo.Checked)
                    {
                        ((C5CheckBox)returnControl).Checked = oFormControlInfo.Checked;
                    }

                    break;
                case ControlType.CheckBoxList:
                    returnControl = new C5CheckBoxList();
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.CssClass = oFormControlInfo.CssClass;

                    double i;
                    // A percentage that TryParse rejects leaves Width at its default instead of
                    // throwing. Pixel widths still use int.Parse.
                    if (string.IsNullOrWhiteSpace(oFormControlInfo.Width)) returnControl.Width = Unit.Empty;
                    else if (oFormControlInfo.Width.EndsWith("%"))
                    {
                        if (double.TryParse(oFormControlInfo.Width.Replace("%", ""), out i))
                        {
                            returnControl.Width = Unit.Percentage(i);
                        }
                    }
                    else returnControl.Width = Unit.Pixel(int.Parse(oFormControlInfo.Width));

                    if (oFormControlInfo.Height != string.Empty)
                        returnControl.Height = Unit.Pixel(int.Parse(oFormControlInfo.Height));
                    else
                        returnControl.Height = Unit.Empty;
  
                    // Items are added after sizing. For a child list, a prompt item comes first;
                    // see FillListItems.
                    FillListItems((ListControl)returnControl, oFormControlInfo);
                    break;
                case ControlType.RadioButtonList:
                    returnControl = new C5RadioButtonList();
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.CssClass = oFormControlInfo.CssClass;
                  
                    // Unlike the TextBox branch, Width is compared only with string.Empty, not
                    // checked for whitespace, before it is parsed.
                    if (oFormControlInfo.Width != string.Empty)
                    {
                        if (oFormControlInfo.Width.EndsWith("%"))
                        {
                            if (double.TryParse(oFormControlInfo.Width.Replace("%", ""), out i))
                            {
                                returnControl.Width = Unit.Percentage(i);
                            }
                        }
                        else returnControl.Width = Unit.Pixel(int.Parse(oFormControlInfo.Width));
                    }
                    else returnControl.Width = Unit.Empty;

                    if (oFormControlInfo.Height != string.Empty)
                        returnControl.Height = Unit.Pixel(int.Parse(oFormControlInfo.Height));
                    else
                        returnControl.Height = Unit.Empty;
                    
                    FillListItems((ListControl)returnControl, oFormControlInfo);
                    break;
                case ControlType.DropDownList:
                    returnControl = new DropDownList();
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.CssClass = oFormControlInfo.CssClass;
                   
                    FillListItems((ListControl)returnControl, oFormControlInfo);
                    // For a parent list, CausesValidation is turned on so that a postback from the
                    // list runs validation.
                    if (oFormControlInfo.IsParentList) ((DropDownList)returnControl).CausesValidation = true;
                    break;
                case ControlType.ListBox:
                    returnControl = new ListBox();
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.CssClass = oFormControlInfo.CssClass;

                    FillListItems((ListControl)returnControl, oFormControlInfo);
                    break;
                case ControlType.RequiredFieldValidator:
                    returnControl = new RequiredFieldValidator();
                    returnControl.ID = oFormControlInfo.ID;
                    // UseFormErrorFormatting replaces the field's own class with "c5sFormError"
                    // for every validator type built here.
                    returnControl.CssClass = Settings.UseFormErrorFormatting ? "c5sFormError" : oFormControlInfo.CssClass;
                    
                    // Clearing ForeColor removes the validator's default red text colour, so only
                    // CSS decides the colour.
                    returnControl.ForeColor = System.Drawing.Color.Empty;
                    ((RequiredFieldValidator)returnControl).EnableClientScript = true;
                    ((RequiredFieldValidator)returnControl).ErrorMessage = oFormControlInfo.ErrorMessage;
                    // ErrorMessage always keeps the full text for a validation summary. The inline
                    // Text is replaced by SuppressedFieldCharacter only when suppression is on at
                    // run time. Example: suppression on and isDesignTime false shows the
                    // character; with isDesignTime true, the full message is shown.
                    if (!Settings.SupressFieldValidationMessages || isDesignTime)
                    {
                        ((RequiredFieldValidator)returnControl).Text = oFormControlInfo.ErrorMessage;
                    }
                    else
                    {
                        ((RequiredFieldValidator)returnControl).Text = Settings.SuppressedFieldCharacter;
                    }
                    ((RequiredFieldValidator)returnControl).ControlToValidate = oFormControlInfo.ControlToValidate;
                    ((RequiredFieldValidator)returnControl).Display = oFormControlInfo.Display;
                    ((RequiredFieldValidator)returnControl).InitialValue = oFormControlInfo.InitialValue;

                    break;
                case ControlType.RegularExpressionValidator:
                    returnControl = new RegularExpressionValidator();
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.CssClass = Settings.UseFormErrorFormatting ? "c5sFormError" : oFormControlInfo.CssClass;
                    returnControl.ForeColor = System.Drawing.Color.Empty;
                    ((RegularExpressionValidator)returnControl).EnableClientScript = true;
                    ((RegularExpressionValidator)returnControl).ErrorMessage = oFormControlInfo.ErrorMessage;
                    if (!Settings.SupressFieldValidationMessages || isDesignTime)
                    {
                        ((RegularExpressionValidator)returnControl).Text = oFormControlInfo.ErrorMessage;
                    }
                    else
                    {
                        ((RegularExpressionValidator)returnControl).Text = Settings.SuppressedFieldCharacter;
                    }
                    ((RegularExpressionValidator)returnControl).ControlToValidate = oFormControlInfo.ControlToValidate;
                    ((RegularExpressionValidator)returnControl).Display = oFormControlInfo.Display;
                    ((RegularExpressionValidator)returnControl).ValidationExpression = oFormControlInfo.ValidationExpression;

                    break;
                case ControlType.CompareValidator:
                    returnControl = new CompareValidator();
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.CssClass = Settings.UseFormErrorFormatting ? "c5sFormError" : oFormControlInfo.CssClass;
                    returnControl.ForeColor = System.Drawing.Color.Empty;
                    ((CompareValidator)returnControl).EnableClientScript = true;
                    ((CompareValidator)returnControl).ErrorMessage = oFormControlInfo.ErrorMessage;
                    if (!Settings.SupressFieldValidationMessages || isDesignTime)
                    {
                        ((CompareValidator)returnControl).Text = oFormControlInfo.ErrorMessage;
                    }
                    else
                    {
                        ((CompareValidator)returnControl).Text = Settings.SuppressedFieldCharacter;
                    }
                    ((CompareValidator)returnControl).ControlToValidate = oFormControlInfo.ControlToValidate;
                    ((CompareValidator)returnControl).Display = oFormControlInfo.Display;
                    ((CompareValidator)returnControl).Operator = oFormControlInfo.Operator;
                    ((CompareValidator)returnControl).Type = oFormControlInfo.ValDataType;
                    ((CompareValidator)returnControl).ControlToCompare = oFormControlInfo.ControlToCompare;
                    ((CompareValidator)returnControl).ValueToCompare = oFormControlInfo.ValueToCompare;

                    break;
                case ControlType.ChkListValidator:
                    returnControl = new Fortunate.Web.CheckBoxListRequiredFieldValidator();
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.CssClass = Settings.UseFormErrorFormatting ? "c5sFormError" : oFormControlInfo.CssClass;
                    returnControl.ForeColor = System.Drawing.Color.Empty;
                    ((Fortunate.Web.CheckBoxListRequiredFieldValidator)returnControl).EnableClientScript = true;
                    ((Fortunate.Web.CheckBoxListRequiredFieldValidator)returnControl).ErrorMessage = oFormControlInfo.ErrorMessage;
                    if (!Settings.SupressFieldValidationMessages || isDesignTime)
                    {
                        ((Fortunate.Web.CheckBoxListRequiredFieldValidator)returnControl).Text = oFormControlInfo.ErrorMessage;
                    }
                    else
                    {
                        ((Fortunate.Web.CheckBoxListRequiredFieldValidator)returnControl).Text = Settings.SuppressedFieldCharacter;
                    }
                    ((Fortunate.Web.CheckBoxListRequiredFieldValidator)returnControl).ControlToValidate = oFormControlInfo.ControlToValidate;
                    ((Fortunate.Web.CheckBoxListRequiredFieldValidator)returnControl).Display = oFormControlInfo.Display;
                    ((Fortunate.Web.CheckBoxListRequiredFieldValidator)returnControl).MinimumCheckBoxesRequired = oFormControlInfo.MinChecked;
                    ((Fortunate.Web.CheckBoxListRequiredFieldValidator)returnControl).MaximumCheckBoxesAllowed = oFormControlInfo.MaxChecked;

                    break;
                case ControlType.Label:
                    returnControl = new Label();
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.CssClass = oFormControlInfo.CssClass;
                    returnControl.ForeColor = System.Drawing.Color.Empty;
                    ((Label)returnControl).Text = oFormControlInfo.Text;
                    // Percent is tested before empty here, so Width must not be null. "30%" gives
                    // a 30 percent width, and "" gives Unit.Empty.
                    if (oFormControlInfo.Width.EndsWith("%"))
                        returnControl.Width = Unit.Percentage(double.Parse(oFormControlInfo.Width.Replace("%", "")));
                    else if (oFormControlInfo.Width != string.Empty)
                        returnControl.Width = Unit.Pixel(int.Parse(oFormControlInfo.Width));
                    else
                        returnControl.Width = Unit.Empty;

                    if (oFormControlInfo.Height != string.Empty)
                        returnControl.Height = Unit.Pixel(int.Parse(oFormControlInfo.Height));
                    else
                        returnControl.Height = Unit.Empty;

                    returnControl.CssClass = oFormControlInfo.CssClass;
                    break;
                case ControlType.SubmitButton:
                    // All three button kinds share the form's ValidationGroup, so a click
                    // validates only this form's validators. Label becomes the button text, or the
                    // alternate text for an image button.
                    switch (oFormControlInfo.ButtonType)
                    {
                        case ButtonType.Button:
                            returnControl = new Button();
                            ((Button)returnControl).Text = oFormControlInfo.Label;
                            ((Button)returnControl).ValidationGroup = this.FormInfo.ValidationGroup;
                            break;
                        case ButtonType.LinkButton:
                            returnControl = new LinkButton();
                            ((LinkButton)returnControl).Text = oFormControlInfo.Label;
                            ((LinkButton)returnControl).ValidationGroup = this.FormInfo.ValidationGroup;
                            break;
                        case ButtonType.ImageButton:
                            returnControl = new ImageButton();
                            ((ImageButton)returnControl).ImageUrl = oFormControlInfo.ButtonImage;
                            ((ImageButton)returnControl).AlternateText = oFormControlInfo.Label;
                            ((ImageButton)returnControl).ValidationGroup = this.FormInfo.ValidationGroup;
                            break;
                    }
                    // Applied after the switch so that every button kind gets the same ID, class
                    // and colour.
                    returnControl.ID = oFormControlInfo.ID;
                    returnControl.CssClass = oFormControlInfo.CssClass;
                    returnControl.ForeColor = System.Drawing.Color.Empty;
                    break;
                #endregion
                default:
                    break;

            }

            // Returns null for every type without a case above, because placeHolder is never
            // assigned.
            return returnControl != null ? returnControl : (Control)placeHolder;
        }

        /// <summary>
        /// Adds the info's list items to the control and does nothing when ListItems is null. A
        /// child list first gets a PromptText item with value "0". When EncryptField is set, each
        /// item value except "0" is replaced by its encrypted form before the item is added.
        /// </summary>
        private void FillListItems(ListControl control, FormControlInfo oFormControlInfo)
        {
            if (oFormControlInfo.ListItems != null)
            {
                if (oFormControlInfo.IsChildList)
                {
                    control.Items.Add(new ListItem(oFormControlInfo.PromptText, "0"));
                }
                foreach (FMListItem ListItemInfo in oFormControlInfo.ListItems)
                {
                    if (oFormControlInfo.EncryptField)
                    {
                        // Items whose value is "0", the same value the prompt item carries, are
                        // not encrypted.
                        if (ListItemInfo.Value != "0")
                        {
                            ListItemInfo.Value = Utility.EncryptString(ListItemInfo.Value);
                        }
                    }
                    control.Items.Add(ListItemInfo.ListItem);
                }
            }
        }

        #endregion

        #region AutoFill Methods

        /// <summary>
        /// Works out a field's starting value from its AutoFillType and AutoFillFrom. Every branch
        /// leaves an empty string when no source value is found, and null results are turned into
        /// empty strings. When EncryptField is set, the result is then encrypted under the rules at
        /// the end.
        /// </summary>
        public string GetAutoFillValue(FormControlInfo objFormControlInfo)
        {
            string strValue = string.Empty;
            UserInfo objUserInfo = null;
            // Read on every call, although only the Membership case uses it; it is null-checked
            // there.
            objUserInfo = UserController.GetCurrentUserInfo();


            switch (objFormControlInfo.AutoFillType)
            {
                case AutoFillType.None:
                    // With no auto-fill, only TextBox, HiddenField and CheckBox take their stored
                    // Text; every other type starts empty.
                    if ((objFormControlInfo.Type == ControlType.TextBox) || (objFormControlInfo.Type == ControlType.HiddenField) || (objFormControlInfo.Type == ControlType.CheckBox))
                    {
                        strValue = objFormControlInfo.Text;
                    }
                    break;
                case AutoFillType.Membership:
                    // get user's current information

                    if (objUserInfo != null)
                    {
                        // a few of the Dot Net Nuke values cannot be read from the profile
                        // these would be found in the UserController values.
                        switch (objFormControlInfo.AutoFillFrom)
                        {
                            // Names listed here read UserInfo or Profile properties directly. Any
                            // other name goes through Profile.GetPropertyValue, which can return
                            // null; that null is handled at the end.
                            case "FirstName":
                                strValue = objUserInfo.FirstName;
                                break;
                            case "LastName":
                                strValue = objUserInfo.LastName;
                                break;
                            case "FullName":
                                // Joined with one space, so "Ann" and "Lee" give "Ann Lee", and
                                // two empty names give a single space.
                                strValue = objUserInfo.FirstName + " " + objUserInfo.LastName;
                                break;
                            case "DisplayName":
                                strValue = objUserInfo.DisplayName;
                                break;
                            case "UserID":
                                strValue = objUserInfo.UserID.ToString();
                                break;
                            case "Email":
                                strValue = objUserInfo.Email;
                                break;
                            case "UserName":
                                strValue = objUserInfo.Username;
                                break;
                            case "Cell":
                                strValue = objUserInfo.Profile.Cell;
                                break;
                            case "City":
                                strValue = objUserInfo.Profile.City;
                                break;
                            case "Country":
                                strValue = objUserInfo.Profile.Country;
                                break;
                            case "Fax":
                                strValue = objUserInfo.Profile.Fax;
                                break;
                            case "IM":
                                strValue = objUserInfo.Profile.IM;
                                break;
                            case "PostalCode":
                                strValue = objUserInfo.Profile.PostalCode;
                                break;
                            case "Region":
                                strValue = objUserInfo.Profile.Region;
                                break;
                            case "Street":
                                strValue = objUserInfo.Profile.Street;
                                break;
                            case "Telephone":
                                strValue = objUserInfo.Profile.Telephone;
                                break;
                            case "Unit":
                                strValue = objUserInfo.Profile.Unit;
                                break;
                            case "Website":
                                strValue = objUserInfo.Profile.Website;
                                break;
                            default:
                                strValue = objUserInfo.Profile.GetPropertyValue(objFormControlInfo.AutoFillFrom);
                                break;
                        }
                    }
                    break;
                case AutoFillType.Session:
                    if (HttpContext.Current.Session[objFormControlInfo.AutoFillFrom] != null)
                    {
                        strValue = Convert.ToString(HttpContext.Current.Session[objFormControlInfo.AutoFillFrom]);
                    }

                    // The two tokens are checked after the session lookup. They override a session
                    // entry of the same name with the client address or the full request URL.
                    if (objFormControlInfo.AutoFillFrom == "[#REMOTE_ADDR#]")
                    {
                        strValue = HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"];
                    }
                    if (objFormControlInfo.AutoFillFrom == "[#URL#]")
                    {
                        strValue = HttpContext.Current.Request.Url.AbsoluteUri;
                    }
                    break;
                case AutoFillType.Url:
                    // A query-string value is also written to a cookie of the same name. On later
                    // requests without the parameter, that cookie supplies the value.
                    if (HttpContext.Current.Request.QueryString[objFormControlInfo.AutoFillFrom] != null)
                    {
                        strValue = Convert.ToString(HttpContext.Current.Request.QueryString[objFormControlInfo.AutoFillFrom]);
                        Utility.SetCookie(objFormControlInfo.AutoFillFrom, strValue, DateTime.MinValue);
                    }
                    else
                    {
                        if (Utility.GetCookieValue(objFormControlInfo.AutoFillFrom) != null)
                        {
                            strValue = Utility.GetCookieValue(objFormControlInfo.AutoFillFrom);
                        }
                    }
                    break;
                case AutoFillType.Cookie:
                    // A missing cookie, where GetCookieValue returns null, leaves the value empty.
                    if (Utility.GetCookieValue(objFormControlInfo.AutoFillFrom) != null)
                    {
                        strValue = Utility.GetCookieValue(objFormControlInfo.AutoFillFrom);
                    }
                    break;
                case AutoFillType.FormQuery:
                    // used for update forms
                    if (!string.IsNullOrEmpty(objFormControlInfo.AutoFillFrom) && !string.IsNullOrEmpty(this.FormInfo.FormQuery))
                    {
                        DataTable objDataTable = GetQueryData(_formInfo.ConnectionString, _formInfo.FormQuery);
                        if (objDataTable != null)
                        {
                            // Only the first row is read. A missing column, no rows or a null
                            // result all leave the value empty.
                            if (objDataTable.Rows.Count > 0)
                            {
                                if (objDataTable.Columns[objFormControlInfo.AutoFillFrom] != null)
                                {

                                    // The column value's type name is compared to "System.DBNull",
                                    // so a database NULL gives an empty string instead of text.
                                    if (objDataTable.Rows[0][objFormControlInfo.AutoFillFrom].GetType().ToString() != "System.DBNull")
                                    {
                                        strValue = objDataTable.Rows[0][objFormControlInfo.AutoFillFrom].ToString();
                                    }
                                }
                            }
                        }
                    }
                    break;
                case AutoFillType.FieldQuery:
                    // used for update forms
                    if (!string.IsNullOrEmpty(objFormControlInfo.AutoFillFrom) && !string.IsNullOrEmpty(objFormControlInfo.FieldQuery))
                    {
                        DataTable objDataTable = GetQueryData(objFormControlInfo.ConnectionString, objFormControlInfo.FieldQuery);
                        if (objDataTable != null)
                        {
                            if (objDataTable.Rows.Count > 0)
                            {
                                if (objDataTable.Columns[objFormControlInfo.AutoFillFrom] != null)
                                {

                                    if (objDataTable.Rows[0][objFormControlInfo.AutoFillFrom].GetType().ToString() != "System.DBNull")
                                    {
                                        strValue = objDataTable.Rows[0][objFormControlInfo.AutoFillFrom].ToString();
                                    }
                                }
                            }
                        }
                    }
                    break;
                case AutoFillType.ServerVariables:
                    // A server variable that is missing, where the collection returns null, leaves
                    // the value empty.
                    if (HttpContext.Current.Request.ServerVariables[objFormControlInfo.AutoFillFrom] != null)
                    {
                        strValue = HttpContext.Current.Request.ServerVariables[objFormControlInfo.AutoFillFrom];
                    }
                    break;
            }

            // Catches null from profile, user, query or server-variable reads, so callers always
            // get a string.
            if (strValue == null)
            {
                strValue = string.Empty;
            }
            // List types are encrypted only when their selected value, not their text, is saved.
            // This matches FillListItems, which encrypts item values under the same flag. Every
            // other type is always encrypted, including an empty result.
            if (objFormControlInfo.EncryptField)
            {
                switch (objFormControlInfo.Type)
                {
                    case ControlType.DropDownList:
                    case ControlType.CheckBoxList:
                    case ControlType.RadioButtonList:
                    case ControlType.ListBox:
                        if (objFormControlInfo.ListItemToSave == ListItemToSave.Value)
                        {
                            strValue = Utility.EncryptString(strValue);
                        }
                        break;
                    default:
                        strValue = Utility.EncryptString(strValue);
                        break;
                }
            }
            return strValue;
        }

        #endregion

        #endregion

    }
}
