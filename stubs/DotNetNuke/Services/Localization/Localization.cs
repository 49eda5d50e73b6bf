// Stand-in for the CMS host's API: localized strings read from .resx files (the XML read directly).
// A key without a "." is looked up as "{key}.Text". The resource file is tried for the current UI culture
// ("{file}.{culture}.resx"), then as given; a key it lacks is looked up in the host's shared resource file
// (web.config appSetting "DotNetNuke.SharedResourceFile", default "~/App_GlobalResources/SharedResources.resx").
// A key found nowhere gives null.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Services.Localization
{
    public class Localization
    {
        private static readonly Dictionary<string, KeyValuePair<DateTime, Dictionary<string, string>>> _files =
            new Dictionary<string, KeyValuePair<DateTime, Dictionary<string, string>>>(StringComparer.OrdinalIgnoreCase);

        public static string LocalResourceDirectory
        {
            get { return "App_LocalResources"; }
        }

        public static string SharedResourceFile
        {
            get { return HostData.Setting("DotNetNuke.SharedResourceFile", "~/App_GlobalResources/SharedResources.resx"); }
        }

        public static string GetString(string name)
        {
            return GetString(name, null);
        }

        public static string GetString(string name, string ResourceFileRoot)
        {
            if (string.IsNullOrEmpty(name)) return null;
            string key = name.IndexOf('.') < 1 ? name + ".Text" : name;
            string value = null;
            if (!string.IsNullOrEmpty(ResourceFileRoot)) value = Lookup(key, ResourceFileRoot);
            return value ?? Lookup(key, SharedResourceFile);
        }

        private static string Lookup(string key, string resourceFileRoot)
        {
            string root = resourceFileRoot.EndsWith(".resx", StringComparison.OrdinalIgnoreCase)
                ? resourceFileRoot.Substring(0, resourceFileRoot.Length - 5) : resourceFileRoot;
            string culture = CultureInfo.CurrentUICulture.Name;
            string value;
            if (culture != "" && Read(root + "." + culture + ".resx").TryGetValue(key, out value)) return value;
            return Read(root + ".resx").TryGetValue(key, out value) ? value : null;
        }

        /// <summary>The data entries of a .resx file (cached until the file changes); empty when there is no file.</summary>
        private static Dictionary<string, string> Read(string virtualPath)
        {
            string path;
            try
            {
                path = HostData.MapPath(virtualPath);
            }
            catch (Exception)
            {
                return new Dictionary<string, string>();
            }
            if (path == null || !File.Exists(path)) return new Dictionary<string, string>();
            DateTime stamp = File.GetLastWriteTimeUtc(path);
            lock (_files)
            {
                KeyValuePair<DateTime, Dictionary<string, string>> cached;
                if (_files.TryGetValue(path, out cached) && cached.Key == stamp) return cached.Value;
                var entries = new Dictionary<string, string>();
                var doc = new XmlDocument();
                doc.Load(path);
                foreach (XmlElement data in doc.SelectNodes("/root/data"))
                {
                    XmlNode valueNode = data.SelectSingleNode("value");
                    entries[data.GetAttribute("name")] = valueNode == null ? "" : valueNode.InnerText;
                }
                _files[path] = new KeyValuePair<DateTime, Dictionary<string, string>>(stamp, entries);
                return entries;
            }
        }
    }
}
