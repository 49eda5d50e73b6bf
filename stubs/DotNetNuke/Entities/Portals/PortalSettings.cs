// Stand-in for the CMS host's API: the one portal of the host. Its settings are web.config appSettings:
// "DotNetNuke.PortalEmail" (default: the first administrator's e-mail) and
// "DotNetNuke.HomeDirectory" (the portal's file folder under the site, default "Portals/0/").
using System.Linq;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Entities.Portals
{
    public class PortalSettings
    {
        public PortalSettings(int portalId)
        {
            PortalId = portalId;
        }

        public static PortalSettings Current
        {
            get { return new PortalSettings(0); }
        }

        public int PortalId { get; private set; }

        /// <summary>The portal's file folder as a virtual path ending in "/" (e.g. "/Portals/0/").</summary>
        public string HomeDirectory
        {
            get { return Globals.ApplicationPath + "/" + HostData.Setting("DotNetNuke.HomeDirectory", "Portals/0/").Trim('/') + "/"; }
        }

        public string HomeDirectoryMapPath
        {
            get { return HostData.MapPath("~/" + HostData.Setting("DotNetNuke.HomeDirectory", "Portals/0/").Trim('/') + "/"); }
        }

        /// <summary>The portal's administrator: the first user (lowest id) in the role "Administrators".</summary>
        public int AdministratorId
        {
            get
            {
                UserInfo admin = Administrator();
                return admin == null ? Null.NullInteger : admin.UserID;
            }
        }

        public string Email
        {
            get
            {
                string email = HostData.Setting("DotNetNuke.PortalEmail", "");
                if (email != "") return email;
                UserInfo admin = Administrator();
                return admin == null ? "" : admin.Email;
            }
        }

        private UserInfo Administrator()
        {
            return UserController.GetUsers(PortalId).Where(u => u.Roles.Contains("Administrators"))
                .OrderBy(u => u.UserID).FirstOrDefault();
        }
    }

    public class PortalController
    {
        public static PortalSettings GetCurrentPortalSettings()
        {
            return PortalSettings.Current;
        }
    }
}
