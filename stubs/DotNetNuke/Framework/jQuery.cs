// Stand-in for the CMS host's API: jQuery on the page. The host serves jQuery at the virtual path in web.config
// appSetting "DotNetNuke.jQueryUrl" (default "~/Resources/Shared/Scripts/jquery/jquery.min.js").
using System.Web;
using System.Web.UI;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Framework
{
    public class jQuery
    {
        /// <summary>Adds the host's jQuery script to the current page (once).</summary>
        public static void RequestRegistration()
        {
            var page = HttpContext.Current == null ? null : HttpContext.Current.Handler as Page;
            if (page == null) return;
            string url = Globals.ResolveUrl(HostData.Setting("DotNetNuke.jQueryUrl", "~/Resources/Shared/Scripts/jquery/jquery.min.js"));
            if (!page.ClientScript.IsClientScriptIncludeRegistered(typeof(jQuery), "jQuery"))
                page.ClientScript.RegisterClientScriptInclude(typeof(jQuery), "jQuery", url);
        }
    }
}
