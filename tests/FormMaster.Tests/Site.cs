using System;
using System.Data;
using System.IO;
using System.Security.Principal;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster.Tests
{
    // What the tests share: module ids of their own, the request the module's code expects, and forms made
    // through the module's FormController (deleting a form deletes its pages and posts with it, not its files).
    internal static class Site
    {
        // The module's folder as its controls name it (PortalModuleBase.ControlPath).
        public const string ModulePath = "~/DesktopModules/VelsaLia_FormMaster/";

        // Outside a web server Mono's System.Web knows no application root: once it has started (a request, the
        // cache) it reads the configuration from the root's Web.config, and with HttpContext.Current set it fails
        // to map paths. So the test folder stands for the site's root (virtual "/"), with Web.config in it; the
        // last key only makes the configuration look for that file (HostingEnvironment.IsHosted stays false).
        static Site()
        {
            AppDomain.CurrentDomain.SetData(".appVPath", "/");
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory);
            AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes");
        }

        // Seeded by the time so that a rerun does not meet the forms of an earlier run.
        private static int _lastModuleId = 1000000000 + (int)(DateTime.UtcNow.Ticks / TimeSpan.TicksPerSecond % 10000000) * 100;

        public static int NewModuleId()
        {
            return Interlocked.Increment(ref _lastModuleId);
        }

        // An anonymous visitor's request (FormController reads HttpContext.Current.User when it makes page 1,
        // the report maps its XSLT's path with HttpContext.Current.Server).
        public static void Request()
        {
            HttpContext context = new HttpContext(new SiteRequest());
            context.User = new GenericPrincipal(new GenericIdentity(""), new string[0]);
            HttpContext.Current = context;
        }

        private class SiteRequest : SimpleWorkerRequest
        {
            public SiteRequest()
                : base("/", AppDomain.CurrentDomain.BaseDirectory, "Default.aspx", "", TextWriter.Null)
            {
            }

            public override string MapPath(string path)
            {
                return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path.TrimStart('~', '/').Replace('/', Path.DirectorySeparatorChar));
            }
        }

        public static FormInfo NewForm(int moduleId)
        {
            return new FormInfo
            {
                PortalID = 0,
                ModuleID = moduleId,
                FormName = "Contact",
                FromAddress = "owner@example.com",
                EmailSendAction = FormInfo.SendActions.Always,
                SaveData = true,
                TableColumns = 1,
                TableRows = 1,
                FormDefinition = "",
                CreatedByID = 1
            };
        }

        // Adds a form through the module and returns its controller, loaded as the module loads it.
        public static FormController AddForm(FormInfo form)
        {
            Request();
            new FormController(form.ModuleID).Add(form);
            return new FormController(form.ModuleID);
        }

        public static void DeleteForm(int moduleId)
        {
            FormFileDataController files = new FormFileDataController();
            foreach (DataRow file in files.GetFilesByModuleID(moduleId).Rows)
            {
                files.DeleteFile(Convert.ToInt32(file["FileDataId"]));
            }
            FormController controller = new FormController(moduleId);
            if (controller.FormInfo != null)
            {
                controller.Delete(controller.FormInfo.FormID);
            }
        }

        // Runs a test with a module id of its own and removes that module's form afterwards.
        public static void WithModule(Action<int> test)
        {
            int moduleId = NewModuleId();
            try
            {
                test(moduleId);
            }
            finally
            {
                DeleteForm(moduleId);
            }
        }

        // A stored post as the module writes it (FormDataController.GetFormPostResults).
        public static FormDataInfo NewPost(FormInfo form, string answer)
        {
            return new FormDataInfo
            {
                FormID = form.FormID,
                PortalID = form.PortalID,
                ModuleID = form.ModuleID,
                FormData = "<FormResults Date=\"" + DateTime.Now.ToString("s") + "\"><FormName>" + form.FormName
                    + "</FormName><Submitted_By>Anonymous</Submitted_By><Pages><Page PageNum=\"1\"><Field ID=\"txtName\">"
                    + "<Question>Name</Question><Answers><Answer>" + answer + "</Answer></Answers></Field></Page></Pages>"
                    + "<QParams /><PostParams /></FormResults>",
                CreatedByID = -1
            };
        }

        // A stored upload of the field fileCv, held in the database (content "ZZ"); formDataId -1 is a file no post links.
        public static FormFileDataInfo NewFile(FormInfo form, int formDataId, string name = "cv.txt")
        {
            return new FormFileDataInfo
            {
                FormDataId = formDataId,
                PortalId = form.PortalID,
                ModuleId = form.ModuleID,
                ControlId = "fileCv",
                ContentType = "text/plain",
                ContentLegth = 2,
                OrigFileName = name,
                FileName = name,
                InDB = true,
                FileData = new byte[] { 90, 90 },
                CreatedByID = -1
            };
        }
    }
}
