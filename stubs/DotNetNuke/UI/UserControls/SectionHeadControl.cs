// Stand-in for the CMS host's API: the host's section heading, a heading that shows or hides a section of the form
// (the control named by Section) in the browser. Its text is "{ResourceKey}.Text" from the module's resource file,
// else Text. Used as a user control (the host serves ~/controls/SectionHeadControl.ascx, which inherits this class).
using System.Web;
using System.Web.UI;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Localization;

namespace DotNetNuke.UI.UserControls
{
    public class SectionHeadControl : UserControl
    {
        public SectionHeadControl()
        {
            IsExpanded = true;
            CssClass = "Head";
        }

        /// <summary>The ID of the control the heading shows and hides.</summary>
        public string Section { get; set; }
        public string ResourceKey { get; set; }
        public string Text { get; set; }
        public string CssClass { get; set; }
        public bool IncludeRule { get; set; }
        public bool IsExpanded { get; set; }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
            Control section = SectionControl();
            if (section != null && !IsExpanded && Page != null)
                Page.ClientScript.RegisterStartupScript(typeof(SectionHeadControl), ClientID,
                    "var __s=document.getElementById('" + section.ClientID + "');if(__s)__s.style.display='none';", true);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            string text = Text;
            if (!string.IsNullOrEmpty(ResourceKey))
            {
                for (Control parent = Parent; parent != null; parent = parent.Parent)
                {
                    var module = parent as PortalModuleBase;
                    if (module == null) continue;
                    string local = Localization.GetString(ResourceKey, module.LocalResourceFile);
                    if (!string.IsNullOrEmpty(local)) text = local;
                    break;
                }
            }
            Control section = SectionControl();
            writer.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
            writer.RenderBeginTag(HtmlTextWriterTag.Div);
            if (section != null)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "#");
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick,
                    "var s=document.getElementById('" + section.ClientID + "');if(s)s.style.display=(s.style.display=='none'?'':'none');return false;");
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                writer.Write(HttpUtility.HtmlEncode(text ?? ""));
                writer.RenderEndTag();
            }
            else
            {
                writer.Write(HttpUtility.HtmlEncode(text ?? ""));
            }
            writer.RenderEndTag();
            if (IncludeRule) writer.Write("<hr/>");
        }

        private Control SectionControl()
        {
            return string.IsNullOrEmpty(Section) || NamingContainer == null ? null : NamingContainer.FindControl(Section);
        }
    }
}
