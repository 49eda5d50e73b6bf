// Stand-in for the CMS host's API: module messages. A message is shown at the top of the module control
// it is given to, as <div class="dnnFormMessage dnnFormSuccess|dnnFormWarning|dnnFormValidationSummary">.
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.UI.Skins.Controls;

namespace DotNetNuke.UI.Skins
{
    public class Skin
    {
        public static void AddModuleMessage(PortalModuleBase control, string message, ModuleMessage.ModuleMessageType moduleMessageType)
        {
            if (control == null) return;
            control.AddMessage(new ModuleMessage { Text = message, IconType = moduleMessageType });
        }
    }
}

namespace DotNetNuke.UI.Skins.Controls
{
    /// <summary>
    /// In this stub a message is a plain div control with only Text and IconType, unlike the host's
    /// ModuleMessage, which is a user control that also takes a Heading and an icon image.
    /// </summary>
    public class ModuleMessage : WebControl
    {
        public enum ModuleMessageType
        {
            GreenSuccess,
            YellowWarning,
            RedError,
            BlueInfo
        }

        public ModuleMessage()
            : base(HtmlTextWriterTag.Div)
        {
            EnableViewState = false;
        }

        /// <summary>The message (HTML, as the module gives it).</summary>
        public string Text { get; set; }

        public ModuleMessageType IconType { get; set; }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            string kind;
            switch (IconType)
            {
                case ModuleMessageType.GreenSuccess:
                    kind = "dnnFormSuccess";
                    break;
                case ModuleMessageType.YellowWarning:
                    kind = "dnnFormWarning";
                    break;
                case ModuleMessageType.RedError:
                    kind = "dnnFormValidationSummary";
                    break;
                default:
                    kind = "dnnFormInfo";
                    break;
            }
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "dnnFormMessage " + kind);
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            writer.Write(Text);
        }
    }
}
