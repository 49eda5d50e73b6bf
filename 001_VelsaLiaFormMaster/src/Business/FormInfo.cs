/*
 * Holds one stored form's settings: how its e-mail is addressed, whether and where submitted data
 * is saved, captcha and layout, plus audit fields. The nested classes only carry constants that
 * are compared against the byte-valued action and position properties. CurrentPage holds the page
 * being worked on, which is kept apart from the form row itself, and ValidationGroup is computed
 * rather than stored.
 */
using System;
using System.Xml.Serialization;

namespace VelsaLia.FormMaster.Business
{
    // A row of PELNEREL_Form (filled by CBO, so the property names are the column names).
    public class FormInfo
    {
        // Values of EmailSendAction (1 none, 2 the site administrator, 3 given addresses, 4 a field of the form).
        public class SendActions
        {
            /// <summary>
            /// Always (2) and UseForm (4) are the values compared against EmailSendAction; the
            /// other codes in the list above have no constant here.
            /// </summary>
            public const byte Always = 2;
            public const byte UseForm = 4;
        }

        /// <summary>
        /// Declares no members of its own; it exposes Always and UseForm by inheriting SendActions.
        /// </summary>
        public class EmailActionNone : SendActions
        {
        }

        public class LabelPositionConsts : LabelPosition
        {
        }

        public FormInfo()
        {
        }

        public int FormID { get; set; }
        public int PortalID { get; set; }
        public int ModuleID { get; set; }
        public string FormName { get; set; }
        public byte EmailFromAction { get; set; }
        public string FromAddress { get; set; }
        public string EmailSendFromControl { get; set; }
        public string BccAddress { get; set; }
        public byte EmailSendAction { get; set; }
        public string EmailSendTo { get; set; }
        public string EmailSendToControl { get; set; }
        public bool SaveData { get; set; }
        /// <summary>
        /// Stored as bytes, so columns and rows range from 0 to 255; FormPageController casts the
        /// page's int values to byte when saving, and the designer offers at most 200 rows and 15
        /// columns.
        /// </summary>
        public byte TableColumns { get; set; }
        public byte TableRows { get; set; }
        public string TableClass { get; set; }
        public byte LabelPosition { get; set; }
        public bool ShowCcMe { get; set; }
        public string EmailCcMeControl { get; set; }
        public string ConnectionString { get; set; }
        public string FormQuery { get; set; }
        public bool UseCaptcha { get; set; }
        public string CaptchaCharacters { get; set; }
        public bool UseExtTable { get; set; }
        public string ExtIdentityColumn { get; set; }
        public string ExtTableConnStr { get; set; }
        public string ExtTableName { get; set; }
        public byte ReplyToAction { get; set; }
        public string ReplyTo { get; set; }
        public string ReplyToControl { get; set; }
        public string FormDefinition { get; set; }
        public bool ExtTableForEachPage { get; set; }
        public int CreatedByID { get; set; }
        public DateTime CreatedDate { get; set; }
        public int LastModifiedByID { get; set; }

        // The page being shown or edited; the pages are stored (and exported) on their own.
        [XmlIgnore]
        public FormPageInfo CurrentPage { get; set; }

        public string ValidationGroup
        {
            // Built from the module ID, so each module instance gets its own group name: ModuleID
            // 385 gives Form385.
            get { return "Form" + ModuleID.ToString(); }
        }
    }
}
