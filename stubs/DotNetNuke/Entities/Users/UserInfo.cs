// Stand-in for the CMS host's API: a user of the host, the user's profile properties and membership.
using System;
using System.Collections.Generic;
using System.Linq;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Entities.Users
{
    public class UserInfo
    {
        public UserInfo()
        {
            UserID = Null.NullInteger;
            Username = "";
            FirstName = "";
            LastName = "";
            Email = "";
            Roles = new string[0];
            Profile = new UserProfile();
            Membership = new UserMembership();
        }

        public int UserID { get; set; }
        public int PortalID { get; set; }
        public string Username { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string Email { get; set; }
        public bool IsSuperUser { get; set; }
        /// <summary>The names of the user's roles.</summary>
        public string[] Roles { get; set; }
        public UserProfile Profile { get; set; }
        public UserMembership Membership { get; set; }

        private string _displayName;

        public string DisplayName
        {
            // With no display name set, this stub joins first and last name (first "X", last ""
            // gives "X"); the host returns DisplayName as stored, without this fallback.
            get { return string.IsNullOrEmpty(_displayName) ? (FirstName + " " + LastName).Trim() : _displayName; }
            set { _displayName = value; }
        }

        public bool IsInRole(string role)
        {
            if (IsSuperUser || role == "All Users") return true;
            if (UserID == Null.NullInteger) return role == "Unauthenticated Users";
            if (role == "[" + UserID + "]") return true;
            return Roles != null && Roles.Contains(role);
        }
    }

    /// <summary>The user's password (only when a user is created) and approval.</summary>
    public class UserMembership
    {
        public UserMembership()
        {
            Approved = true;
        }

        public string Password { get; set; }
        public bool Approved { get; set; }
    }

    /// <summary>The user's profile: named properties (names case-insensitive), "" when unset.</summary>
    public class UserProfile
    {
        private readonly Dictionary<string, string> _properties = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        internal IDictionary<string, string> Properties
        {
            get { return _properties; }
        }

        public string GetPropertyValue(string propName)
        {
            string value;
            return propName != null && _properties.TryGetValue(propName, out value) ? value : Null.NullString;
        }

        public void SetProfileProperty(string propName, string propValue)
        {
            _properties[propName] = propValue ?? "";
        }

        public string Cell { get { return GetPropertyValue("Cell"); } set { SetProfileProperty("Cell", value); } }
        public string City { get { return GetPropertyValue("City"); } set { SetProfileProperty("City", value); } }
        public string Country { get { return GetPropertyValue("Country"); } set { SetProfileProperty("Country", value); } }
        public string Fax { get { return GetPropertyValue("Fax"); } set { SetProfileProperty("Fax", value); } }
        public string IM { get { return GetPropertyValue("IM"); } set { SetProfileProperty("IM", value); } }
        public string PostalCode { get { return GetPropertyValue("PostalCode"); } set { SetProfileProperty("PostalCode", value); } }
        public string Region { get { return GetPropertyValue("Region"); } set { SetProfileProperty("Region", value); } }
        public string Street { get { return GetPropertyValue("Street"); } set { SetProfileProperty("Street", value); } }
        public string Telephone { get { return GetPropertyValue("Telephone"); } set { SetProfileProperty("Telephone", value); } }
        public string Unit { get { return GetPropertyValue("Unit"); } set { SetProfileProperty("Unit", value); } }
        public string Website { get { return GetPropertyValue("Website"); } set { SetProfileProperty("Website", value); } }

        /// <summary>The user's time zone: property "PreferredTimeZone" (a time zone id), else the server's.</summary>
        public TimeZoneInfo PreferredTimeZone
        {
            get
            {
                string id = GetPropertyValue("PreferredTimeZone");
                if (id != "")
                {
                    try
                    {
                        return TimeZoneInfo.FindSystemTimeZoneById(id);
                    }
                    catch (TimeZoneNotFoundException)
                    {
                    }
                }
                return TimeZoneInfo.Local;
            }
        }
    }

    /// <summary>
    /// This stub's enum has only these four members. The host's has more outcomes, among them
    /// DuplicateEmail and InvalidEmail, so code that switches on it can meet values not listed
    /// here.
    /// </summary>
    public enum UserCreateStatus
    {
        Success = 0,
        DuplicateUserName = 1,
        InvalidUserName = 2,
        InvalidPassword = 3
    }
}
