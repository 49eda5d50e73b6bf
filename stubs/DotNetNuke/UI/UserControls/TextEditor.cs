// Stand-in for the CMS host's API: the host's text editor, a plain multi-line text box holding HTML.
// Used as a user control (the host serves ~/controls/TextEditor.ascx, which inherits this class) or created in code.
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.UserControls
{
    public class TextEditor : UserControl
    {
        private readonly TextBox _text = new TextBox { ID = "txtDesktopHTML", TextMode = TextBoxMode.MultiLine, Rows = 10 };

        /// <summary>The editor's content (HTML).</summary>
        public string Text
        {
            get
            {
                EnsureChildControls();
                return _text.Text;
            }
            set
            {
                EnsureChildControls();
                _text.Text = value;
            }
        }

        public Unit Width
        {
            get { return _text.Width; }
            set { _text.Width = value; }
        }

        public Unit Height
        {
            get { return _text.Height; }
            set { _text.Height = value; }
        }

        protected override void OnInit(System.EventArgs e)
        {
            EnsureChildControls();
            base.OnInit(e);
        }

        protected override void CreateChildControls()
        {
            if (!Controls.Contains(_text)) Controls.Add(_text);
        }
    }
}
