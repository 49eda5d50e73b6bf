// Stand-in for the CMS host's API: the host's users.
// Users are defined in web.config appSettings, one key per user:
//   <add key="DotNetNuke.User.admin" value="id=1;password=...;roles=Administrators,Registered Users;email=...;firstname=...;lastname=..."/>
// (also displayname=, superuser=true|false; any other name=value is a profile property, e.g. City=..., Country=...).
// Users created at run time (registration) and roles added to any user are kept in App_Data/DotNetNuke/Users.xml,
// passwords there as salted SHA-256 hashes. The current user is the signed-in identity (HttpContext.User).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Xml.Linq;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Entities.Users
{
    public class UserController
    {
        private const string KeyPrefix = "DotNetNuke.User.";
        private const string DataFile = "Users.xml";

        /// <summary>The signed-in user, or a user with UserID -1 when nobody is signed in.</summary>
        public static UserInfo GetCurrentUserInfo()
        {
            HttpContext context = HttpContext.Current;
            if (context != null && context.User != null && context.User.Identity.IsAuthenticated)
            {
                UserInfo user = GetUserByName(Portals.PortalSettings.Current.PortalId, context.User.Identity.Name);
                if (user != null) return user;
            }
            return new UserInfo();
        }

        public static UserInfo GetUserByName(int portalId, string username)
        {
            return GetUsers(portalId).FirstOrDefault(u => string.Equals(u.Username, username, StringComparison.OrdinalIgnoreCase));
        }

        public UserInfo GetUser(int portalId, int userId)
        {
            return GetUsers(portalId).FirstOrDefault(u => u.UserID == userId);
        }

        /// <summary>Registers a new user with user.Membership.Password, its profile properties and roles.</summary>
        public static UserCreateStatus CreateUser(ref UserInfo user)
        {
            // This stub checks only a non-empty name without ';', '=' or ',', a non-empty password
            // and a unique name. The host creates users through its membership provider, which can
            // also reject a short password or a duplicate e-mail.
            if (string.IsNullOrEmpty(user.Username) || user.Username.IndexOfAny(new[] { ';', '=', ',' }) >= 0)
                return UserCreateStatus.InvalidUserName;
            if (string.IsNullOrEmpty(user.Membership.Password)) return UserCreateStatus.InvalidPassword;
            if (GetUserByName(user.PortalID, user.Username) != null) return UserCreateStatus.DuplicateUserName;

            // The new id is one more than the highest id of any user, from config or file (ids 1,
            // 2 and 5 give 6), or 1 when there are none; in the host the database assigns it.
            int id = GetUsers(user.PortalID).Select(u => u.UserID).DefaultIfEmpty(0).Max() + 1;
            UserInfo newUser = user;
            string salt = Guid.NewGuid().ToString("N");
            HostData.WithFile(DataFile, "users", true, doc =>
            {
                var element = new XElement("user",
                    new XAttribute("id", id),
                    new XAttribute("username", newUser.Username),
                    new XAttribute("salt", salt),
                    new XAttribute("password", Hash(salt, newUser.Membership.Password)),
                    new XAttribute("email", newUser.Email ?? ""),
                    new XAttribute("firstname", newUser.FirstName ?? ""),
                    new XAttribute("lastname", newUser.LastName ?? ""),
                    new XAttribute("displayname", newUser.DisplayName ?? ""));
                foreach (string role in newUser.Roles ?? new string[0])
                {
                    element.Add(new XElement("role", role));
                }
                foreach (KeyValuePair<string, string> property in newUser.Profile.Properties)
                {
                    element.Add(new XElement("profile", new XAttribute("name", property.Key), property.Value));
                }
                doc.Root.Add(element);
                return true;
            });
            user.UserID = id;
            return UserCreateStatus.Success;
        }

        /// <summary>Whether the name and password are those of a user of the host.</summary>
        internal static bool ValidateUser(string username, string password)
        {
            if (string.IsNullOrEmpty(username) || password == null) return false;
            foreach (string key in ConfigurationManager.AppSettings.AllKeys)
            {
                if (key.StartsWith(KeyPrefix) && string.Equals(key.Substring(KeyPrefix.Length), username, StringComparison.OrdinalIgnoreCase))
                {
                    string configured;
                    return ParseConfigured(ConfigurationManager.AppSettings[key]).TryGetValue("password", out configured)
                        && configured == password;
                }
            }
            return HostData.WithFile(DataFile, "users", false, doc => doc.Root.Elements("user").Any(u =>
                string.Equals((string)u.Attribute("username"), username, StringComparison.OrdinalIgnoreCase)
                && (string)u.Attribute("password") == Hash((string)u.Attribute("salt"), password)));
        }

        /// <summary>Adds a role to a user (kept in Users.xml).</summary>
        internal static void AddRole(int userId, string roleName)
        {
            HostData.WithFile(DataFile, "users", true, doc =>
            {
                if (!doc.Root.Elements("userRole").Any(r => (int)r.Attribute("userId") == userId && (string)r.Attribute("role") == roleName))
                    doc.Root.Add(new XElement("userRole", new XAttribute("userId", userId), new XAttribute("role", roleName)));
                return true;
            });
        }

        internal static List<UserInfo> GetUsers(int portalId)
        {
            var users = new List<UserInfo>();
            int position = 0;
            foreach (string key in ConfigurationManager.AppSettings.AllKeys)
            {
                if (!key.StartsWith(KeyPrefix)) continue;
                position++;
                Dictionary<string, string> values = ParseConfigured(ConfigurationManager.AppSettings[key]);
                var user = new UserInfo { PortalID = portalId, Username = key.Substring(KeyPrefix.Length) };
                string value;
                // A config user without id= gets its position among the DotNetNuke.User. keys (the
                // third such key gives 3). Inserting a key earlier renumbers the later users, and
                // a position can equal another user's explicit id.
                user.UserID = values.TryGetValue("id", out value) ? int.Parse(value) : position;
                user.Email = values.TryGetValue("email", out value) ? value : "";
                user.FirstName = values.TryGetValue("firstname", out value) ? value : "";
                user.LastName = values.TryGetValue("lastname", out value) ? value : "";
                if (values.TryGetValue("displayname", out value)) user.DisplayName = value;
                user.IsSuperUser = values.TryGetValue("superuser", out value) && value.Equals("true", StringComparison.OrdinalIgnoreCase);
                user.Roles = values.TryGetValue("roles", out value)
                    ? value.Split(',').Select(r => r.Trim()).Where(r => r != "").ToArray() : new string[0];
                foreach (KeyValuePair<string, string> pair in values)
                {
                    if (!new[] { "id", "password", "email", "firstname", "lastname", "displayname", "superuser", "roles" }
                        .Contains(pair.Key.ToLowerInvariant()))
                        user.Profile.SetProfileProperty(pair.Key, pair.Value);
                }
                users.Add(user);
            }

            HostData.WithFile(DataFile, "users", false, doc =>
            {
                foreach (XElement element in doc.Root.Elements("user"))
                {
                    var user = new UserInfo
                    {
                        PortalID = portalId,
                        UserID = (int)element.Attribute("id"),
                        Username = (string)element.Attribute("username"),
                        Email = (string)element.Attribute("email") ?? "",
                        FirstName = (string)element.Attribute("firstname") ?? "",
                        LastName = (string)element.Attribute("lastname") ?? "",
                        DisplayName = (string)element.Attribute("displayname"),
                        Roles = element.Elements("role").Select(r => r.Value).ToArray()
                    };
                    foreach (XElement property in element.Elements("profile"))
                    {
                        user.Profile.SetProfileProperty((string)property.Attribute("name"), property.Value);
                    }
                    users.Add(user);
                }
                foreach (XElement userRole in doc.Root.Elements("userRole"))
                {
                    UserInfo user = users.FirstOrDefault(u => u.UserID == (int)userRole.Attribute("userId"));
                    string role = (string)userRole.Attribute("role");
                    if (user != null && !user.Roles.Contains(role)) user.Roles = user.Roles.Concat(new[] { role }).ToArray();
                }
                return true;
            });
            return users;
        }

        private static Dictionary<string, string> ParseConfigured(string value)
        {
            var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string part in (value ?? "").Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0) values[part.Substring(0, eq).Trim()] = part.Substring(eq + 1).Trim();
            }
            return values;
        }

        private static string Hash(string salt, string password)
        {
            using (var sha = SHA256.Create())
            {
                return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(salt + password)));
            }
        }
    }
}
