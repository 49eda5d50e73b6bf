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
            int moduleId = Site.NewModuleId();
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            HostPage console = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher")).AssertServed();
            admin.PostBack(console, console.NameOf("btnCreateForm"), "Create Form").AssertServed();
            HostPage designer = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=edit")).AssertServed();

            HostPage field = admin.PostBack(designer, "__EVENTTARGET", "FormDispatcher$FormMasterEdit$cmdAdd1_1", "__EVENTARGUMENT", "").AssertServed();

            Assert.Contains("return PELNEREL_InsertAtCursor(", field.Html);
            Assert.Contains("function PELNEREL_InsertAtCursor(", field.Html);
            Assert.Contains(".cellHoverON", field.Html);
        }
    }
}
