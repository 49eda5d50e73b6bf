// Stand-in for the CMS host's API: PortalModuleBase, the base of a module's user controls. The hosting page
// sets ModuleConfiguration; the ids, the user and the portal come from it and from the signed-in user.
using System.Collections.Generic;
using System.IO;
using System.Web.UI;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.UI.Skins.Controls;

namespace DotNetNuke.Entities.Modules
{
    public class PortalModuleBase : UserControl
    {
        private string _localResourceFile;
        private readonly List<ModuleMessage> _messages = new List<ModuleMessage>();

        /// <summary>The module this control shows (set by the hosting page, or by a control that loads another).</summary>
        public ModuleInfo ModuleConfiguration { get; set; }

        public int ModuleId
        {
            get { return ModuleConfiguration != null ? ModuleConfiguration.ModuleID : Null.NullInteger; }
        }

        public int TabId
        {
            get { return ModuleConfiguration != null ? ModuleConfiguration.TabID : Null.NullInteger; }
        }

        public int PortalId
        {
            get { return ModuleConfiguration != null ? ModuleConfiguration.PortalID : PortalSettings.PortalId; }
        }

        public PortalSettings PortalSettings
        {
            get { return PortalController.GetCurrentPortalSettings(); }
        }

        public UserInfo UserInfo
        {
            get { return UserController.GetCurrentUserInfo(); }
        }

        public int UserId
        {
            get { return UserInfo.UserID; }
        }

        /// <summary>The control's folder as a virtual path ending in "/".</summary>
        public string ControlPath
        {
            get { return TemplateSourceDirectory + "/"; }
        }

        /// <summary>{control's folder}/App_LocalResources/{control's file name}.resx</summary>
        public string LocalResourceFile
        {
            get
            {
                if (!string.IsNullOrEmpty(_localResourceFile)) return _localResourceFile;
                string file = string.IsNullOrEmpty(AppRelativeVirtualPath) ? ID : Path.GetFileName(AppRelativeVirtualPath);
                return ControlPath + Services.Localization.Localization.LocalResourceDirectory + "/" + file + ".resx";
            }
            set { _localResourceFile = value; }
        }

        internal void AddMessage(ModuleMessage message)
        {
            _messages.Add(message);
        }

        /// <summary>Writes the module messages (Skin.AddModuleMessage) above the control.</summary>
        protected override void Render(HtmlTextWriter writer)
        {
            foreach (ModuleMessage message in _messages)
            {
                message.RenderControl(writer);
            }
            Localize(this);
            base.Render(writer);
        }

        /// <summary>Gives each control marked resourcekey="X" its text from this control's resource file, as the host's page does.</summary>
        private void Localize(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                if (c is PortalModuleBase) continue;
                var web = c as System.Web.UI.WebControls.WebControl;
                string key = web != null ? web.Attributes["resourcekey"] : null;
                if (!string.IsNullOrEmpty(key))
                {
                    string text = Services.Localization.Localization.GetString(key, LocalResourceFile);
                    if (text != null)
                    {
                        var validator = c as System.Web.UI.WebControls.BaseValidator;
                        if (validator != null) validator.ErrorMessage = text;
                        else if (c is ITextControl) ((ITextControl)c).Text = text;
                        else if (c is System.Web.UI.WebControls.IButtonControl) ((System.Web.UI.WebControls.IButtonControl)c).Text = text;
                        else if (c is System.Web.UI.WebControls.CheckBox) ((System.Web.UI.WebControls.CheckBox)c).Text = text;
                        else if (c is System.Web.UI.WebControls.HyperLink) ((System.Web.UI.WebControls.HyperLink)c).Text = text;
                    }
                    web.Attributes.Remove("resourcekey");
                }
                Localize(c);
            }
        }
    }
}
