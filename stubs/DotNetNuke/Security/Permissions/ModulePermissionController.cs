// Stand-in for the CMS host's API: module permissions. Every module grants VIEW to the roles in web.config appSetting
// "DotNetNuke.ModuleViewRoles" (default "All Users") and EDIT to those in "DotNetNuke.ModuleEditRoles"
// (default "Administrators"); superusers and administrators have every permission.
using System.Collections.ObjectModel;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Security.Permissions
{
    public class ModulePermissionInfo
    {
        public string PermissionKey { get; set; }
        public string RoleName { get; set; }
        public int UserID { get; set; }
        public bool AllowAccess { get; set; }
    }

    public class ModulePermissionCollection : Collection<ModulePermissionInfo>
    {
    }

    public class ModulePermissionController
    {
        /// <summary>
        /// Both ids are ignored here, so every module gets the same VIEW and EDIT grants from
        /// web.config, where the host's own controller reads each module's saved permissions.
        /// </summary>
        public static ModulePermissionCollection GetModulePermissions(int moduleId, int tabId)
        {
            var permissions = new ModulePermissionCollection();
            Add(permissions, "VIEW", HostData.Setting("DotNetNuke.ModuleViewRoles", "All Users"));
            Add(permissions, "EDIT", HostData.Setting("DotNetNuke.ModuleEditRoles", "Administrators"));
            return permissions;
        }

        /// <summary>Whether the signed-in user has the access level (permissionKey names the permission for Edit).</summary>
        public static bool HasModuleAccess(SecurityAccessLevel accessLevel, string permissionKey, ModuleInfo moduleConfiguration)
        {
            UserInfo user = UserController.GetCurrentUserInfo();
            if (user.IsSuperUser) return true;
            switch (accessLevel)
            {
                case SecurityAccessLevel.Admin:
                    // The role name is fixed here, where the host checks the portal's configured
                    // administrator role.
                    return user.IsInRole("Administrators");
                case SecurityAccessLevel.View:
                    return HasPermission(user, moduleConfiguration, "VIEW");
                default:
                    return HasPermission(user, moduleConfiguration, string.IsNullOrEmpty(permissionKey) ? "EDIT" : permissionKey.ToUpperInvariant());
            }
        }

        private static bool HasPermission(UserInfo user, ModuleInfo module, string key)
        {
            if (user.IsInRole("Administrators")) return true;
            int moduleId = module == null ? Null.NullInteger : module.ModuleID;
            int tabId = module == null ? Null.NullInteger : module.TabID;
            return GetModulePermissions(moduleId, tabId).Any(p => p.AllowAccess && p.PermissionKey == key
                && ((p.UserID != Null.NullInteger && p.UserID == user.UserID) || (p.RoleName != null && user.IsInRole(p.RoleName))));
        }

        private static void Add(ModulePermissionCollection permissions, string key, string roles)
        {
            foreach (string role in roles.Split(',').Select(r => r.Trim()).Where(r => r != ""))
            {
                permissions.Add(new ModulePermissionInfo
                {
                    PermissionKey = key,
                    RoleName = role,
                    UserID = Null.NullInteger,
                    AllowAccess = true
                });
            }
        }
    }
}
