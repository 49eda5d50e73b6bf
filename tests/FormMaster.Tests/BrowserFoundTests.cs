using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // Faults first seen in a browser that show in the HTML the host sends.
    public class BrowserFoundTests
    {
        // A field is edited after a post back (Add): its token link calls the insert script and the designer's
        // popups are styled, so the page after a post back still writes both.
        [Fact]
        public void DesignerPageAfterPostBackHasTheInsertScriptAndEditStyles()
        {
            WebClientSession admin;
            HostPage designer = OpenDesigner(out admin);

            HostPage field = admin.PostBack(designer, "__EVENTTARGET", "FormDispatcher$FormMasterEdit$cmdAdd1_1", "__EVENTARGUMENT", "").AssertServed();

            Assert.Contains("return PELNEREL_InsertAtCursor(", field.Html);
            Assert.Contains("function PELNEREL_InsertAtCursor(", field.Html);
            Assert.Contains(".cellHoverON", field.Html);
        }

        // Enter in a text box of the designer submits the form with its first submit button: the hidden row and
        // column manager's Apply would insert or delete rows again at the last place the manager was used.
        [Fact]
        public void DesignerHasNoSubmitButtonForEnterToFire()
        {
            WebClientSession admin;
            HostPage designer = OpenDesigner(out admin);

            Assert.Contains("cmdInsDelRowCol", designer.Html);
            Assert.DoesNotContain("type=\"submit\"", designer.Html);
        }

        // Chrome, Edge and Safari name Safari in their User-Agent, for which the console sets ClientTarget "uplevel":
        // its screens still validate in the browser (Mono took the alias for the User-Agent itself, a downlevel one).
        [Fact]
        public void SafariBasedBrowserGetsClientSideValidation()
        {
            WebClientSession admin;
            OpenDesigner(out admin);
            admin.UserAgent = "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/131.0.0.0 Safari/537.36";

            HostPage rules = admin.Get(WebClientSession.ModuleUrl(_moduleId, "Dispatcher", "mctl=rules")).AssertServed();

            Assert.Contains("WebForm_OnSubmit", rules.Html);
            Assert.Contains("RequiredFieldValidatorEvaluateIsValid", rules.Html);
        }

        private int _moduleId;

        private HostPage OpenDesigner(out WebClientSession admin)
        {
            int moduleId = _moduleId = Site.NewModuleId();
            admin = WebClientSession.SignIn("admin", "admin");
            HostPage console = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher")).AssertServed();
            admin.PostBack(console, console.NameOf("btnCreateForm"), "Create Form").AssertServed();
            return admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=edit")).AssertServed();
        }
    }
}
