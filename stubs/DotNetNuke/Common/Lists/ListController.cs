// Stand-in for the CMS host's API: the host's lists (Country, Region and lists a module adds).
// Shipped entries come from Lists.xml (embedded); entries added at run time are kept in App_Data/DotNetNuke/Lists.xml.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Xml.Linq;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Common.Lists
{
    public class ListEntryInfo
    {
        public ListEntryInfo()
        {
            PortalID = -1;
            ParentKey = "";
        }

        public int EntryID { get; set; }
        public int PortalID { get; set; }
        public string ListName { get; set; }
        public string ParentKey { get; set; }
        public string Value { get; set; }
        public string Text { get; set; }
        public int SortOrder { get; set; }
    }

    public class ListEntryInfoCollection : Collection<ListEntryInfo>
    {
    }

    public class ListInfo
    {
        public string Name { get; set; }
    }

    public class ListController
    {
        private const string DataFile = "Lists.xml";
        private static XDocument _shipped;

        public int AddListEntry(ListEntryInfo listEntry)
        {
            string parent = listEntry.ParentKey ?? "";
            ListEntryInfo existing = AllEntries().FirstOrDefault(e => e.ListName == listEntry.ListName
                && e.ParentKey == parent && e.Value == listEntry.Value);
            if (existing != null) return existing.EntryID;
            return HostData.WithFile(DataFile, "lists", true, doc =>
            {
                int id = doc.Root.Descendants("entry").Select(e => (int?)e.Attribute("id") ?? 0).DefaultIfEmpty(0).Max() + 1;
                XElement list = doc.Root.Elements("list").FirstOrDefault(l => (string)l.Attribute("name") == listEntry.ListName
                    && ((string)l.Attribute("parent") ?? "") == parent);
                if (list == null)
                {
                    list = new XElement("list", new XAttribute("name", listEntry.ListName), new XAttribute("parent", parent));
                    doc.Root.Add(list);
                }
                // The entry's SortOrder is not stored here: in this stub an added entry takes its
                // order from its place in the file, unlike the host, which keeps the SortOrder it
                // is given.
                list.Add(new XElement("entry", new XAttribute("id", id), new XAttribute("value", listEntry.Value ?? ""),
                    new XAttribute("text", listEntry.Text ?? ""), new XAttribute("portal", listEntry.PortalID)));
                return ShippedCount() + id;
            });
        }

        public ListEntryInfoCollection GetListEntryInfoCollection(string listName)
        {
            return GetListEntryInfoCollection(listName, "");
        }

        public ListEntryInfoCollection GetListEntryInfoCollection(string listName, string parentKey)
        {
            var result = new ListEntryInfoCollection();
            foreach (ListEntryInfo entry in AllEntries())
            {
                if (entry.ListName == listName && (string.IsNullOrEmpty(parentKey) || entry.ParentKey == parentKey))
                    result.Add(entry);
            }
            return result;
        }

        /// <summary>The list's description, or null when the host has no entry in a list of that name.</summary>
        public ListInfo GetListInfo(string listName)
        {
            return AllEntries().Any(e => e.ListName == listName) ? new ListInfo { Name = listName } : null;
        }

        private static XDocument Shipped()
        {
            if (_shipped == null)
            {
                using (var stream = typeof(ListController).Assembly.GetManifestResourceStream("DotNetNuke.Lists.xml"))
                {
                    _shipped = XDocument.Load(stream);
                }
            }
            return _shipped;
        }

        private static int ShippedCount()
        {
            return Shipped().Root.Descendants("entry").Count();
        }

        private static List<ListEntryInfo> AllEntries()
        {
            var entries = new List<ListEntryInfo>();
            int id = 0;
            Read(Shipped(), entries, ref id, false);
            XDocument added = HostData.WithFile(DataFile, "lists", false, doc => new XDocument(doc));
            Read(added, entries, ref id, true);
            return entries;
        }

        private static void Read(XDocument doc, List<ListEntryInfo> entries, ref int id, bool stored)
        {
            int shipped = id;
            foreach (XElement list in doc.Root.Elements("list"))
            {
                int order = 0;
                foreach (XElement e in list.Elements("entry"))
                {
                    id++;
                    entries.Add(new ListEntryInfo
                    {
                        EntryID = stored ? shipped + ((int?)e.Attribute("id") ?? 0) : id,
                        PortalID = (int?)e.Attribute("portal") ?? -1,
                        ListName = (string)list.Attribute("name"),
                        ParentKey = (string)list.Attribute("parent") ?? "",
                        Value = (string)e.Attribute("value"),
                        Text = (string)e.Attribute("text"),
                        SortOrder = order++
                    });
                }
            }
        }
    }
}
