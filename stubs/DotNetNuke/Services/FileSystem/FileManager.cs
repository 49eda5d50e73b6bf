// Stand-in for the CMS host's API: the portal's files. A file is a file under the portal's home directory
// (PortalSettings.HomeDirectory); the host gives each one an id when it first lists it, kept in
// App_Data/DotNetNuke/Files.xml (<files><file id="N" folder="Images/" name="a.png"/></files>).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Services.FileSystem
{
    public interface IFileInfo
    {
        int FileId { get; }
        int PortalId { get; }
        /// <summary>The file's folder relative to the portal's home directory ("" or ending in "/").</summary>
        string Folder { get; }
        string FileName { get; }
    }

    public class FileInfo : IFileInfo
    {
        public int FileId { get; set; }
        public int PortalId { get; set; }
        public string Folder { get; set; }
        public string FileName { get; set; }
    }

    public interface IFileManager
    {
        IFileInfo GetFile(int fileID);
    }

    public class FileManager : IFileManager
    {
        private static readonly FileManager _instance = new FileManager();
        private const string DataFile = "Files.xml";

        public static IFileManager Instance
        {
            get { return _instance; }
        }

        /// <summary>
        /// Only ids already written to Files.xml by GetFiles can be found, so a file that was never
        /// listed gives null here; the host's FileManager looks files up in its own file records.
        /// </summary>
        public IFileInfo GetFile(int fileID)
        {
            return Find(fileID);
        }

        internal static FileInfo Find(int fileId)
        {
            return HostData.WithFile(DataFile, "files", false, doc => doc.Root.Elements("file")
                .Where(f => (int)f.Attribute("id") == fileId).Select(ToFileInfo).FirstOrDefault());
        }

        /// <summary>The portal's files whose extension is in the comma-separated filter (all when it is empty), with their ids.</summary>
        internal static List<FileInfo> GetFiles(string fileFilter)
        {
            string home = PortalSettings.Current.HomeDirectoryMapPath;
            var extensions = (fileFilter ?? "").Split(',').Select(e => e.Trim().TrimStart('.').ToLowerInvariant()).Where(e => e != "").ToList();
            var found = new List<string>();
            if (Directory.Exists(home))
            {
                foreach (string path in Directory.GetFiles(home, "*", SearchOption.AllDirectories))
                {
                    string extension = Path.GetExtension(path).TrimStart('.').ToLowerInvariant();
                    if (extensions.Count == 0 || extensions.Contains(extension))
                        found.Add(path.Substring(home.Length).TrimStart('/', '\\').Replace('\\', '/'));
                }
            }
            found.Sort(StringComparer.OrdinalIgnoreCase);
            return HostData.WithFile(DataFile, "files", true, doc =>
            {
                var files = new List<FileInfo>();
                int next = doc.Root.Elements("file").Select(f => (int)f.Attribute("id")).DefaultIfEmpty(0).Max() + 1;
                foreach (string relative in found)
                {
                    int slash = relative.LastIndexOf('/');
                    string folder = slash < 0 ? "" : relative.Substring(0, slash + 1);
                    string name = relative.Substring(slash + 1);
                    XElement element = doc.Root.Elements("file").FirstOrDefault(f => (string)f.Attribute("folder") == folder && (string)f.Attribute("name") == name);
                    if (element == null)
                    {
                        element = new XElement("file", new XAttribute("id", next++), new XAttribute("folder", folder), new XAttribute("name", name));
                        doc.Root.Add(element);
                    }
                    files.Add(ToFileInfo(element));
                }
                return files;
            });
        }

        private static FileInfo ToFileInfo(XElement element)
        {
            // PortalId is always the current portal's here, because Files.xml stores no portal for
            // a file.
            return new FileInfo
            {
                FileId = (int)element.Attribute("id"),
                PortalId = PortalSettings.Current.PortalId,
                Folder = (string)element.Attribute("folder"),
                FileName = (string)element.Attribute("name")
            };
        }
    }

    public class FileController
    {
        public FileInfo GetFileById(int FileId, int PortalId)
        {
            return FileManager.Find(FileId);
        }
    }
}
