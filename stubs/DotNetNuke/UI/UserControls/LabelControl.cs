// Stand-in for the CMS host's API: the host's field label. Its text and help come from the module's resource file
// ("{ResourceKey}.Text" and "{ResourceKey}.Help", ResourceKey defaulting to the control's ID).
// Used as a user control (the host serves ~/controls/LabelControl.ascx, which inherits this class).
using System.Web;
using System.Web.UI;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Localization;

namespace DotNetNuke.UI.UserControls
{
    public class LabelControl : UserControl
    {
        public string ResourceKey { get; set; }
        /// <summary>The ID of the control the label is for.</summary>
        public string ControlName { get; set; }

        protected override void Render(HtmlTextWriter writer)
        {
            string key = string.IsNullOrEmpty(ResourceKey) ? ID : ResourceKey;
            string text = null;
            string help = null;
            string resourceFile = ResourceFile();
            if (!string.IsNullOrEmpty(key) && resourceFile != null)
            {
                text = Localization.GetString(key + ".Text", resourceFile);
                help = Localization.GetString(key + ".Help", resourceFile);
            }
            Control target = string.IsNullOrEmpty(ControlName) || NamingContainer == null ? null : NamingContainer.FindControl(ControlName);
            if (target != null) writer.AddAttribute(HtmlTextWriterAttribute.For, target.ClientID);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "SubHead");
            if (!string.IsNullOrEmpty(help)) writer.AddAttribute(HtmlTextWriterAttribute.Title, help);
            writer.RenderBeginTag(HtmlTextWriterTag.Label);
            writer.Write(HttpUtility.HtmlEncode(text ?? ""));
            writer.RenderEndTag();
        }

        /// <summary>The local resource file of the module control the label is in.</summary>
        private string ResourceFile()
        {
            for (Control parent = Parent; parent != null; parent = parent.Parent)
            {
                var module = parent as PortalModuleBase;
                if (module != null) return module.LocalResourceFile;
            }
            return null;
        }
    }
}
