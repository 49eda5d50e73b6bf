// Stand-in for the CMS host's API: where the stand-in keeps its state (module settings, registered users,
// list entries, file ids, log) and how it reads the host's settings (web.config appSettings).
using System;
using System.Configuration;
using System.IO;
using System.Web;
using System.Web.Hosting;
using System.Xml.Linq;

namespace DotNetNuke.Common.Utilities
{
    internal static class HostData
    {
        private static readonly object _lock = new object();

        /// <summary>The host's root folder: the web site's folder when hosted, else the program's folder.</summary>
        internal static string RootPath
        {
            get { return HostingEnvironment.IsHosted ? HttpRuntime.AppDomainAppPath : AppDomain.CurrentDomain.BaseDirectory; }
        }

        /// <summary>
        /// App_Data/DotNetNuke under the root: the stand-in's files. Another program (the tests) shares the host's
        /// files by naming their folder, relative to its root, in appSetting "DotNetNuke.DataFolder".
        /// </summary>
        internal static string DataFolder
        {
            get
            {
                string folder = Path.GetFullPath(Path.Combine(RootPath, Setting("DotNetNuke.DataFolder", Path.Combine("App_Data", "DotNetNuke"))));
                if (!Directory.Exists(folder)) Directory.CreateDirectory(folder);
                return folder;
            }
        }

        internal static string Setting(string key, string defaultValue)
        {
            string value = ConfigurationManager.AppSettings[key];
            return string.IsNullOrEmpty(value) ? defaultValue : value;
        }

        /// <summary>Maps "~/x", "/app/x" or "x" to a file path under the root.</summary>
        internal static string MapPath(string virtualPath)
        {
            if (string.IsNullOrEmpty(virtualPath)) return virtualPath;
            if (Path.IsPathRooted(virtualPath) && File.Exists(virtualPath)) return virtualPath;
            if (HostingEnvironment.IsHosted)
            {
                string vp = virtualPath.StartsWith("~") || virtualPath.StartsWith("/") ? virtualPath : "~/" + virtualPath;
                return HostingEnvironment.MapPath(vp);
            }
            string relative = virtualPath.TrimStart('~').TrimStart('/');
            return Path.Combine(RootPath, relative.Replace('/', Path.DirectorySeparatorChar));
        }

        /// <summary>Runs an action on one of the stand-in's XML files under a lock; saves it when save is true.</summary>
        internal static T WithFile<T>(string fileName, string rootName, bool save, Func<XDocument, T> action)
        {
            lock (_lock)
            {
                string path = Path.Combine(DataFolder, fileName);
                using (FileLock(path + ".lock"))
                {
                    XDocument doc = File.Exists(path) ? XDocument.Load(path) : new XDocument(new XElement(rootName));
                    T result = action(doc);
                    if (save)
                    {
                        string temp = path + ".tmp";
                        doc.Save(temp);
                        if (File.Exists(path)) File.Delete(path);
                        File.Move(temp, path);
                    }
                    return result;
                }
            }
        }

        /// <summary>
        /// Keeps another process that shares the files (the host and its tests) out while one reads or writes a file:
        /// a lock file made exclusively, removed when closed (one left by a process that died is removed after 5 s).
        /// </summary>
        private static IDisposable FileLock(string lockPath)
        {
            for (int tries = 0; ; tries++)
            {
                try
                {
                    return new FileStream(lockPath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose);
                }
                catch (IOException)
                {
                    if (tries == 500) File.Delete(lockPath);
                    System.Threading.Thread.Sleep(10);
                }
            }
        }

        internal static void AppendLog(string text)
        {
            lock (_lock)
            {
                File.AppendAllText(Path.Combine(DataFolder, "EventLog.txt"),
                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + text + Environment.NewLine);
            }
        }
    }
}
