// Stand-in for the CMS host's API: the host's exception handling. An exception is written to the host's log
// (App_Data/DotNetNuke/EventLog.txt); a module's load error is also shown in the page as a module message.
using System;
using System.Diagnostics;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;

namespace DotNetNuke.Services.Exceptions
{
    public class Exceptions
    {
        public static void LogException(Exception exc)
        {
            Trace.TraceError(exc.ToString());
            HostData.AppendLog(exc.ToString());
        }

        public static void ProcessModuleLoadException(PortalModuleBase ctrl, Exception exc)
        {
            LogException(exc);
            Skin.AddModuleMessage(ctrl, "An error has occurred. " + System.Web.HttpUtility.HtmlEncode(exc.Message),
                ModuleMessage.ModuleMessageType.RedError);
        }
    }
}
