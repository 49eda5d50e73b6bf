// Stand-in for the CMS host's API: modules and their settings. A module is known by its id; its settings are kept
// in App_Data/DotNetNuke/ModuleSettings.xml (<moduleSettings><module id="N"><setting name="...">value</setting>).
using System.Collections;
using System.Linq;
using System.Xml.Linq;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Entities.Modules
{
    public class ModuleInfo
    {
        public ModuleInfo()
        {
            ModuleID = Null.NullInteger;
            TabID = Null.NullInteger;
            ModuleDefID = 1;
            ModuleTitle = "";
        }

        public int ModuleID { get; set; }
        public int TabID { get; set; }
        public int PortalID { get; set; }
        /// <summary>The module definition: its position (from 1) in the host's module manifest.</summary>
        public int ModuleDefID { get; set; }
        public string ModuleTitle { get; set; }
    }

    public class ModuleController
    {
        private const string DataFile = "ModuleSettings.xml";

        public ModuleInfo GetModule(int moduleId)
        {
            return GetModule(moduleId, Null.NullInteger);
        }

        /// <summary>The host's module with this id (every positive id is a module of the portal), or null.</summary>
        public ModuleInfo GetModule(int moduleId, int tabId)
        {
            // In this stub any positive id gives a module, always with ModuleDefID 1, and nothing
            // is looked up, unlike the host, which reads the module from its database and gives
            // null for an id it does not have.
            if (moduleId <= 0) return null;
            return new ModuleInfo
            {
                ModuleID = moduleId,
                TabID = tabId,
                PortalID = Portals.PortalSettings.Current.PortalId,
                ModuleDefID = 1
            };
        }

        public Hashtable GetModuleSettings(int moduleId)
        {
            return HostData.WithFile(DataFile, "moduleSettings", false, doc =>
            {
                var settings = new Hashtable();
                XElement module = FindModule(doc, moduleId, false);
                if (module != null)
                {
                    foreach (XElement setting in module.Elements("setting"))
                    {
                        settings[(string)setting.Attribute("name")] = setting.Value;
                    }
                }
                return settings;
            });
        }

        public void UpdateModuleSetting(int moduleId, string settingName, string settingValue)
        {
            HostData.WithFile(DataFile, "moduleSettings", true, doc =>
            {
                XElement module = FindModule(doc, moduleId, true);
                XElement setting = module.Elements("setting").FirstOrDefault(s => (string)s.Attribute("name") == settingName);
                if (setting == null)
                {
                    setting = new XElement("setting", new XAttribute("name", settingName));
                    module.Add(setting);
                }
                setting.Value = settingValue ?? "";
                return true;
            });
        }

        private static XElement FindModule(XDocument doc, int moduleId, bool create)
        {
            XElement module = doc.Root.Elements("module").FirstOrDefault(m => (int)m.Attribute("id") == moduleId);
            if (module == null && create)
            {
                module = new XElement("module", new XAttribute("id", moduleId));
                doc.Root.Add(module);
            }
            return module;
        }
    }

    /// <summary>A module's content export and import, called by the host.</summary>
    public interface IPortable
    {
        string ExportModule(int ModuleID);
        void ImportModule(int ModuleID, string Content, string Version, int UserID);
    }
}
