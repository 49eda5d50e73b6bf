using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // The admin console (ctl=Dispatcher) as the administrator opens it in the example host, through HTTP requests.
    public class HostTests
    {
        [Fact]
        public void ConsoleOpensForNewModuleAsAdministratorOnly()
        {
            int moduleId = Site.NewModuleId();
            string console = WebClientSession.ModuleUrl(moduleId, "Dispatcher");

            HostPage anonymous = new WebClientSession().Get(console);
            Assert.EndsWith("/Login.aspx", anonymous.Url.AbsolutePath);

            HostPage page = WebClientSession.SignIn("admin", "admin").Get(console).AssertServed();
            page.NameOf("btnCreateForm");
            Assert.Contains("== false) return false;", page.Html); // cancelling the confirmation cancels the post
            Assert.DoesNotContain("mctl=edit", page.Html);
        }

        [Fact]
        public void CreateFormStoresTheFormAndOpensTheMenu() => Site.WithModule(moduleId =>
        {
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            HostPage page = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher")).AssertServed();
            HostPage after = admin.PostBack(page, page.NameOf("btnCreateForm"), "Create Form").AssertServed();
            Assert.Contains("mctl=edit", after.Html);
            Assert.Contains("mid=" + moduleId, after.Url.Query);
            Assert.DoesNotContain("FormDispatcher$mnuASPMenu", after.Html); // the headings have no URL and do not post back

            // Every screen of the menu opens without an error message, the report too while it has no submissions.
            var screens = new System.Collections.Generic.HashSet<string>();
            foreach (System.Text.RegularExpressions.Match link in System.Text.RegularExpressions.Regex.Matches(after.Html, "mctl=(\\w+)"))
            {
                screens.Add(link.Groups[1].Value);
            }
            Assert.Equal(13, screens.Count);
            foreach (string screen in screens)
            {
                admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=" + screen)).AssertServed();
            }

            Site.Request();
            FormController created = new FormController(moduleId);
            Assert.NotNull(created.FormInfo);
            Assert.Equal(moduleId, created.FormInfo.ModuleID);
            Assert.Equal("New Form", created.FormInfo.FormName);
            Assert.Equal("admin@example.com", created.FormInfo.FromAddress);
            Assert.Equal(1, created.FormInfo.CreatedByID);
            Assert.Equal(1, created.Pages.Count);
        });
    }
}
