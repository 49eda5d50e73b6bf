using System;
using System.IO;
using System.Web;
using System.Web.Configuration;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Application;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;

namespace VelsaLia.Host
{
    /// <summary>
    /// The host's page: Default.aspx?tabid=N&amp;mid=N&amp;ctl=KEY loads the module control that the module manifest
    /// names for the control key (none: the view control) into the page, as module mid on tab tabid. A control of
    /// another type than View needs that access level; without it the visitor is sent to the sign-in page.
    /// ctl=ExportModule and ctl=ImportModule are the host's own screens (for the administrator): the module's content
    /// as the manifest's business controller exports it (IPortable.ExportModule), and such content imported into it.
    /// </summary>
    public class DefaultPage : Page
    {
        protected HyperLink hlLogin;
        protected PlaceHolder ContentPane;

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            int tabId = QueryId("tabid");
            int moduleId = QueryId("mid");
            string controlKey = Request.QueryString["ctl"] ?? "";

            UserInfo user = UserController.GetCurrentUserInfo();
            hlLogin.Text = user.UserID > 0 ? "Signed in as " + user.Username : "Sign in";
            hlLogin.NavigateUrl = "Login.aspx?ReturnUrl=" + HttpUtility.UrlEncode(Request.RawUrl);

            ModuleInfo module = new ModuleController().GetModule(moduleId, tabId);
            bool portable = controlKey == "ExportModule" || controlKey == "ImportModule";
            ModuleControlInfo control = module == null ? null : portable ? new ModuleControlInfo { ControlType = "Admin" }
                : ModuleControlController.GetModuleControlByControlKey(controlKey, module.ModuleDefID);
            if (control == null || !portable && !File.Exists(Server.MapPath("~/" + control.ControlSrc)))
            {
                Response.StatusCode = 404;
                Response.Write(HttpUtility.HtmlEncode("No module control for mid=" + moduleId + " and ctl=" + controlKey));
                Response.End();
                return;
            }

            SecurityAccessLevel level;
            if (!Enum.TryParse(control.ControlType, true, out level)) level = SecurityAccessLevel.Edit;
            if (!ModulePermissionController.HasModuleAccess(level, "EDIT", module))
            {
                Response.Redirect(FormsAuthentication.LoginUrl + "?ReturnUrl=" + HttpUtility.UrlEncode(Request.RawUrl), true);
                return;
            }
            if (portable)
            {
                AddPortable(module, controlKey == "ImportModule");
                return;
            }

            PortalModuleBase moduleControl = (PortalModuleBase)LoadControl("~/" + control.ControlSrc);
            moduleControl.ID = Path.GetFileNameWithoutExtension(control.ControlSrc);
            moduleControl.ModuleConfiguration = module;
            // A ClientTarget alias (the console sets "uplevel" for Safari-based browsers) stands for its user agent
            // in the clientTarget section; Mono takes the alias itself as the user agent, which is downlevel.
            ClientTargetSection targets = (ClientTargetSection)WebConfigurationManager.GetSection("system.web/clientTarget");
            if (ClientTarget != "" && targets.ClientTargets[ClientTarget] != null) ClientTarget = targets.ClientTargets[ClientTarget].UserAgent;
            ContentPane.Controls.Add(moduleControl);
        }

        // Export shows the content in a text box; import takes it from one (with the host's version and the user's id).
        private void AddPortable(ModuleInfo module, bool import)
        {
            IPortable controller = (IPortable)Activator.CreateInstance(Type.GetType(
                ModuleControlController.GetBusinessControllerClass(module.ModuleDefID), true));
            TextBox content = new TextBox { ID = "txtContent", TextMode = TextBoxMode.MultiLine, Rows = 20, Columns = 100,
                Text = import ? "" : controller.ExportModule(module.ModuleID) };
            ContentPane.Controls.Add(content);
            if (!import) return;
            Button cmdImport = new Button { ID = "cmdImport", Text = "Import" };
            Label lblMessage = new Label { EnableViewState = false };
            cmdImport.Click += (sender, e) =>
            {
                controller.ImportModule(module.ModuleID, content.Text, DotNetNukeContext.Current.Application.Version.ToString(),
                    UserController.GetCurrentUserInfo().UserID);
                lblMessage.Text = "Imported into module " + module.ModuleID + ".";
            };
            ContentPane.Controls.Add(cmdImport);
            ContentPane.Controls.Add(lblMessage);
        }

        // Mono's writer indents the text of a <textarea> after its opening newline, so a browser would post the
        // tabs back as part of the value; without indentation the markup is as .NET writes it.
        protected override HtmlTextWriter CreateHtmlTextWriter(TextWriter tw)
        {
            return new HtmlTextWriter(tw, string.Empty);
        }

        private int QueryId(string name)
        {
            int id;
            return int.TryParse(Request.QueryString[name], out id) ? id : 1;
        }
    }
}
