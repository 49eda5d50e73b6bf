/*
 * Drives the console's remaining screens over HTTP. Each test goes through Screen: a new module
 * ID, an administrator sign-in, Create Form on the console, an in-process arrange step, then the
 * screen opened by its mctl key and the test body run, with cleanup in finally. Bodies post back
 * using field names from NameOf and link targets from Target. They read results with Message and
 * Shown from the page, Form, Definition and Rules through the controllers, and Settings straight
 * from the host's ModuleSettings.xml.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;
using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // The console's other screens (Default.aspx?...&ctl=Dispatcher&mctl=KEY) as the administrator uses them, through
    // HTTP requests to the host: the form made with the console's Create Form button, each screen posted back with its
    // view state, then what it saved read back through the module's controllers or the host's settings file.
    public class ScreenTests
    {
        /// <summary>
        /// The host's root folder, resolved five levels above the test assembly's base directory.
        /// Settings and XsltFolder both build their paths from it.
        /// </summary>
        private static readonly string HostFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../host/"));

        [Fact]
        public void PageHeadingIsSavedInThePage()
        {
            Screen(moduleId => true, "head", "FormHeadingEdit", (admin, page, moduleId) =>
            {
                HostPage after = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdUpdate"), page.NameOf("txtDesktopHTML"), "<h2>Welcome</h2>");
                Assert.Equal("Your changes have been saved.", Message(after));
                Site.Request();
                // The heading is stored as the Heading element's text in page one's PageData.
                // Reopening the screen shows it HTML-encoded inside the editor.
                Assert.Equal("<h2>Welcome</h2>", XDocument.Parse(new FormController(moduleId).Pages[0].PageData).Root.Element("Heading").Value);
                Assert.Contains("&lt;h2&gt;Welcome&lt;/h2&gt;", admin.Get(page.Url.PathAndQuery).Html);
            });
        }

        [Fact]
        public void AutoResponseTextIsSavedAndTheFieldTokensListed()
        {
            // The arrange step creates the fields and returns true because AddFields returns an
            // array.
            Screen(moduleId => AddFields(moduleId, "Name", "Email") != null, "auroresp", "FormAutoRespMsg", (admin, page, moduleId) =>
            {
                // The screen lists each field's token in brackets, taken from the ARToken that
                // AddFields sets.
                Assert.Contains("[Name]", page.Text());
                Assert.Contains("[Email]", page.Text());
                HostPage after = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdUpdate"), page.NameOf("txtDesktopHTML"), "<p>Thank you, [Name]</p>");
                Assert.Equal("Your changes have been saved.", Message(after));
                // The text is saved in the form definition's AutoResponse element with its [Name]
                // token left as written.
                Assert.Equal("<p>Thank you, [Name]</p>", Definition(moduleId).Element("AutoResponse").Value);
            });
        }

        [Fact]
        public void CustomTemplateIsSavedInTheFormDefinition()
        {
            Screen(moduleId => true, "custemp", "FormCustomTemplate", (admin, page, moduleId) =>
            {
                HostPage after = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdUpdate"), page.NameOf("txtDesktopHTML"), "<div>[Name] wrote</div>");
                Assert.Equal("Your changes have been saved.", Message(after));
                Assert.Equal("<div>[Name] wrote</div>", Definition(moduleId).Element("CustomTemplate").Value);
                Assert.Contains("&lt;div&gt;[Name] wrote&lt;/div&gt;", admin.Get(page.Url.PathAndQuery).Html);
            });
        }

        [Fact]
        public void FormOptionsAreSavedOnTheForm()
        {
            Screen(moduleId => true, "foptions", "FormMasterFormOptions", (admin, page, moduleId) =>
            {
                // Choosing "Email addresses" posts back and opens the address box.
                page = admin.PostBack(page, "__EVENTTARGET", page.NameOf("lstEmailSendAction"), page.NameOf("lstEmailSendAction"), "3");
                // A checkbox posted as "on" counts as checked. Unposted checkboxes are read as
                // cleared.
                HostPage after = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdUpdate"), page.NameOf("txtFormName"), "Contact us",
                    page.NameOf("txtEmailSendTo"), "a@example.com; b@example.com", page.NameOf("txtBCC"), "c@example.com",
                    page.NameOf("chkSaveData"), "on", page.NameOf("chkUseCaptcha"), "on", page.NameOf("txtCaptchaCharacters"), "ABC123");
                Assert.Equal("Your changes have been saved.", Message(after));
                FormInfo form = Form(moduleId);
                Assert.Equal("Contact us", form.FormName);
                Assert.Equal(3, form.EmailSendAction);
                Assert.Equal("a@example.com; b@example.com", form.EmailSendTo);
                Assert.Equal("c@example.com", form.BccAddress);
                Assert.True(form.SaveData && form.UseCaptcha);
                Assert.Equal("ABC123", form.CaptchaCharacters);
            });
        }

        [Fact]
        public void ModuleOptionsAreSavedWithTheUploadedXslt()
        {
            string xslt = "<xsl:stylesheet version=\"1.0\" xmlns:xsl=\"http://www.w3.org/1999/XSL/Transform\"><xsl:template match=\"/\">Sent</xsl:template></xsl:stylesheet>";
            // The arrange step saves a redirect to an address first, so the later step can switch
            // it to a file.
            Screen(moduleId => { Utility.SaveFormSettings(moduleId, new FormSettings { RedirectType = "U", RedirectUrl = "http://example.com/done" }); return true; },
                "voptions", "FormMasterOptions", (admin, page, moduleId) =>
            {
                // cblAccessRoles$1 is the role list's second box, which is stored as "Registered
                // Users". Settings are stored as strings, with checkboxes as "True".
                HostPage after = admin.PostBack(page, Upload(page, "mail.xslt", xslt), "__EVENTTARGET", Target(page, "cmdUpdateOptions"),
                    page.NameOf("txtFormName"), "Options form", page.NameOf("txtTableWidth"), "600px", page.NameOf("lstTableAlignment"), "2",
                    page.NameOf("chkHidePostedBy"), "on", page.NameOf("txtLabelWidth"), "120", page.NameOf("lstTemplateType"), "1",
                    page.NameOf("txtWizardNextText"), "Onward", page.NameOf("chkUseCustomXslt"), "on", page.NameOf("cblAccessRoles$1"), "1");
                Assert.Equal("Your changes have been saved.", Message(after));
                Assert.Equal("Options form", Form(moduleId).FormName);
                Dictionary<string, string> settings = Settings(moduleId);
                Assert.Equal("600px", settings["TableWidth"]);
                Assert.Equal("2", settings["TableAlignment"]);
                Assert.Equal("True", settings["HidePostedBy"]);
                Assert.Equal("120", settings["LabelWidth"]);
                Assert.Equal("1", settings["TemplateType"]);
                Assert.Equal("Onward", settings["WizardNextText"]);
                Assert.Equal("True", settings["UseCustomXslt"]);
                Assert.Equal("Registered Users", settings["WsAccessRoles"]);
                // The upload is saved as EmailSend.xslt in the module's XSLT folder, whatever name
                // it was uploaded under.
                Assert.Equal(xslt, File.ReadAllText(Path.Combine(XsltFolder(moduleId), "EmailSend.xslt")));
                Assert.Single(Regex.Matches(after.Html, "<option[^>]*>Bottom</option>").Cast<Match>());

                // a redirect switched from an address to a file with none chosen keeps no address, and the screen opens again
                admin.PostBack(after, Upload(after, "", ""), "__EVENTTARGET", Target(after, "cmdUpdateOptions"), after.NameOf("ctlRedirectURL$optType"), "F").AssertServed();
                Assert.Equal(new[] { "F", "" }, new[] { Settings(moduleId)["RedirectType"], Settings(moduleId)["RedirectUrl"] });
                // The screen must still open with the redirect type F and an empty address.
                admin.Get(page.Url.PathAndQuery).AssertServed();
            });
        }

        [Fact]
        public void UserRegistrationSettingsAreSaved()
        {
            FormControlInfo[] fields = null;
            // The arrange lambda stores the five fields so the body can post their control IDs.
            Screen(moduleId => (fields = AddFields(moduleId, "User", "Secret", "First", "Last", "Mail")) != null, "usrmgr", "FormUserManager", (admin, page, moduleId) =>
            {
                // Administrators is not offered as a role for new users.
                Assert.DoesNotContain("Administrators", page.Text());
                // Checking RegisterUser posts back so the screen shows the field lists.
                page = admin.PostBack(page, "__EVENTTARGET", page.NameOf("chkRegisterUser"), page.NameOf("chkRegisterUser"), "on");
                HostPage after = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdUpdate"), page.NameOf("lstUserNameField"), fields[0].ID,
                    page.NameOf("lstPasswordField"), fields[1].ID, page.NameOf("lstFirstNameField"), fields[2].ID,
                    page.NameOf("lstLastNameField"), fields[3].ID, page.NameOf("lstEmailField"), fields[4].ID, page.NameOf("cblUserRoles$0"), "2");
                Assert.Equal("Your changes have been saved.", Message(after));
                Dictionary<string, string> settings = Settings(moduleId);
                Assert.Equal("True", settings["RegisterUser"]);
                // Each mapping setting holds the control ID of the field chosen for it, in the
                // order of the fields array.
                Assert.Equal(fields.Select(f => f.ID), new[] { "UserNameField", "PasswordField", "FirstNameField", "LastNameField", "EmailField" }.Select(k => settings[k]));
                Assert.Equal("Subscribers", settings["UserRoles"]);
            });
        }

        [Fact]
        public void FieldRuleIsAddedAndDeleted()
        {
            FormControlInfo[] fields = null;
            Screen(moduleId => (fields = AddFields(moduleId, "Alpha", "Gamma", "Town")) != null, "rules", "FormFieldRules", (admin, page, moduleId) =>
            {
                // a child list of a cascade (its parent's rule shows or hides it) is no field of its own here
                VisitorFormTests.ChangeField(new FormController(moduleId), fields[2].ID, f => { f.Type = ControlType.DropDownList; f.IsChildList = true; });
                // The screen is reopened after the change so its field lists are rebuilt without
                // the child list.
                page = admin.Get(page.Url.PathAndQuery).AssertServed();
                Assert.DoesNotContain(fields[2].ID, page.Html);

                HostPage after = AddRule(admin, page, fields[0], "yes", fields[1]);
                FormFieldRulesInfo rule = Assert.Single(Rules(moduleId));
                Assert.Equal(new[] { fields[0].ID, "Alpha", "yes", fields[1].ID }, new[] { rule.SourceField, rule.SourceFieldName, rule.ContainsValue, rule.FormFields });
                // The rule list shows the source name, the contained value and the target's name.
                Assert.Contains("Alpha yes Gamma", after.Text());

                // The delete button's target is found by its cmdDeleteRule suffix in the postback
                // script.
                string delete = Regex.Match(after.Html, "__doPostBack\\(&#39;([^&]*cmdDeleteRule)&#39;").Groups[1].Value;
                admin.PostBack(after, "__EVENTTARGET", delete).AssertServed();
                Assert.Empty(Rules(moduleId));
            });
        }

        [Fact]
        public void FieldRulesRefuseSelfAndCircularRules()
        {
            FormControlInfo[] fields = null;
            Screen(moduleId => (fields = AddFields(moduleId, "Alpha", "Gamma")) != null, "rules", "FormFieldRules", (admin, page, moduleId) =>
            {
                // A self rule is refused. Alpha→Gamma is accepted, then Gamma→Alpha is refused as
                // circular, leaving only the first rule stored.
                Assert.Equal("A field cannot show or hide itself.", Message(AddRule(admin, page, fields[0], "no", fields[0])));
                HostPage added = AddRule(admin, page, fields[0], "yes", fields[1]);
                Assert.Equal("This rule would make a circular rule with an existing one.", Message(AddRule(admin, added, fields[1], "z", fields[0])));
                Assert.Equal(fields[0].ID, Assert.Single(Rules(moduleId)).SourceField);
            });
        }

        [Fact]
        public void FormQueryIsTestedAndSaved()
        {
            Screen(moduleId => true, "formquery", "FormMasterFormQuery", (admin, page, moduleId) =>
            {
                string query = "SELECT 'Ann' AS FirstName, 42 AS Age";
                HostPage tested = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdTestQuery"), page.NameOf("txtQuery"), query).AssertServed();
                // The test run shows the query's row as table cells without saving anything.
                Assert.Matches("<td>Ann</td><td>42</td>", tested.Html);
                HostPage after = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdUpdate"), page.NameOf("txtQuery"), query);
                Assert.Equal("Your changes have been saved.", Message(after));
                Assert.Equal(query, Form(moduleId).FormQuery);

                // a session item named in any case (the designer keeps its preview mode in the session)
                HostPage designer = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=edit")).AssertServed();
                // Setting the designer's lstMode to 0 puts its preview mode in the session. The
                // #Session:PreviewMode# token in a query is then replaced by that item's value,
                // "True".
                admin.PostBack(designer, "__EVENTTARGET", designer.NameOf("lstMode"), designer.NameOf("lstMode"), "0").AssertServed();
                tested = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdTestQuery"), page.NameOf("txtQuery"), "SELECT '#Session:PreviewMode#' AS Mode");
                Assert.Contains("<td>True</td>", tested.AssertServed().Html);
            });
        }

        [Fact]
        public void FormQueryShowsErrorsAndRefusesOtherStatements()
        {
            Screen(moduleId => true, "formquery", "FormMasterFormQuery", (admin, page, moduleId) =>
            {
                HostPage bad = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdTestQuery"), page.NameOf("txtQuery"), "SELECT x FROM no_such_table");
                // The database error, which names the missing table, is shown inside the results
                // grid.
                Assert.Contains("no_such_table", Regex.Match(bad.Html, "<table[^>]*gvQueryResults.*?</table>", RegexOptions.Singleline).Value);
                // A statement other than SELECT is refused on save and nothing is stored. The
                // non-admin "user" is sent to the login page.
                HostPage refused = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdUpdate"), page.NameOf("txtQuery"), "DELETE FROM pelnerel_form");
                Assert.Equal("The query is not valid.", Message(refused));
                Assert.True(string.IsNullOrEmpty(Form(moduleId).FormQuery));
                Assert.EndsWith("/Login.aspx", WebClientSession.SignIn("user", "user").Get(page.Url.PathAndQuery).Url.AbsolutePath);
            });
        }

        [Fact]
        public void OptionScreensRefuseBadAddressesAndNonXsltUploads()
        {
            Screen(moduleId => true, "foptions", "FormMasterFormOptions", (admin, page, moduleId) =>
            {
                page = admin.PostBack(page, "__EVENTTARGET", page.NameOf("lstEmailSendAction"), page.NameOf("lstEmailSendAction"), "3");
                // An invalid address shows the revEmailSendTo validator and saves nothing, so the
                // name stays "New Form", the one Create Form gave.
                HostPage after = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdUpdate"), page.NameOf("txtFormName"), "Changed", page.NameOf("txtEmailSendTo"), "not an address");
                Assert.True(Shown(after, "revEmailSendTo"));
                Assert.Equal("New Form", Form(moduleId).FormName);

                HostPage options = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=voptions")).AssertServed();
                after = admin.PostBack(options, Upload(options, "mail.txt", "text"), "__EVENTTARGET", Target(options, "cmdUpdateOptions"),
                    options.NameOf("txtFormName"), "Changed", options.NameOf("chkUseCustomXslt"), "on");
                // A file that is not XSLT shows revXslt, saves nothing and creates no XSLT folder.
                Assert.True(Shown(after, "revXslt"));
                Assert.Equal("New Form", Form(moduleId).FormName);
                Assert.False(Directory.Exists(XsltFolder(moduleId)));
            });
        }

        [Fact]
        public void WebServiceIsEnabledAndItsRolesSaved()
        {
            Screen(moduleId => true, "wsopt", "FormDataServiceSettings", (admin, page, moduleId) =>
            {
                // The service file stays enabled for the whole site once any administrator has enabled it.
                if (!page.Html.Contains("cblAccessRoles"))
                {
                    page = admin.PostBack(page, page.NameOf("cmdRenameAsmx"), "Enable Web Service").AssertServed();
                }
                Assert.Contains("DesktopModules/Velsalia_FormMaster/FormData.asmx", page.Html);
                Assert.Equal(200, admin.Get("DesktopModules/Velsalia_FormMaster/FormData.asmx").StatusCode);
                // Boxes 0 and 2 are checked and saved as "Administrators,Subscribers".
                HostPage after = admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdUpdate"), page.NameOf("cblAccessRoles$0"), "0", page.NameOf("cblAccessRoles$2"), "2");
                Assert.Equal("Your changes have been saved.", Message(after));
                Assert.Equal("Administrators,Subscribers", Settings(moduleId)["WsAccessRoles"]);
            });
        }

        [Fact]
        public void AboutShowsTheModuleAndItsVersion()
        {
            Screen(moduleId => true, "about", "FormAbout", (admin, page, moduleId) =>
            {
                Assert.Contains("About FormMaster Version 1.0.0.0", page.Text());
            });
        }

        // Creates the form of a new module with the console's Create Form button (arrange then runs in-process), opens
        // the screen as the administrator, runs the test and deletes the form (and an uploaded XSLT).
        private static void Screen(Func<int, bool> arrange, string mctl, string screen, Action<WebClientSession, HostPage, int> test)
        {
            int moduleId = Site.NewModuleId();
            try
            {
                WebClientSession admin = WebClientSession.SignIn("admin", "admin");
                HostPage console = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher")).AssertServed();
                admin.PostBack(console, console.NameOf("btnCreateForm"), "Create Form").AssertServed();
                // The arrange step must return true; lambdas that create fields return true by
                // comparing their result with null.
                Assert.True(arrange(moduleId));
                HostPage page = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=" + mctl)).AssertServed();
                // The screen's control ID prefix FormDispatcher_{screen}_ shows the dispatcher
                // loaded the expected screen.
                Assert.Contains("FormDispatcher_" + screen + "_", page.Html);
                test(admin, page, moduleId);
            }
            finally
            {
                Site.DeleteForm(moduleId);
                // Any uploaded XSLT folder is removed so the next run starts without it.
                if (Directory.Exists(XsltFolder(moduleId))) Directory.Delete(XsltFolder(moduleId), true);
            }
        }

        // Text boxes on page 1, one a row, put there as the designer does (FormController.AddControl, UpdateControlValues),
        // each with its name as its auto-response token.
        private static FormControlInfo[] AddFields(int moduleId, params string[] names)
        {
            Site.Request();
            FormController controller = new FormController(moduleId);
            FormPageInfo page = controller.FormInfo.CurrentPage;
            XDocument xDoc = XDocument.Parse(page.PageData);
            FormControlInfo[] fields = names.Select((name, i) =>
            {
                // Field i goes in row i+1, column 1: the first name in row 1, the second in row 2,
                // and so on.
                FormControlInfo field = controller.AddControl(xDoc, ControlType.TextBox, (i + 1).ToString(), "1");
                field.FieldName = field.Label = field.ARToken = name;
                controller.UpdateControlValues(xDoc, field);
                return field;
            }).ToArray();
            // TableRows is raised to the number of fields so every row they use exists on the
            // page.
            page.TableRows = names.Length;
            page.PageData = xDoc.ToString();
            new FormPageController().UpdateFormPage(page);
            return fields;
        }

        // Picks the source field (its list posts back), then adds the rule showing the target field.
        private static HostPage AddRule(WebClientSession admin, HostPage page, FormControlInfo source, string contains, FormControlInfo target)
        {
            // Choosing the source posts back and rebuilds the target checkbox list.
            page = admin.PostBack(page, "__EVENTTARGET", page.NameOf("lstSourceField"), page.NameOf("lstSourceField"), source.ID).AssertServed();
            // Finds the chkLstFields$N checkbox whose value is the target's control ID.
            string box = Regex.Match(page.Html, "name=\"([^\"]*chkLstFields\\$\\d+)\" value=\"" + target.ID + "\"").Groups[1].Value;
            return admin.PostBack(page, "__EVENTTARGET", Target(page, "cmdAddRule"), page.NameOf("txtContains"), contains, box, target.ID);
        }

        // The postback target of a link button of the screen.
        private static string Target(HostPage page, string linkId)
        {
            // Decodes the HTML so encoded quotes become plain ones. It then takes the full
            // $-separated control name that ends with $linkId and is followed by a quote, or an
            // empty string if there is none.
            return Regex.Match(WebUtility.HtmlDecode(page.Html), "[\\w$]*\\$" + linkId + "(?=[\"'])").Value;
        }

        private static Dictionary<string, KeyValuePair<string, byte[]>> Upload(HostPage page, string fileName, string content)
        {
            // The file is keyed by the fileXslt box's posted name, and the value pairs the file
            // name with its UTF-8 bytes.
            return new Dictionary<string, KeyValuePair<string, byte[]>> { { page.NameOf("fileXslt"), new KeyValuePair<string, byte[]>(fileName, Encoding.UTF8.GetBytes(content)) } };
        }

        // The module message the page shows (Skin.AddModuleMessage), or null.
        private static string Message(HostPage page)
        {
            Assert.Equal(200, page.StatusCode);
            // Takes the first dnnFormMessage div's inner text, trimmed, after checking the page
            // answered 200.
            Match m = Regex.Match(page.Html, "<div class=\"dnnFormMessage [^\"]*\"[^>]*>(.*?)</div>", RegexOptions.Singleline);
            return m.Success ? m.Groups[1].Value.Trim() : null;
        }

        // Whether the validator's message is shown (hidden ones are rendered with display:none).
        private static bool Shown(HostPage page, string validatorId)
        {
            // Matches the validator's span by its ID ending "_" plus validatorId and reads its
            // style attribute.
            Match m = Regex.Match(page.Html, "<span id=\"[^\"]*_" + validatorId + "\" style=\"([^\"]*)\"");
            return m.Success && !m.Groups[1].Value.Contains("display:none");
        }

        private static FormInfo Form(int moduleId)
        {
            Site.Request();
            return new FormController(moduleId).FormInfo;
        }

        private static XElement Definition(int moduleId)
        {
            return XDocument.Parse(Form(moduleId).FormDefinition).Root;
        }

        private static List<FormFieldRulesInfo> Rules(int moduleId)
        {
            return new FormFieldRulesController().GetByForm(Form(moduleId).FormID);
        }

        // The module's settings as the host's stand-in stored them (App_Data/DotNetNuke/ModuleSettings.xml).
        private static Dictionary<string, string> Settings(int moduleId)
        {
            XDocument doc;
            // Up to five IOExceptions are retried 200 ms apart. On the sixth the filter fails and
            // the exception is thrown to the test.
            for (int i = 0; ; i++)
            {
                // the host replaces the file as it saves (another test's request may be saving now)
                try { doc = XDocument.Load(Path.Combine(HostFolder, "App_Data/DotNetNuke/ModuleSettings.xml")); break; }
                catch (IOException) when (i < 5) { Thread.Sleep(200); }
            }
            // Single throws if the module has no entry, or more than one.
            XElement module = doc.Root.Elements("module")
                .Single(m => (string)m.Attribute("id") == moduleId.ToString());
            return module.Elements("setting").ToDictionary(s => (string)s.Attribute("name"), s => s.Value);
        }

        // Where the module options screen saves the e-mail XSLT of module moduleId (portal 0).
        private static string XsltFolder(int moduleId)
        {
            // The path puts portal 0 before the module ID; Screen deletes this folder after each
            // test.
            return Path.Combine(HostFolder, "DesktopModules/VelsaLia_FormMaster/assets/xslt/0/" + moduleId);
        }
    }
}
