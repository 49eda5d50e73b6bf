// Stand-in for the CMS host's API: Globals, the host's URLs and small helpers the module calls.
using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Xml;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Common
{
    public static class Globals
    {
        /// <summary>The application's virtual path without a trailing slash ("" at the site root).</summary>
        public static string ApplicationPath
        {
            get
            {
                string path = HttpRuntime.AppDomainAppVirtualPath;
                if (path == null && HttpContext.Current != null) path = HttpContext.Current.Request.ApplicationPath;
                return path == null || path == "/" ? "" : path.TrimEnd('/');
            }
        }

        public static string ResolveUrl(string url)
        {
            if (url != null && url.StartsWith("~")) return ApplicationPath + url.Substring(1);
            return url;
        }

        /// <summary>
        /// The host page's address for a tab, a control key and "name=value" parameters:
        /// {ApplicationPath}/Default.aspx?tabid=N&amp;ctl=KEY&amp;name=value...
        /// </summary>
        public static string NavigateURL(int tabID, string controlKey, params string[] additionalParameters)
        {
            var url = new StringBuilder(ApplicationPath + "/" + HostData.Setting("DotNetNuke.HostPage", "Default.aspx"));
            url.Append("?tabid=").Append(tabID);
            if (!string.IsNullOrEmpty(controlKey)) url.Append("&ctl=").Append(controlKey);
            if (additionalParameters != null)
            {
                foreach (string parameter in additionalParameters)
                {
                    if (!string.IsNullOrEmpty(parameter)) url.Append("&").Append(parameter.Trim());
                }
            }
            return url.ToString();
        }

        /// <summary>Puts the browser's focus on the control when the page loads.</summary>
        public static void SetFormFocus(Control control)
        {
            if (control == null || control.Page == null) return;
            control.Page.ClientScript.RegisterStartupScript(typeof(Globals), "SetFormFocus",
                "var __focus=document.getElementById('" + control.ClientID + "');if(__focus&&__focus.focus){try{__focus.focus();}catch(e){}}", true);
        }

        /// <summary>The node at xpath in the XML content, or null.</summary>
        public static XmlNode GetContent(string content, string elementName)
        {
            var doc = new XmlDocument();
            doc.LoadXml(content);
            return doc.SelectSingleNode(elementName);
        }

        /// <summary>Copies the reader's rows into a table (columns by name and type) and closes the reader.</summary>
        public static DataTable ConvertDataReaderToDataTable(IDataReader reader)
        {
            var table = new DataTable();
            try
            {
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    table.Columns.Add(reader.GetName(i), reader.GetFieldType(i));
                }
                var values = new object[reader.FieldCount];
                while (reader.Read())
                {
                    reader.GetValues(values);
                    table.Rows.Add(values);
                }
            }
            finally
            {
                reader.Close();
            }
            return table;
        }

        /// <summary>The version of the host's database schema (a host setting; the host's own version by default).</summary>
        public static Version DataBaseVersion
        {
            get { return new Version(HostData.Setting("DotNetNuke.DatabaseVersion", Application.DotNetNukeContext.Current.Application.Version.ToString())); }
        }
    }
}
