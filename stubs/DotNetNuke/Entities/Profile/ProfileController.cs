// Stand-in for the CMS host's API: the profile properties a portal defines for its users (the host's usual set).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace DotNetNuke.Entities.Profile
{
    public class ProfilePropertyDefinition
    {
        public int PortalId { get; set; }
        public string PropertyCategory { get; set; }
        public string PropertyName { get; set; }
        public string PropertyValue { get; set; }
        public int ViewOrder { get; set; }
    }

    public class ProfilePropertyDefinitionCollection : Collection<ProfilePropertyDefinition>
    {
        /// <summary>The property with this name (case ignored), or null.</summary>
        public ProfilePropertyDefinition GetByName(string name)
        {
            foreach (ProfilePropertyDefinition definition in this)
            {
                if (string.Equals(definition.PropertyName, name, StringComparison.OrdinalIgnoreCase)) return definition;
            }
            return null;
        }

        /// <summary>Sorts the properties by ViewOrder (stable).</summary>
        public void Sort()
        {
            var sorted = new List<ProfilePropertyDefinition>(this);
            var positions = new Dictionary<ProfilePropertyDefinition, int>();
            for (int i = 0; i < sorted.Count; i++) positions[sorted[i]] = i;
            sorted.Sort((a, b) => a.ViewOrder != b.ViewOrder ? a.ViewOrder.CompareTo(b.ViewOrder) : positions[a].CompareTo(positions[b]));
            Clear();
            foreach (ProfilePropertyDefinition definition in sorted) Add(definition);
        }
    }

    public class ProfileController
    {
        private static readonly string[,] Definitions =
        {
            { "Name", "Prefix" }, { "Name", "FirstName" }, { "Name", "MiddleName" }, { "Name", "LastName" }, { "Name", "Suffix" },
            { "Address", "Unit" }, { "Address", "Street" }, { "Address", "City" }, { "Address", "Region" },
            { "Address", "Country" }, { "Address", "PostalCode" },
            { "Contact Info", "Telephone" }, { "Contact Info", "Cell" }, { "Contact Info", "Fax" },
            { "Contact Info", "Website" }, { "Contact Info", "IM" },
            { "About Me", "Biography" },
            { "Preferences", "PreferredTimeZone" }, { "Preferences", "PreferredLocale" }
        };

        /// <summary>
        /// Unlike the host, which reads each portal's own definitions from its database, this stub
        /// returns the same fixed list for every portal id, with only category, name, view order
        /// and portal id set.
        /// </summary>
        public static ProfilePropertyDefinitionCollection GetPropertyDefinitionsByPortal(int portalId)
        {
            var definitions = new ProfilePropertyDefinitionCollection();
            for (int i = 0; i < Definitions.GetLength(0); i++)
            {
                definitions.Add(new ProfilePropertyDefinition
                {
                    PortalId = portalId,
                    PropertyCategory = Definitions[i, 0],
                    PropertyName = Definitions[i, 1],
                    ViewOrder = (i + 1) * 2
                });
            }
            return definitions;
        }
    }
}
