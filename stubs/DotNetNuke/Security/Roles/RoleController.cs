// Stand-in for the CMS host's API: the portal's roles. The role names are web.config appSetting "DotNetNuke.Roles"
// (comma-separated, default "Administrators,Registered Users"); a role's id is its position in that list, from 0.
using System;
using System.Collections.Generic;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Security.Roles
{
    public class RoleInfo
    {
        public int RoleID { get; set; }
        public int PortalID { get; set; }
        public string RoleName { get; set; }
    }

    public class RoleController
    {
        /// <summary>The portal's roles, to bind by RoleName (text) and RoleID (value).</summary>
        public List<RoleInfo> GetPortalRoles(int portalId)
        {
            string[] names = HostData.Setting("DotNetNuke.Roles", "Administrators,Registered Users")
                .Split(',').Select(r => r.Trim()).Where(r => r != "").ToArray();
            return names.Select((name, i) => new RoleInfo { RoleID = i, PortalID = portalId, RoleName = name }).ToList();
        }

        public RoleInfo GetRoleByName(int portalId, string roleName)
        {
            return GetPortalRoles(portalId).FirstOrDefault(r => string.Equals(r.RoleName, roleName, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The names of the user's roles, or null when the user is unknown.</summary>
        public string[] GetRolesByUser(int userId, int portalId)
        {
            UserInfo user = new UserController().GetUser(portalId, userId);
            return user == null ? null : user.Roles;
        }

        /// <summary>Puts the user in the role (the host keeps no expiry).</summary>
        public void AddUserRole(int portalId, int userId, int roleId, DateTime expiryDate)
        {
            RoleInfo role = GetPortalRoles(portalId).FirstOrDefault(r => r.RoleID == roleId);
            if (role != null) UserController.AddRole(userId, role.RoleName);
        }
    }
}
