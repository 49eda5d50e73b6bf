/*
 * Calls the module's endpoints over HTTP: FormHandler.ashx by form posts, Download.aspx by links
 * and FormData.asmx by hand-built SOAP envelopes. The requests come from anonymous, ordinary-user
 * and administrator sessions. Each data test runs inside Site.WithModule, adds a form and posts
 * through the business controllers, then reads them back over HTTP and checks the output or the
 * refusal. Helpers build the download URL with an optional one-day range, switch the web service
 * on and tick one role on its screen, send the SOAP call and collect the Name values of the
 * answer. CascadeForm builds a form with two linked drop-down lists directly in the page's XML.
 */
using System;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // The module's handlers, download page and web service as the browser's scripts, a user's link and a SOAP
    // client call them on the example host; the forms and posts they read are made through the module's classes.
    public class HandlerTests
    {
        /// <summary>
        /// Path of the module's files relative to the host's root, shared by every request here.
        /// </summary>
        private const string Folder = "DesktopModules/VelsaLia_FormMaster/";

        [Fact]
        public void FormHandlerAnswersTheDummyPost()
        {
            // An anonymous form-encoded POST with action=dummy is answered with 200.
            Assert.Equal(200, Post("FormHandler.ashx", "action=dummy").StatusCode);
        }

        [Fact]
        public void FormHandlerAnswersNotFoundToAnythingElse()
        {
            // Any other action is answered with 404. A GET is also answered with 404, even with
            // the dummy action.
            Assert.Equal(404, Post("FormHandler.ashx", "action=submit").StatusCode);
            Assert.Equal(404, new WebClientSession().Get(Folder + "FormHandler.ashx?action=dummy").StatusCode);
        }

        [Fact]
        public void DownloadGivesThePostsAsCsvTabsAndExcel() => Site.WithModule(moduleId =>
        {
            FormInfo form = Site.AddForm(Site.NewForm(moduleId)).FormInfo;
            // The embedded quotes test CSV escaping; the second post tests a non-ASCII letter.
            new FormDataController().Add(Site.NewPost(form, "Ann \"A\""));
            new FormDataController().Add(Site.NewPost(form, "Zoë"));
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");

            string csv = admin.Get(DownloadUrl(moduleId, "csv", form.CreatedDate)).Html;
            // Header plus two posts gives exactly 3 lines, so the output has no trailing line
            // break; one would leave an empty fourth item after Split.
            string[] lines = csv.Split(new[] { "\r\n" }, StringSplitOptions.None);
            Assert.Equal(3, lines.Length);
            Assert.Contains("\"Name\"", lines[0]);
            // CSV doubles quotes inside a quoted value: Ann "A" is written as "Ann ""A""".
            Assert.Contains("\"Ann \"\"A\"\"\"", lines[1]);
            Assert.Contains("\"Zoë\"", lines[2]);
            // Without dates, every post.
            Assert.EndsWith("\tZoë", admin.Get(DownloadUrl(moduleId, "tab", null)).Html);
            // Both Excel types are answered as an HTML table, one cell per value.
            string excel = admin.Get(DownloadUrl(moduleId, "xl7", form.CreatedDate)).Html;
            Assert.Contains("<td>Zoë</td>", excel);
            Assert.Contains("<td>Zoë</td>", admin.Get(DownloadUrl(moduleId, "xl", form.CreatedDate)).Html);
            // Another day's range holds no post.
            Assert.Contains("NoDataAvailable", admin.Get(DownloadUrl(moduleId, "csv", form.CreatedDate.AddDays(-3))).Html);
        });

        [Fact]
        public void DownloadRefusesUsersWithoutEditRights() => Site.WithModule(moduleId =>
        {
            FormInfo form = Site.AddForm(Site.NewForm(moduleId)).FormInfo;
            new FormDataController().Add(Site.NewPost(form, "Secret"));
            // Both a signed-in user without edit rights and an anonymous visitor get the refusal
            // text and none of the data.
            foreach (WebClientSession visitor in new[] { WebClientSession.SignIn("user", "user"), new WebClientSession() })
            {
                HostPage page = visitor.Get(DownloadUrl(moduleId, "csv", form.CreatedDate));
                Assert.Contains("You do not have access to this data.", page.Text());
                Assert.DoesNotContain("Secret", page.Html);
            }
        });

        [Fact]
        public void WebServiceGivesThePostsToUsersInItsRoles() => Site.WithModule(moduleId =>
        {
            FormInfo form = Site.AddForm(Site.NewForm(moduleId)).FormInfo;
            int id = new FormDataController().Add(Site.NewPost(form, "Ann"));
            new FormDataController().Add(Site.NewPost(form, "Bob"));
            // With Registered Users ticked, the user account gets the data.
            EnableService(moduleId, "Registered Users");

            // A FormDataID of 0 returns every post, and a post's ID returns only that post.
            XDocument all = GetFormData(moduleId, "user", "user", 0);
            Assert.Equal(new[] { "Ann", "Bob" }, Names(all));
            Assert.Equal(new[] { "Ann" }, Names(GetFormData(moduleId, "user", "user", id)));
        });

        [Fact]
        public void WebServiceRefusesUsersOutsideItsRolesAndWrongPasswords() => Site.WithModule(moduleId =>
        {
            FormInfo form = Site.AddForm(Site.NewForm(moduleId)).FormInfo;
            new FormDataController().Add(Site.NewPost(form, "Ann"));
            EnableService(moduleId, "Administrators");

            XDocument refused = GetFormData(moduleId, "user", "user", 0);
            // A refusal comes back as a SOAP fault naming the user and module, with no rows.
            Assert.Contains("User user has no access to module " + moduleId, refused.Descendants("faultstring").Single().Value);
            Assert.Empty(Names(refused));
            // A wrong password is answered with the same no-access fault as a missing role.
            Assert.Contains("User admin has no access", GetFormData(moduleId, "admin", "wrong", 0).Descendants("faultstring").Single().Value);
            Assert.Equal(new[] { "Ann" }, Names(GetFormData(moduleId, "admin", "admin", 0)));
            // The module is of portal 0: asked for as a module of portal 1, it is refused.
            Assert.Contains("User admin has no access", GetFormData(moduleId, "admin", "admin", 0, 1).Descendants("faultstring").Single().Value);
            // A role whose name only ends with the user's role gives no access.
            FormSettings settings = Utility.GetFormSettings(moduleId);
            settings.WsAccessRoles = "Unregistered Users";
            Utility.SaveFormSettings(moduleId, settings);
            Assert.Contains("User user has no access", GetFormData(moduleId, "user", "user", 0).Descendants("faultstring").Single().Value);
        });

        // A form with two lists: Country lists the items of the region chosen in Region (the designer's cascading
        // list: the child names its parent, the parent its child, each child item has the parent's value as category).
        internal static string CascadeForm(int moduleId)
        {
            FormInfo form = Site.NewForm(moduleId);
            // Two rows put Region in row 1 and Country in row 2 of column 1.
            form.TableRows = 2;
            FormController controller = Site.AddForm(form);
            FormPageInfo page = controller.FormInfo.CurrentPage;
            XDocument xDoc = XDocument.Parse(page.PageData);
            // AddControl puts each new control into the parsed page XML, and its ID is used below
            // to link the lists.
            FormControlInfo region = controller.AddControl(xDoc, ControlType.DropDownList, "1", "1");
            FormControlInfo country = controller.AddControl(xDoc, ControlType.DropDownList, "2", "1");
            region.Label = region.FieldName = "Region";
            region.IsParentList = true;
            // The lists are linked both ways: the parent holds the child's ID and the child the
            // parent's.
            region.ChildControlID = country.ID;
            region.ListItems.Add(new FMListItem("Europe", "EU", ""));
            region.ListItems.Add(new FMListItem("Asia", "AS", ""));
            country.Label = country.FieldName = "Country";
            country.CascadingList = country.IsChildList = true;
            country.ParentControlID = region.ID;
            country.SelectText = "Choose";
            country.ListItems.Add(new FMListItem("France", "FR", "EU"));
            country.ListItems.Add(new FMListItem("Japan", "JP", "AS"));
            country.ListItems.Add(new FMListItem("Germany", "DE", "EU"));
            // The properties set above live only in the control objects until UpdateControlValues
            // writes them into xDoc. That must come before PageData is serialised and stored.
            controller.UpdateControlValues(xDoc, region);
            controller.UpdateControlValues(xDoc, country);
            page.PageData = xDoc.ToString();
            new FormPageController().UpdateFormPage(page);
            // Returns Country's ID, the child list.
            return country.ID;
        }

        private static string DownloadUrl(int moduleId, string type, DateTime? day)
        {
            // For day D, sdate is D and edate is D plus one day, both as yyyy-MM-dd, which covers
            // posts made on that day. A null day leaves both out.
            return Folder + "Download.aspx?mid=" + moduleId + "&tabid=1&portid=0&type=" + type + (day == null ? ""
                : "&sdate=" + day.Value.ToString("yyyy-MM-dd") + "&edate=" + day.Value.AddDays(1).ToString("yyyy-MM-dd"));
        }

        // Turns the web service on and gives the roles access as the administrator does on the Web Service screen.
        private static void EnableService(int moduleId, string role)
        {
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            string screen = WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=wsopt");
            HostPage page = admin.Get(screen).AssertServed();
            // Without the role check boxes the service is off, so Enable (cmdRenameAsmx) is
            // clicked and the screen is loaded again.
            if (!page.Html.Contains("cblAccessRoles"))
            {
                admin.PostBack(page, page.NameOf("cmdRenameAsmx"), "Enable").AssertServed();
                page = admin.Get(screen).AssertServed();
            }
            // A browser sends a ticked box's value: the role's id, its place in the host's role list.
            string roleId = role == "Administrators" ? "0" : "1";
            // The update button's full postback target is read from its __doPostBack call in the
            // decoded page.
            string update = Regex.Match(WebUtility.HtmlDecode(page.Html), "__doPostBack\\('([^']*cmdUpdate)'").Groups[1].Value;
            // Only the chosen role's box is posted, and a browser sends no unticked box, so it is
            // the only role left ticked.
            admin.PostBack(page, "__EVENTTARGET", update, page.NameOf("cblAccessRoles$" + roleId), roleId).AssertServed();
        }

        private static XDocument GetFormData(int moduleId, string user, string password, int formDataId, int portalId = 0)
        {
            // The envelope carries the portal, tab, credentials, post ID and module, with a wide
            // fixed date range. Values are placed into the text as given.
            string body = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\">"
                + "<soap:Body><GetFormData xmlns=\"http://forms.example/formmaster\"><PortalId>" + portalId + "</PortalId><TabId>1</TabId>"
                + "<UserID>" + user + "</UserID><Password>" + password + "</Password><FormDataID>" + formDataId + "</FormDataID>"
                + "<ModuleID>" + moduleId + "</ModuleID><StartDate>2000-01-01T00:00:00</StartDate><EndDate>2100-01-01T00:00:00</EndDate>"
                + "</GetFormData></soap:Body></soap:Envelope>";
            // The SOAPAction header selects the GetFormData operation; the request is sent
            // anonymously, with the credentials only in the body.
            HostPage answer = new WebClientSession().Post(Folder + "FormData.asmx", "text/xml; charset=utf-8", body,
                "SOAPAction: \"http://forms.example/formmaster/GetFormData\"");
            // A SOAP fault parses too, so callers read faultstring from the same document.
            return XDocument.Parse(answer.Html);
        }

        // The Name column of the DataSet the service answers with (its rows are in the module's own namespace).
        private static string[] Names(XDocument answer)
        {
            // Matching on LocalName finds the Name elements whatever namespace they are in.
            return answer.Descendants().Where(e => e.Name.LocalName == "Name").Select(e => e.Value).ToArray();
        }

        private static HostPage Post(string handler, string form)
        {
            // Each call uses a new anonymous session and a form-encoded body.
            return new WebClientSession().Post(Folder + handler, "application/x-www-form-urlencoded", form);
        }
    }
}
