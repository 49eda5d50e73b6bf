// Stand-in for the CMS host's API: a module's controls by control key, read from the module's manifest.
// The manifest is the file named by appSetting "DotNetNuke.ModuleManifest" (a virtual path such as
// "~/DesktopModules/Name/Name.dnn"). Each element holding <moduleControls> is one module definition, numbered
// from 1 in document order (ModuleDefID); each <moduleControl> gives <controlKey>, <controlSrc>, <controlTitle>,
// <controlType> and <supportsPartialRendering> (true/false); the <businessControllerClass> around a definition names its
// business controller class.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Entities.Modules
{
    public class ModuleControlInfo
    {
        public int ModuleDefID { get; set; }
        public string ControlKey { get; set; }
        public string ControlSrc { get; set; }
        public string ControlType { get; set; }
        public bool SupportsPartialRendering { get; set; }
    }

    public class ModuleControlController
    {
        /// <summary>The control with this key ("" for the module's view control), or null.</summary>
        public static ModuleControlInfo GetModuleControlByControlKey(string controlKey, int moduleDefID)
        {
            return GetModuleControls().FirstOrDefault(c => c.ModuleDefID == moduleDefID
                && string.Equals(c.ControlKey, controlKey ?? "", StringComparison.OrdinalIgnoreCase));
        }

        public static List<ModuleControlInfo> GetModuleControls()
        {
            var controls = new List<ModuleControlInfo>();
            int defId = 0;
            foreach (XElement list in Definitions())
            {
                defId++;
                foreach (XElement control in list.Elements().Where(e => e.Name.LocalName == "moduleControl"))
                {
                    controls.Add(new ModuleControlInfo
                    {
                        ModuleDefID = defId,
                        ControlKey = Child(control, "controlKey"),
                        ControlSrc = Child(control, "controlSrc"),
                        ControlType = Child(control, "controlType"),
                        SupportsPartialRendering = Child(control, "supportsPartialRendering")
                            .Equals("true", StringComparison.OrdinalIgnoreCase)
                    });
                }
            }
            return controls;
        }

        /// <summary>The business controller class ("Type, Assembly") of a module definition, or null.</summary>
        public static string GetBusinessControllerClass(int moduleDefID)
        {
            XElement list = Definitions().ElementAtOrDefault(moduleDefID - 1);
            return list == null ? null : list.Ancestors().Select(a => Child(a, "businessControllerClass")).FirstOrDefault(c => c != "");
        }

        private static IEnumerable<XElement> Definitions()
        {
            string path = HostData.MapPath(HostData.Setting("DotNetNuke.ModuleManifest", ""));
            if (string.IsNullOrEmpty(path) || !File.Exists(path)) return new XElement[0];
            return XDocument.Load(path).Descendants().Where(e => e.Name.LocalName == "moduleControls");
        }

        private static string Child(XElement element, string name)
        {
            XElement child = element.Elements().FirstOrDefault(e => e.Name.LocalName == name);
            return child == null ? "" : child.Value.Trim();
        }
    }
}
