/*
 * Carries the settings of one form field or validator as read and written by XmlSerializer. Each
 * setting is a public XML attribute or element. Numeric layout settings such as Width, Height,
 * TabIndex, Rows, Columns and RepeatColumns are kept as text, and the form renderer parses them
 * when it builds the control. Validators reuse this same type inside the Validators list, and list
 * choices come from ListItems. CalcId derives the short name that client-side formulas use to
 * refer to the field.
 */
using System.Collections.Generic;
using System.Web.UI.WebControls;
using System.Xml.Serialization;

namespace VelsaLia.FormMaster.Business
{
    // A field of a form page: the <Control> element of the page data (validators are <Control>s
    // inside <Validators>), so the property names are the XML's attribute and element names.
    [XmlRoot("Control")]
    public class FormControlInfo
    {
        /// <summary>
        /// XmlSerializer needs a public parameterless constructor to create instances while
        /// reading.
        /// </summary>
        public FormControlInfo()
        {
        }

        /// <summary>
        /// String properties default to empty rather than null. The renderer can therefore call
        /// Split, Trim and EndsWith on them, and compare them with string.Empty, without null
        /// checks.
        /// </summary>
        [XmlAttribute]
        public string ID { get; set; } = string.Empty;
        [XmlAttribute]
        public ControlType Type { get; set; }
        [XmlAttribute]
        public string FieldName { get; set; } = string.Empty;
        /// <summary>
        /// This is the form page number, and it also forms the middle part of CalcId.
        /// </summary>
        [XmlAttribute]
        public int Page { get; set; }
        [XmlAttribute]
        public string TableRow { get; set; } = string.Empty;
        [XmlAttribute]
        public string TableCol { get; set; } = string.Empty;
        [XmlAttribute]
        public string RowSpan { get; set; } = "1";
        [XmlAttribute]
        public string ColSpan { get; set; } = "1";
        /// <summary>
        /// The renderer parses this with Int16.Parse, so it must hold a whole number in short
        /// range. The "0" default keeps the parse working when the attribute is absent.
        /// </summary>
        [XmlAttribute]
        public string TabIndex { get; set; } = "0";
        [XmlAttribute]
        public bool Required { get; set; }
        [XmlAttribute]
        public string Text { get; set; } = string.Empty;
        [XmlAttribute]
        public string CssClass { get; set; } = string.Empty;
        [XmlAttribute]
        public string LabelCssClass { get; set; } = string.Empty;
        [XmlAttribute]
        public HorizontalAlign LabelAlign { get; set; }
        [XmlAttribute]
        public HorizontalAlign ControlAlign { get; set; }
        [XmlAttribute]
        public bool HideLabel { get; set; }
        [XmlAttribute]
        public bool ShowOnOwnRow { get; set; }
        /// <summary>
        /// This holds either a pixel count such as "200" or a percentage such as "50%". The
        /// renderer treats a trailing % as a percentage and parses any other text as pixels.
        /// </summary>
        [XmlAttribute]
        public string Width { get; set; } = string.Empty;
        /// <summary>
        /// When non-empty, this is parsed as a whole number of pixels.
        /// </summary>
        [XmlAttribute]
        public string Height { get; set; } = string.Empty;
        [XmlAttribute]
        public string Placeholder { get; set; } = string.Empty;
        /// <summary>
        /// Fields are enabled unless the XML says otherwise.
        /// </summary>
        [XmlAttribute]
        public bool Enabled { get; set; } = true;
        [XmlAttribute]
        public bool Checked { get; set; }
        [XmlAttribute]
        public string InitialValue { get; set; } = string.Empty;
        [XmlAttribute]
        public TextBoxMode TextMode { get; set; }
        /// <summary>
        /// Rows and Columns apply to text boxes only when they are non-empty, and Rows only in
        /// multi-line mode.
        /// </summary>
        [XmlAttribute]
        public string Rows { get; set; } = string.Empty;
        [XmlAttribute]
        public string Columns { get; set; } = string.Empty;
        [XmlAttribute]
        public string MaxLength { get; set; } = string.Empty;
        [XmlAttribute]
        public bool WrapHard { get; set; }
        [XmlAttribute]
        public bool AllowMarkup { get; set; }
        [XmlAttribute]
        public bool EncryptField { get; set; }
        [XmlAttribute]
        public bool ExcludeField { get; set; }
        [XmlAttribute]
        public bool UseCalendar { get; set; }
        /// <summary>
        /// The renderer passes this to Int32.Parse for check box and radio button lists. The "0"
        /// default keeps the parse working when the attribute is absent.
        /// </summary>
        [XmlAttribute]
        public string RepeatColumns { get; set; } = "0";
        [XmlAttribute]
        public RepeatDirection RepeatDirection { get; set; }
        [XmlAttribute]
        public ListSelectionMode SelectionMode { get; set; }
        /// <summary>
        /// This decides whether auto-fill values are matched against a list item's text or its
        /// value when items are preselected.
        /// </summary>
        [XmlAttribute]
        public FormController.ListItemToSave ListItemToSave { get; set; }
        /// <summary>
        /// When non-empty, list controls are filled by FillControlFromQuery before any auto-fill
        /// selection runs.
        /// </summary>
        [XmlAttribute]
        public string FillListItemText { get; set; } = string.Empty;
        [XmlAttribute]
        public string FillListItemValue { get; set; } = string.Empty;
        [XmlAttribute]
        public string FieldQuery { get; set; } = string.Empty;
        [XmlAttribute]
        public string ConnectionString { get; set; } = string.Empty;
        /// <summary>
        /// None skips the auto-fill selection step for list controls.
        /// </summary>
        [XmlAttribute]
        public FormController.AutoFillType AutoFillType { get; set; }
        [XmlAttribute]
        public string AutoFillFrom { get; set; } = string.Empty;
        [XmlAttribute]
        public int CookieExpires { get; set; }
        [XmlAttribute]
        public FormController.SendValueBy SendValueBy { get; set; }
        [XmlAttribute]
        public string SendValueByName { get; set; } = string.Empty;
        [XmlAttribute]
        public bool CascadingList { get; set; }
        [XmlAttribute]
        public string CascadingFieldQuery { get; set; } = string.Empty;
        [XmlAttribute]
        public bool IsParentList { get; set; }
        [XmlAttribute]
        public bool IsChildList { get; set; }
        [XmlAttribute]
        public string ParentControlID { get; set; } = string.Empty;
        [XmlAttribute]
        public string ChildControlID { get; set; } = string.Empty;
        [XmlAttribute]
        public string ChildControlName { get; set; } = string.Empty;
        [XmlAttribute]
        public string PromptText { get; set; } = string.Empty;
        [XmlAttribute]
        public string SelectText { get; set; } = string.Empty;
        [XmlAttribute]
        public string NotFoundText { get; set; } = string.Empty;
        /// <summary>
        /// A comma-separated list of extensions without dots, such as "pdf,doc". Both the upload
        /// regex and the file-type hint are built from it.
        /// </summary>
        [XmlAttribute]
        public string FileTypes { get; set; } = string.Empty;
        /// <summary>
        /// This number goes into the upload hint in place of [MAXFILESIZE], where the default text
        /// shows it as KB.
        /// </summary>
        [XmlAttribute]
        public int MaxFileSize { get; set; }
        [XmlAttribute]
        public bool StoreInDB { get; set; }
        [XmlAttribute]
        public bool AttachFile { get; set; }
        [XmlAttribute]
        public bool ExcludeLink { get; set; }
        [XmlAttribute]
        public bool HideFileExtensions { get; set; }
        [XmlAttribute]
        public bool HideMaxSize { get; set; }
        /// <summary>
        /// For submit buttons, this chooses which button class the renderer casts the control to.
        /// </summary>
        [XmlAttribute]
        public ButtonType ButtonType { get; set; }
        /// <summary>
        /// For image buttons this is parsed as a file id. Text that does not parse gives 0.
        /// </summary>
        [XmlAttribute]
        public string ButtonImage { get; set; } = string.Empty;
        [XmlAttribute]
        public string ARToken { get; set; } = string.Empty;
        /// <summary>
        /// The settings from here down to MaxChecked describe validator entries.
        /// </summary>
        [XmlAttribute]
        public string ControlToValidate { get; set; } = string.Empty;
        [XmlAttribute]
        public string ErrorMessage { get; set; } = string.Empty;
        [XmlAttribute]
        public ValidatorDisplay Display { get; set; }
        [XmlAttribute]
        public bool SetFocusOnError { get; set; }
        [XmlAttribute]
        public string ValidationExpression { get; set; } = string.Empty;
        [XmlAttribute]
        public string ControlToCompare { get; set; } = string.Empty;
        [XmlAttribute]
        public string ValueToCompare { get; set; } = string.Empty;
        [XmlAttribute]
        public ValidationCompareOperator Operator { get; set; }
        [XmlAttribute]
        public ValidationDataType ValDataType { get; set; }
        [XmlAttribute]
        public int MinChecked { get; set; }
        [XmlAttribute]
        public int MaxChecked { get; set; }

