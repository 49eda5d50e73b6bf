/*
 * Declares the enumerations nested in FormController: where a field's value is auto-filled from,
 * whether a list item's text or value is saved, which field settings apply, directions to move a
 * field, and how submitted values are passed on.
 */
namespace VelsaLia.FormMaster.Business
{
    public partial class FormController
    {
        public enum AutoFillType
        {
            None = 0,
            Membership = 1,
            Session = 2,
            Url = 3,
            Cookie = 4,
            FormQuery = 5,
            FieldQuery = 6,
            ServerVariables = 7
        }

        public enum ListItemToSave
        {
            Text = 0,
            Value = 1
        }

        /// <summary>
        /// Each member is a distinct power of two so members can be combined with a bitwise OR, for
        /// example Rows | Columns gives 6, and tested with a bitwise AND.
        /// </summary>
        [System.Flags]
        public enum Fields
        {
            None = 0,
            TextMode = 1,
            Rows = 2,
            Columns = 4,
            MaxLength = 8,
            Required = 16,
            RegEx = 32,
            LabelCssClass = 64,
            Checked = 128,
            InitialValue = 256,
            ListItems = 512,
            RepeatDirection = 1024,
            RepeatColumns = 2048,
            Validators = 4096,
            HtmlEditor = 8192,
            TextBox = 16384,
            AutoFillField = 32768,
            FileUpload = 65536,
            SubmitButton = 131072,
            SendValueBy = 262144,
            FillListItem = 524288,
            FieldQuery = 1048576
        }

        public enum MoveDirection
        {
            Up = 1,
            Right = 2,
            Down = 3,
            Left = 4,
            MoveTo = 5
        }

        /// <summary>
        /// The combined modes are separate members, not bit unions: PostAndSession is 5, which is
        /// not Post (4) | Session (1).
        /// </summary>
        public enum SendValueBy
        {
            None = 0,
            Session = 1,
            Url = 2,
            Cookie = 3,
            Post = 4,
            PostAndSession = 5,
            PostAndCookie = 6
        }
    }
}
