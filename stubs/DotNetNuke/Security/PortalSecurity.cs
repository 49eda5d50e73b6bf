// Stand-in for the CMS host's API: the current user's roles, and the access levels a module checks.
using System.Web;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Security
{
    public class PortalSecurity
    {
        /// <summary>Whether the signed-in user is in the role ("All Users" and "Unauthenticated Users" as the host means them).</summary>
        public static bool IsInRole(string role)
        {
            if (role == "All Users") return true;
            HttpContext context = HttpContext.Current;
            bool signedIn = context != null && context.User != null && context.User.Identity.IsAuthenticated;
            if (role == "Unauthenticated Users") return !signedIn;
            return signedIn && UserController.GetCurrentUserInfo().IsInRole(role);
        }
    }

    public enum SecurityAccessLevel
    {
        View = 0,
        Edit = 1,
        Admin = 2
    }
}