        /// <summary>
        /// Label and Formula are serialized as child elements rather than attributes.
        /// </summary>
        [XmlElement]
        public string Label { get; set; } = string.Empty;

        [XmlElement]
        public string Formula { get; set; } = string.Empty;

        /// <summary>
        /// These lists are get-only and created with the object, so they are never null.
        /// XmlSerializer fills get-only collections by adding to the existing instance.
        /// </summary>
        [XmlArray("Validators"), XmlArrayItem("Control")]
        public List<FormControlInfo> Validators { get; } = new List<FormControlInfo>();

        [XmlArray("ListItems"), XmlArrayItem("ListItem")]
        public List<FMListItem> ListItems { get; } = new List<FMListItem>();

        // The field's name in formulas: column letter, page and row (e.g. B13).
        public string CalcId
        {
            get
            {
                // TableCol is parsed as a number and turned into a letter by adding 64. For
                // example, column 3, page 2 and row "10" give "C210". A TableCol that does not
                // parse becomes 0, which gives the character with code 64.
                int col;
                int.TryParse(TableCol, out col);
                return string.Format("{0}{1}{2}", (char)(col + 64), Page, TableRow);
            }
        }

        public bool IsEqualTo(FormControlInfo other)
        {
            // Only IDs are compared, and a null argument gives false.
            return other != null && ID == other.ID;
        }
    }
}
