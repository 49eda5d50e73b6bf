/*
 * Pairs a TextBox with a HyperLink and exposes both through read-only properties.
 */
using System.Web.UI.WebControls;

namespace VelsaLia.FormMaster.Business
{
    public class CalendarControls
    {
        private TextBox _textBox;
        private HyperLink _hyperLink;

        /// <summary>
        /// Both references are fixed here, because neither property has a setter.
        /// </summary>
        public CalendarControls(TextBox textBox, HyperLink hyperLink)
        {
            _textBox = textBox;
            _hyperLink = hyperLink;
        }
        public TextBox TextBox
        {
            get
            {
                return _textBox;
            }
        }

        public HyperLink HyperLink
        {
            get
            {
                return _hyperLink;
            }
        }
    }
}
