using System.Web.UI.WebControls;

namespace VelsaLia.FormMaster.Business
{
    public class CalendarControls
    {
        private TextBox _textBox;
        private HyperLink _hyperLink;

        public CalendarControls(TextBox txtBox, HyperLink hyprLink)
        {
            _textBox = txtBox;
            _hyperLink = hyprLink;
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
