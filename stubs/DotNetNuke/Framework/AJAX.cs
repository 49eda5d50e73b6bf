// Stand-in for the CMS host's API: the page's ASP.NET AJAX (the ScriptManager the hosting page may hold).
using System.Web;
using System.Web.UI;

namespace DotNetNuke.Framework
{
    public class AJAX
    {
        /// <summary>ASP.NET AJAX is part of the framework the host runs on.</summary>
        public static bool IsInstalled()
        {
            return true;
        }

        /// <summary>Whether the current page has a ScriptManager.</summary>
        public static bool IsEnabled()
        {
            var page = HttpContext.Current == null ? null : HttpContext.Current.Handler as Page;
            return page != null && ScriptManager.GetCurrent(page) != null;
        }

        public static ScriptManager GetScriptManager(Page page)
        {
            return ScriptManager.GetCurrent(page);
        }

        /// <summary>Makes the control post back the whole page when it sits in an UpdatePanel.</summary>
        public static void RegisterPostBackControl(Control control)
        {
            Page page = control.Page ?? (HttpContext.Current == null ? null : HttpContext.Current.Handler as Page);
            ScriptManager manager = page == null ? null : ScriptManager.GetCurrent(page);
            if (manager != null) manager.RegisterPostBackControl(control);
        }
    }
}
