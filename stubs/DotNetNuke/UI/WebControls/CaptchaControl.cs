// Stand-in for the CMS host's API: the host's captcha. It shows a random text drawn from CaptchaChars and a box
// to type it in; the page keeps only a keyed hash of the text (view state), and after a postback IsValid
// tells whether what was typed matches (case ignored). ErrorMessage shows, in ErrorStyle, when it does not.
using System;
using System.Collections.Specialized;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.WebControls
{
    public class CaptchaControl : WebControl, INamingContainer, IPostBackDataHandler
    {
        private static readonly byte[] _key = NewKey();
        private readonly Style _errorStyle = new Style();
        private bool _checked;
        private bool _isValid = true;

        public CaptchaControl()
            : base(HtmlTextWriterTag.Div)
        {
            CaptchaChars = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789";
        }

        public Unit CaptchaWidth { get; set; }
        public Unit CaptchaHeight { get; set; }
        public string CaptchaChars { get; set; }
        /// <summary>The prompt shown above the box.</summary>
        public string Text { get; set; }
        public string ErrorMessage { get; set; }

        public Style ErrorStyle
        {
            get { return _errorStyle; }
        }

        /// <summary>False after a postback whose typed text did not match the text shown.</summary>
        public bool IsValid
        {
            get
            {
                if (!_checked && Page != null && Page.IsPostBack) Check(Page.Request.Form[UniqueID]);
                return _isValid;
            }
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            Check(postCollection[UniqueID]);
            return false;
        }

        private void Check(string userText)
        {
            string expected = (string)ViewState["Challenge"];
            _isValid = expected != null && expected == Hash((userText ?? "").Trim().ToUpperInvariant());
            _checked = true;
        }

        public void RaisePostDataChangedEvent()
        {
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (Page != null) Page.RegisterRequiresPostBack(this);
            string chars = string.IsNullOrEmpty(CaptchaChars) ? "ABCDEFGHJKLMNPQRSTUVWXYZ23456789" : CaptchaChars;
            var text = new StringBuilder();
            // The challenge is always six characters long here, while DotNetNuke's control takes
            // its length from its CaptchaLength property.
            var bytes = new byte[6];
            using (var random = RandomNumberGenerator.Create())
            {
                random.GetBytes(bytes);
            }
            foreach (byte b in bytes) text.Append(chars[b % chars.Length]);
            ViewState["Challenge"] = Hash(text.ToString().ToUpperInvariant());
            _shown = text.ToString();
        }

        private string _shown;

        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (!string.IsNullOrEmpty(Text))
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Div);
                writer.Write(HttpUtility.HtmlEncode(Text));
                writer.RenderEndTag();
            }
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "captchaText");
            writer.AddStyleAttribute("display", "inline-block");
            if (!CaptchaWidth.IsEmpty) writer.AddStyleAttribute(HtmlTextWriterStyle.Width, CaptchaWidth.ToString());
            if (!CaptchaHeight.IsEmpty) writer.AddStyleAttribute(HtmlTextWriterStyle.Height, CaptchaHeight.ToString());
            writer.AddStyleAttribute("font-family", "monospace");
            writer.AddStyleAttribute("letter-spacing", "4px");
            // The challenge is written into the markup as readable text, while DotNetNuke's
            // control shows it as a generated image.
            writer.RenderBeginTag(HtmlTextWriterTag.Span);
            writer.Write(HttpUtility.HtmlEncode(_shown ?? ""));
            writer.RenderEndTag();
            writer.Write("<br/>");
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text");
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID + "_text");
            writer.AddAttribute("autocomplete", "off");
            if (TabIndex != 0) writer.AddAttribute(HtmlTextWriterAttribute.Tabindex, TabIndex.ToString());
            writer.RenderBeginTag(HtmlTextWriterTag.Input);
            writer.RenderEndTag();
            if (!_isValid && !string.IsNullOrEmpty(ErrorMessage))
            {
                writer.Write("<br/>");
                _errorStyle.AddAttributesToRender(writer);
                writer.RenderBeginTag(HtmlTextWriterTag.Span);
                writer.Write(HttpUtility.HtmlEncode(ErrorMessage));
                writer.RenderEndTag();
            }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            // The typed box carries the tab index; the outer div only the class and style.
            short tabIndex = TabIndex;
            TabIndex = 0;
            base.AddAttributesToRender(writer);
            TabIndex = tabIndex;
        }

        private static string Hash(string text)
        {
            using (var hmac = new HMACSHA256(_key))
            {
                return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(text)));
            }
        }

        private static byte[] NewKey()
        {
            var key = new byte[32];
            using (var random = RandomNumberGenerator.Create())
            {
                random.GetBytes(key);
            }
            return key;
        }
    }
}
