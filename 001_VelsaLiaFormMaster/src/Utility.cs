using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Web.Caching;
using System.Web.Configuration;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Localization;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{
    /// <summary>
    /// Shared helpers of the module: settings, paths, session and cookies, input cleaning,
    /// names, XML and the encoding of stored values.
    /// </summary>
    public static class Utility
    {
        private const string ModulePath = "~/DesktopModules/VelsaLia_FormMaster/";
        private const string FormSettingsCacheKey = "PELNEREL_FormSettings_";

        #region Settings

        /// <summary>
        /// Loads the module's settings; each FormSettings property is read from the module setting of the same name.
        /// With a cache time (minutes) the settings are kept in the cache under "PELNEREL_FormSettings_" + moduleId.
        /// </summary>
        public static FormSettings GetFormSettings(int moduleId, double cacheMinutes = 0)
        {
            string cacheKey = FormSettingsCacheKey + moduleId.ToString();
            FormSettings settings = null;
            if (cacheMinutes > 0)
            {
                settings = HttpRuntime.Cache[cacheKey] as FormSettings;
                if (settings != null)
                {
                    return settings;
                }
            }

            settings = new FormSettings();
            Hashtable moduleSettings = new ModuleController().GetModuleSettings(moduleId);
            foreach (PropertyInfo prop in GetSettingProperties())
            {
                if (moduleSettings.ContainsKey(prop.Name))
                {
                    SetSettingValue(settings, prop, Convert.ToString(moduleSettings[prop.Name]));
                }
            }

            if (cacheMinutes > 0)
            {
                HttpRuntime.Cache.Insert(cacheKey, settings, null, DateTime.Now.AddMinutes(cacheMinutes), Cache.NoSlidingExpiration);
            }
            return settings;
        }

        /// <summary>
        /// Writes every FormSettings property to the module setting of the same name (enums as their number).
        /// </summary>
        public static void SaveFormSettings(int moduleId, FormSettings settings)
        {
            ModuleController objModules = new ModuleController();
            foreach (PropertyInfo prop in GetSettingProperties())
            {
                object value = prop.GetValue(settings, null);
                string text;
                if (value == null)
                {
                    text = string.Empty;
                }
                else if (prop.PropertyType.IsEnum)
                {
                    text = Convert.ToInt32(value).ToString();
                }
                else if (value is DateTime)
                {
                    text = ((DateTime)value).ToShortDateString();
                }
                else
                {
                    text = Convert.ToString(value, CultureInfo.CurrentCulture);
                }
                objModules.UpdateModuleSetting(moduleId, prop.Name, text);
            }
            HttpRuntime.Cache.Remove(FormSettingsCacheKey + moduleId.ToString());
        }

        private static IEnumerable<PropertyInfo> GetSettingProperties()
        {
            return typeof(FormSettings).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0);
        }

        private static void SetSettingValue(FormSettings settings, PropertyInfo prop, string value)
        {
            Type type = prop.PropertyType;
            if (type != typeof(string) && string.IsNullOrEmpty(value))
            {
                return;
            }
            try
            {
                object result = type.IsEnum ? Enum.Parse(type, value, true) : Convert.ChangeType(value, type, CultureInfo.CurrentCulture);
                prop.SetValue(settings, result, null);
            }
            catch (FormatException)
            {
                // a setting that does not parse keeps its default
            }
            catch (ArgumentException)
            {
            }
            catch (OverflowException)
            {
            }
        }

        #endregion

        #region Paths and application

        /// <summary>The module's folder as an application-relative path, ending with "/".</summary>
        public static string GetRuntimePath()
        {
            return ModulePath;
        }

        /// <summary>The module's shared resource file (strings used by more than one control).</summary>
        public static string GetSharedResourceFile()
        {
            return ModulePath + "App_LocalResources/SharedResources.resx";
        }

        /// <summary>The web application's path, ending with "/".</summary>
        public static string GetAppPath()
        {
            string appPath = HttpContext.Current.Request.ApplicationPath;
            return appPath.EndsWith("/") ? appPath : appPath + "/";
        }

        /// <summary>The site's address (scheme, host and application path), ending with "/".</summary>
        public static string GetPortalAlias(int portalId)
        {
            return HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority) + GetAppPath();
        }

        /// <summary>The module's title, from its assembly.</summary>
        public static string GetAppTitle()
        {
            Assembly assembly = typeof(Utility).Assembly;
            AssemblyTitleAttribute title = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(assembly, typeof(AssemblyTitleAttribute));
            return title != null && !string.IsNullOrEmpty(title.Title) ? title.Title : assembly.GetName().Name;
        }

        /// <summary>The module's version, from its assembly.</summary>
        public static string GetAppVersion()
        {
            return typeof(Utility).Assembly.GetName().Version.ToString();
        }

        /// <summary>The culture the current request runs in (the user's).</summary>
        public static CultureInfo GetUserCulture()
        {
            return Thread.CurrentThread.CurrentCulture;
        }

        /// <summary>The doctype the page is rendered with, read from the skin's doctype literal (HTML 4.0 when there is none).</summary>
        public static DocType GetPageDocType(Control control)
        {
            Literal docType = control.Page != null ? control.Page.FindControl("skinDocType") as Literal : null;
            if (docType != null && docType.Text.Contains("XHTML 1.1"))
            {
                return DocType.XHTML11;
            }
            if (docType != null && docType.Text.Contains("XHTML"))
            {
                return DocType.XHTML10;
            }
            return DocType.HTML40;
        }

        /// <summary>The empty script lists a page's generated script is gathered in.</summary>
        public static Dictionary<string, List<string>> GetPageScriptsDictionary()
        {
            Dictionary<string, List<string>> scripts = new Dictionary<string, List<string>>();
            scripts.Add("Declarations", new List<string>());
            scripts.Add("Functions", new List<string>());
            scripts.Add("DocReady", new List<string>());
            scripts.Add("PageLoad", new List<string>());
            scripts.Add("PageLoadEnd", new List<string>());
            return scripts;
        }

        #endregion

        #region Controls

        /// <summary>Makes the control (and the buttons in it) post back in full, e.g. for file uploads.</summary>
        public static void DisableAjax(Control control)
        {
            DotNetNuke.Framework.AJAX.RegisterPostBackControl(control);
            foreach (Control button in GetChildsRecursive(control).Where(c => c is IButtonControl))
            {
                DotNetNuke.Framework.AJAX.RegisterPostBackControl(button);
            }
        }

        /// <summary>All controls below the control, at any depth.</summary>
        public static IEnumerable<Control> GetChildsRecursive(Control control)
        {
            foreach (Control child in control.Controls)
            {
                yield return child;
                foreach (Control grandChild in GetChildsRecursive(child))
                {
                    yield return grandChild;
                }
            }
        }

        /// <summary>Removes the control, and each container it leaves empty, from the control tree.</summary>
        public static void RemoveControlRecursive(Control control)
        {
            Control parent = control.Parent;
            if (parent != null)
            {
                parent.Controls.Remove(control);
                if (parent.Controls.Count == 0)
                {
                    RemoveControlRecursive(parent);
                }
            }
        }

        /// <summary>Localises the grid's column headers from the resource file ("header text" + ".Header").</summary>
        public static void LocalizeGridView(GridView gridView, string resourceFile)
        {
            foreach (DataControlField column in gridView.Columns)
            {
                string text = Localization.GetString(column.HeaderText + ".Header", resourceFile);
                if (!string.IsNullOrEmpty(text))
                {
                    column.HeaderText = text;
                }
            }
        }

        /// <summary>The page, row and column of a designer cell from its "page,row,col" text.</summary>
        public static ControlLocation GetControlLocation(string location)
        {
            return new ControlLocation(location ?? string.Empty);
        }

        #endregion

        #region Session and cookies

        public static void AddSessionItem(string key, object value)
        {
            HttpContext.Current.Session[key] = value;
        }

        public static bool SessionItemExists(string key)
        {
            return HttpContext.Current.Session != null && HttpContext.Current.Session[key] != null;
        }

        public static T GetSessionItem<T>(string key)
        {
            object value = HttpContext.Current.Session[key];
            if (value == null)
            {
                return default(T);
            }
            return value is T ? (T)value : (T)Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture);
        }

        /// <summary>Sets a cookie; DateTime.MinValue makes it a session cookie.</summary>
        public static void SetCookie(string name, string value, DateTime expires)
        {
            HttpCookie cookie = new HttpCookie(name, value);
            if (expires != DateTime.MinValue)
            {
                cookie.Expires = expires;
            }
            HttpContext.Current.Response.Cookies.Set(cookie);
        }

        /// <summary>The value of the request's cookie, or null when there is none.</summary>
        public static string GetCookieValue(string name)
        {
            HttpCookie cookie = HttpContext.Current.Request.Cookies[name];
            return cookie != null ? cookie.Value : null;
        }

        #endregion

        #region Input and names

        /// <summary>Removes scripting from user input, and all markup unless markup is allowed.</summary>
        public static string CleanInput(string value, bool allowMarkup)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value ?? string.Empty;
            }
            value = Regex.Replace(value, @"<script[^>]*>.*?</script\s*>", string.Empty, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (allowMarkup)
            {
                value = Regex.Replace(value, @"\son\w+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", string.Empty, RegexOptions.IgnoreCase);
                value = Regex.Replace(value, @"(javascript|vbscript)\s*:", string.Empty, RegexOptions.IgnoreCase);
            }
            else
            {
                value = Regex.Replace(value, @"<[^>]*>", string.Empty);
            }
            return value;
        }

        /// <summary>Removes all markup and scripting from user input.</summary>
        public static string CleanInputAll(string value)
        {
            return CleanInput(value, false);
        }

        /// <summary>A name usable as a control ID or XML element name: each character other than a letter, digit or "_" becomes "_".</summary>
        public static string GetValidControlID(string value)
        {
            return string.IsNullOrEmpty(value) ? string.Empty : Regex.Replace(value.Trim(), @"[^\w]", "_");
        }

        /// <summary>A database column name made from a field label.</summary>
        public static string GetValidDbFieldName(string value)
        {
            return GetValidControlID(value);
        }

        /// <summary>A text made safe as an XML element name, as the results XML names its fields.</summary>
        public static string GetValidXmlSafeString(string value)
        {
            return GetValidControlID(value);
        }

        public static bool ValidateEmailAddressFormat(string email)
        {
            return !string.IsNullOrEmpty(email) && Regex.IsMatch(email, @"^[^@\s]+@[^@\s]+\.[^@\s]+$");
        }

        /// <summary>True for an absolute http or https address.</summary>
        public static bool IsValidWebAddress(string url)
        {
            Uri uri;
            return Uri.TryCreate(url, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
        }

        /// <summary>The address a download link points to, for plain-text mail (the text itself when it holds no link).</summary>
        public static string GetTextModeUrl(string value)
        {
            Match link = Regex.Match(value ?? string.Empty, @"href\s*=\s*[""']([^""']*)[""']", RegexOptions.IgnoreCase);
            if (!link.Success)
            {
                return value;
            }
            string url = HttpUtility.HtmlDecode(link.Groups[1].Value);
            if (url.StartsWith("/") && HttpContext.Current != null)
            {
                url = HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority) + url;
            }
            return url;
        }

        #endregion

        #region XML

        public static string XmlSerialize<T>(T value)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(T));
            XmlSerializerNamespaces namespaces = new XmlSerializerNamespaces();
            namespaces.Add(string.Empty, string.Empty);
            StringBuilder sb = new StringBuilder();
            using (XmlWriter writer = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                serializer.Serialize(writer, value, namespaces);
            }
            return sb.ToString();
        }

        public static T XmlDeserialize<T>(string xml)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(T));
            using (XmlReader reader = XmlReader.Create(new StringReader(xml), new XmlReaderSettings { XmlResolver = null, DtdProcessing = DtdProcessing.Prohibit }))
            {
                return (T)serializer.Deserialize(reader);
            }
        }

        public static void AddAttribute(XDocument xDoc, XElement element, string name, string value)
        {
            element.SetAttributeValue(name, value);
        }

        public static XElement AddElement(XDocument xDoc, XElement parent, string name, string value)
        {
            XElement element = new XElement(name, value);
            parent.Add(element);
            return element;
        }

        /// <summary>The values of the nodes, comma separated.</summary>
        public static string GetCsvFromNodeList(IEnumerable<XElement> nodes)
        {
            return string.Join(",", nodes.Select(n => n.Value));
        }

        /// <summary>
        /// Page data of old forms kept a field's label as a Label attribute or as plain text:
        /// each control gets its label as a Label element holding CDATA.
        /// </summary>
        public static string FixLegacyLabels(string formDefinition)
        {
            XDocument xDoc;
            try
            {
                xDoc = XDocument.Parse(formDefinition);
            }
            catch (XmlException)
            {
                return formDefinition;
            }
            foreach (XElement control in xDoc.Descendants("Control"))
            {
                XElement label = control.Element("Label");
                XAttribute labelAttribute = control.Attribute("Label");
                string text = label != null ? label.Value : (labelAttribute != null ? labelAttribute.Value : null);
                if (text == null)
                {
                    continue;
                }
                if (label == null)
                {
                    control.Add(new XElement("Label", new XCData(text)));
                }
                else if (!(label.FirstNode is XCData))
                {
                    label.ReplaceNodes(new XCData(text));
                }
            }
            return xDoc.ToString();
        }

        #endregion

        #region Encryption

        /// <summary>Encrypts a stored value (AES, key from the host's machineKey); empty stays empty.</summary>
        public static string EncryptString(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            using (Aes aes = Aes.Create())
            {
                aes.Key = GetEncryptionKey();
                aes.GenerateIV();
                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] plain = Encoding.UTF8.GetBytes(value);
                    byte[] cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length);
                    return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray());
                }
            }
        }

        /// <summary>Decrypts a value made by EncryptString; a value that is not one (plain or empty) is returned as it is.</summary>
        public static string DecryptString(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            try
            {
                byte[] data = Convert.FromBase64String(value);
                if (data.Length < 32 || data.Length % 16 != 0)
                {
                    return value;
                }
                using (Aes aes = Aes.Create())
                {
                    aes.Key = GetEncryptionKey();
                    aes.IV = data.Take(16).ToArray();
                    using (ICryptoTransform decryptor = aes.CreateDecryptor())
                    {
                        return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16));
                    }
                }
            }
            catch (FormatException)
            {
                return value;
            }
            catch (CryptographicException)
            {
                return value;
            }
        }

        private static byte[] GetEncryptionKey()
        {
            MachineKeySection machineKey = (MachineKeySection)WebConfigurationManager.GetSection("system.web/machineKey");
            using (SHA256 sha = SHA256.Create())
            {
                return sha.ComputeHash(Encoding.UTF8.GetBytes(machineKey.DecryptionKey));
            }
        }

        #endregion
    }
}
