/*
 * Drives the module's visitor form over HTTP against a running host. Each test builds a form with
 * Site and the designer helpers at the end (AddFields, AddPage, ChangeField, SetHeading) and
 * stores its settings through Utility.SaveFormSettings. It then opens and posts the page with a
 * WebClientSession. Results are read in three places: the page served back, the stored posts as
 * GetFormResults returns them (Posts), and the mail files the host writes (MailFor, Part). Each
 * test runs inside Site.WithModule, so its module id is new and its form is removed afterwards;
 * typed values carry that id so the mails and posts of other tests or runs are not matched.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Xml.Linq;
using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // The visitor's form (the module's view, Default.aspx without ctl) through HTTP requests to the host: the form
    // built by FormController, a post back validated and saved by FormDataController.GetFormResults, the mail it
    // drops into the host's App_Data/Mail. Forms are made here with the module's classes; their settings go
    // through Utility.SaveFormSettings into the host's settings file (App.config: DotNetNuke.DataFolder).
    public class VisitorFormTests
    {
        /// <summary>
        /// Five folders up from the test assembly's folder; the mail folder and the portal's file
        /// folder are taken under it, so the tests and the host must share this folder layout.
        /// </summary>
        private static readonly string HostFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../host"));
        /// <summary>
        /// MailFor scans every .eml file here, old ones included, which is why the texts it looks
        /// for carry the module id.
        /// </summary>
        private static readonly string MailFolder = Path.Combine(HostFolder, "App_Data/Mail");

        [Fact]
        public void VisitorPostIsStoredAndMailedWithTheTemplate() => Site.WithModule(moduleId =>
        {
            FormInfo form = Site.NewForm(moduleId);
            // The numeric actions are set as the module reads them; the assertions on the mail
            // headers below check their effect.
            form.EmailSendAction = 3;
            form.EmailSendTo = "office@example.com;sales@example.com";
            form.EmailFromAction = 2;
            form.BccAddress = "archive@example.com";
            form.ReplyToAction = 4;
            // fields holds Name and Email, then the submit button as fields[2], which Submit
            // clicks.
            FormController controller = AddFields(form, out FormControlInfo[] fields, "Name", "Email");
            // ReplyToControl needs the Email field's id, known only once the fields exist, so the
            // form is read back from the fresh controller and updated.
            form = controller.FormInfo;
            form.ReplyToControl = fields[1].ID;
            controller.Update(form);
            SetHeading(controller, 1, "<h2>Welcome</h2>");
            // The subject is built from the form's name with the Name field's value appended,
            // which the Subject assertion below checks as "Contact - " and the name.
            Utility.SaveFormSettings(moduleId, new FormSettings { TemplateType = TemplateType.Text, UseFieldForSubject = true, AppendToSubject = true, SubjectFieldValue = fields[0].ID });

            WebClientSession visitor = new WebClientSession();
            HostPage page = Open(visitor, moduleId);
            // Outside the responsive layout, page 1's heading is rendered as a table cell; the
            // wizard test expects a div instead.
            Assert.Matches("<td id=\"[^\"]*tdFormMasterHeaderCell1\"><h2>Welcome</h2></td>", page.Html);
            HostPage after = Submit(visitor, page, fields, "Alice " + moduleId, "alice@example.com").AssertServed();
            Assert.Contains("Thank you", after.Text());
            Assert.Equal(new[] { "Alice " + moduleId, "alice@example.com" }, Posts(moduleId).Descendants("Answer").Select(a => a.Value));

            string mail = MailFor("Alice " + moduleId);
            // The semicolon-separated EmailSendTo list comes out comma-separated in the To header.
            Assert.Matches("(?m)^To: office@example.com, sales@example.com", mail);
            // X-Receiver also lists the bcc address. The mail uses CRLF line ends and (?m)$
            // matches only before '\n', so the '\r' must be matched explicitly.
            Assert.Matches("(?m)^X-Receiver: office@example.com, sales@example.com, archive@example.com\r$", mail);
            // The ".*" lets a display name stand before the address.
            Assert.Matches("(?m)^From: .*owner@example.com", mail);
            Assert.Matches("(?m)^Reply-To: .*alice@example.com", mail);
            Assert.Matches("(?m)^Subject: Contact - Alice " + moduleId, mail);
            Assert.Contains("Name: Alice " + moduleId, mail);
        });

        [Fact]
        public void CustomTemplateCcMeDirectLinkAndAutoResponse() => Site.WithModule(moduleId =>
        {
            FormInfo form = Site.NewForm(moduleId);
            form.EmailSendAction = FormInfo.SendActions.Always;
            // ShowCcMe adds the chkCcMe check box that the post below ticks.
            form.EmailFromAction = 3;
            form.ShowCcMe = true;
            FormController controller = Site.AddForm(form);
            // Unlike AddFields, the same controller is kept: AddPage adds the new page to its
            // Pages, so ChangeField and Update below work on current data.
            FormControlInfo[] fields = AddPage(controller, 1, true, "Name", "Email");
            // ARToken gives the field a name usable as [NAME] or [EMAIL] in the custom template
            // and the auto response.
            ChangeField(controller, fields[0].ID, f => f.ARToken = "NAME");
            ChangeField(controller, fields[1].ID, f => f.ARToken = "EMAIL");
            form = controller.FormInfo;
            // The Email field supplies both the sender and the cc address, which the From and Cc
            // assertions check.
            form.EmailSendFromControl = form.EmailCcMeControl = fields[1].ID;
            controller.Update(form);
            controller.UpdateFormDefinition(moduleId, new XElement("Form", new XElement("CustomTemplate", new XCData("<p>Hello [NAME] of [EMAIL]</p>")),
                new XElement("AutoResponse", new XCData("<p>Dear [NAME], thank you.</p>"))).ToString(), 1);

            // The reply's attachment is a file of the portal, as the options' link picker lists it ("FileID=N").
            Directory.CreateDirectory(Path.Combine(HostFolder, "Portals/0"));
            // The file is written into the portal's folder so that the options page's link picker
            // can list it.
            File.WriteAllText(Path.Combine(HostFolder, "Portals/0/terms.txt"), "our terms");
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            // The options control needs an admin; posting "F" to the attachment's type list makes
            // the page list the portal's files.
            HostPage options = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=voptions")).AssertServed();
            options = admin.PostBack(options, options.NameOf("ctlARAttachment$optType"), "F").AssertServed();
            // Only the number after "FileID=" is captured, and that number is stored as
            // ARAttachment.
            string termsId = Regex.Match(options.Html, "value=\"FileID=(\\d+)\"[^>]*>terms.txt</option>").Groups[1].Value;
            Utility.SaveFormSettings(moduleId, new FormSettings
            {
                TemplateType = TemplateType.Custom, SendHtmlEmail = true, SendMultipart = true, DataDirectLink = true, SendAutoResponder = true,
                AutoRespToField = fields[1].ID, AutoRespFromEmail = "noreply@example.com", AutoRespSubject = "Thanks " + moduleId, ARAttachment = termsId
            });

            WebClientSession visitor = new WebClientSession();
            HostPage page = Open(visitor, moduleId);
            // Posts directly by field names: both text boxes, the ticked cc box, and the submit
            // button at fields[2].
            HostPage after = visitor.PostBack(page, page.NameOf(fields[0].ID), "Carol " + moduleId, page.NameOf(fields[1].ID), "carol@example.com",
                page.NameOf("chkCcMe"), "on", page.NameOf(fields[2].ID), "Send");
            Assert.Contains("Thank you", after.AssertServed().Text());

            // The mail is found by the custom template's text with its tokens replaced.
            string mail = MailFor("Hello Carol " + moduleId);
            Assert.Matches("(?m)^From: carol@example.com", mail);
            // No EmailSendTo is set on this form, and the mail goes to the admin's address.
            Assert.Matches("(?m)^To: admin@example.com", mail);
            Assert.Matches("(?m)^Cc: carol@example.com", mail);
            // SendMultipart produces a multipart/alternative mail with a plain and an HTML part,
            // which Part reads apart.
            Assert.Matches("(?m)^Content-Type: multipart/alternative", mail);
            // The id of the only stored post; the direct link in both parts must point to it.
            int fdid = (int)Posts(moduleId).Descendants("FormDataID").Single();
            // The plain part is the template without its tags, ending its first line with CRLF.
            Assert.StartsWith("Hello Carol " + moduleId + " of carol@example.com\r\n", Part(mail, "text/plain"));
            Assert.Contains("fdid=" + fdid, Part(mail, "text/plain"));
            Assert.StartsWith("<p>Hello Carol " + moduleId + " of carol@example.com</p>", Part(mail, "text/html"));
            // In the HTML part the link's ampersands are written as &amp;; it points to the
            // Dispatcher's report control for this post.
            Assert.Contains("ctl=Dispatcher&amp;mid=" + moduleId + "&amp;mctl=report&amp;fdid=" + fdid, Part(mail, "text/html"));

            // The auto response is found by its subject, which carries the module id.
            string response = MailFor("Thanks " + moduleId);
            Assert.Matches("(?m)^To: carol@example.com", response);
            Assert.Matches("(?m)^From: noreply@example.com", response);
            Assert.Contains("<p>Dear Carol " + moduleId + ", thank you.</p>", response);
            // The mail writer's header is lowercase, and the attachment's body is the base64 of
            // the file's UTF-8 bytes.
            Assert.Contains("content-disposition: attachment; filename=terms.txt\r\n\r\n" + Convert.ToBase64String(Encoding.UTF8.GetBytes("our terms")), response);
        });

        [Fact]
        public void ReCaptchaIsCheckedAndThePostHandedOnBySilentPostAndRedirect() => Site.WithModule(moduleId =>
        {
            // The host's web.config checks reCAPTCHA answers at 127.0.0.1:8079; silent post and redirect go there too.
            using (LoopbackSite site = new LoopbackSite("http://127.0.0.1:8079/", (path, body) =>
                path.StartsWith("/recaptcha/") ? "{\"success\": " + body.Contains("response=good").ToString().ToLowerInvariant() + "}" : "done"))
            {
                FormInfo form = Site.NewForm(moduleId);
                form.UseCaptcha = true;
                FormController controller = AddFields(form, out FormControlInfo[] fields, "Name", "Code");
                // Name is handed on in the redirect's query as "who", Code in the silent post's
                // body as "code".
                ChangeField(controller, fields[0].ID, f => { f.SendValueBy = FormController.SendValueBy.Url; f.SendValueByName = "who"; });
                ChangeField(controller, fields[1].ID, f => { f.SendValueBy = FormController.SendValueBy.Post; f.SendValueByName = "code"; });
                // Both the silent post and the redirect go to the LoopbackSite above, so its
                // Requests list shows what the module sent.
                Utility.SaveFormSettings(moduleId, new FormSettings
                {
                    CaptchaType = CaptchaType.GoogleReCaptcha, SiteKey = "site", SecretKey = "s3cret", SilentPostUrl = "http://127.0.0.1:8079/silent",
                    RedirectType = "U", RedirectUrl = "http://127.0.0.1:8079/done"
                });

                WebClientSession visitor = new WebClientSession();
                HostPage page = Open(visitor, moduleId);
                // The site key set above is rendered into the widget's markup.
                Assert.Contains("data-sitekey=\"site\"", page.Html);
                // The widget's answer is posted as the field g-recaptcha-response; "bad" makes the
                // verification answer false.
                HostPage refused = visitor.PostBack(page, "g-recaptcha-response", "bad", page.NameOf(fields[0].ID), "Dan", page.NameOf(fields[2].ID), "Send");
                Assert.Contains("The code you entered is not correct", refused.AssertServed().Text());
                // A refused post stores nothing.
                Assert.Empty(Posts(moduleId).Descendants("Answer"));

                // Posted from the first page again, with the code the LoopbackSite accepts and
                // both field values.
                HostPage after = visitor.PostBack(page, "g-recaptcha-response", "good", page.NameOf(fields[0].ID), "Dan " + moduleId,
                    page.NameOf(fields[1].ID), "X7", page.NameOf(fields[2].ID), "Send");
                // The redirect carries the URL-sent fields; with module id 1000000123 the path is
                // "/done?who=Dan+1000000123", the space encoded as '+'.
                Assert.Equal("/done?who=Dan+" + moduleId, after.Url.PathAndQuery);
                Assert.Equal(new[] { "Dan " + moduleId, "X7" }, Posts(moduleId).Descendants("Answer").Select(a => a.Value));
                // Each recorded request is "path?query body", so the verification call starts with
                // its path and a space, and its body holds the secret and the answer.
                Assert.Contains(site.Requests, r => r.StartsWith("/recaptcha/api/siteverify ") && r.Contains("secret=s3cret") && r.Contains("response=good"));
                // The silent post's body holds only the field sent by post; the Name field is not
                // in it.
                Assert.Contains("/silent code=X7", site.Requests);
            }
        });

        [Fact]
        public void PostRegistersTheUserWithTheMappedFieldsAndRoles() => Site.WithModule(moduleId =>
        {
            // Five text boxes, mapped below by position, and the submit button at fields[5].
            AddFields(Site.NewForm(moduleId), out FormControlInfo[] fields, "User", "Password", "First", "Last", "Mail");
            Utility.SaveFormSettings(moduleId, new FormSettings
            {
                RegisterUser = true, UserNameField = fields[0].ID, PasswordField = fields[1].ID, FirstNameField = fields[2].ID,
                LastNameField = fields[3].ID, EmailField = fields[4].ID, UserRoles = "Registered Users"
            });
            WebClientSession visitor = new WebClientSession();
            HostPage page = Open(visitor, moduleId);
            string name = "erin" + moduleId;
            // Values in field order: user name, password, first and last name, mail address.
            Assert.Contains("Thank you", Submit(visitor, page, fields, name, "pw" + moduleId, "Erin", "Example", name + "@example.com").AssertServed().Text());

            // The returned session is not kept; the call exercises the password posted in the
            // form.
            WebClientSession.SignIn(name, "pw" + moduleId);
            // The account is read through DotNetNuke in the test process, from portal 0.
            DotNetNuke.Entities.Users.UserInfo user = DotNetNuke.Entities.Users.UserController.GetUserByName(0, name);
            Assert.Equal(new[] { "Erin", "Example", name + "@example.com" }, new[] { user.FirstName, user.LastName, user.Email });
            // The user has exactly the role named in UserRoles.
            Assert.Equal(new[] { "Registered Users" }, new DotNetNuke.Security.Roles.RoleController().GetRolesByUser(user.UserID, 0));
        });

        [Fact]
        public void MultiPageFormIsAWizardAndSavesEveryPage() => Site.WithModule(moduleId =>
        {
            FormController controller = Site.AddForm(Site.NewForm(moduleId));
            // The '*' makes the field required; page 1 has no button and page 2 ends with the
            // submit button.
            FormControlInfo[] first = AddPage(controller, 1, false, "First*");
            FormControlInfo[] second = AddPage(controller, 2, true, "Second*");
            SetHeading(controller, 1, "<h2>Welcome</h2>");
            SetHeading(controller, 2, "<h2>Almost done</h2>");
            // ResponsiveLayout with more than one page gives the wizard; WizardFinishText labels
            // the view's finish button.
            Utility.SaveFormSettings(moduleId, new FormSettings { ResponsiveLayout = true, WizardFinishText = "Finish" });

            WebClientSession visitor = new WebClientSession();
            HostPage page = Open(visitor, moduleId);
            int formId = controller.FormInfo.FormID;
            // The wizard's class, start marker and start call all carry the form's id, so several
            // forms on one page stay apart.
            Assert.Contains("class=\"C5SLLC_wizard_" + formId + "\"", page.Html);
            Assert.Contains("DRAMETEC_wzrdstart_" + formId, page.Html);
            Assert.Contains("assets/js/jquery-formToWizard.js", page.Html);
            Assert.Contains("C5SLLC_FormWizard_" + formId + "();", page.Html);
            // One fieldset per page of the form, here two.
            Assert.Equal(2, Regex.Matches(page.Html, "<fieldset id=\"[^\"]*C5SLLC_Step\\d\"").Count);
            Assert.Contains("C5SLLC_MainFormTable", page.Html);
            // In the responsive layout each page's heading is a div named by its page number.
            Assert.Matches("<div id=\"[^\"]*tdFormMasterHeaderCell1\"><h2>Welcome</h2></div>", page.Html);
            Assert.Matches("<div id=\"[^\"]*tdFormMasterHeaderCell2\"><h2>Almost done</h2></div>", page.Html);

            // The responsive layout leaves the designer's button out of a wizard: the view's finish button submits.
            Assert.DoesNotContain(second[1].ID, page.Html);
            // The view's own cmdSubmit, labelled with WizardFinishText and classed with the form's
            // id, posts the wizard.
            Assert.Matches("<input type=\"submit\" name=\"[^\"]*cmdSubmit\" value=\"Finish\"[^>]*class=\"DRAMETEC_cmdSubmit_" + formId + "\"", page.Html);
            // Only page 1 is filled; page 2's required field is still checked on the server, so
            // the post is refused.
            HostPage refused = visitor.PostBack(page, page.NameOf(first[0].ID), "one", page.NameOf("cmdSubmit"), "Finish");
            Assert.Contains("A value is required", refused.AssertServed().Text());
            // Both pages' values go into one post, stored in page order.
            HostPage after = visitor.PostBack(page, page.NameOf(first[0].ID), "one", page.NameOf(second[0].ID), "two", page.NameOf("cmdSubmit"), "Finish");
            Assert.Contains("Thank you", after.AssertServed().Text());
            Assert.Equal(new[] { "one", "two" }, Posts(moduleId).Descendants("Answer").Select(a => a.Value));

            // A wizard has no hidden list of the validators the field rules switched off: the rules' script sends it to
            // FieldRuleHandler.ashx, the session keeps it, and the next post may leave that field empty.
            Assert.Equal(200, visitor.Post("DesktopModules/VelsaLia_FormMaster/FieldRuleHandler.ashx", "application/x-www-form-urlencoded",
                "disabledvalidators=FormMasterView_" + second[0].Validators[0].ID).StatusCode);
            // Page 2's field is left empty and its validator is now off in the session, so a
            // second post is taken.
            Assert.Contains("Thank you", visitor.PostBack(page, page.NameOf(first[0].ID), "three", page.NameOf("cmdSubmit"), "Finish").AssertServed().Text());
            Assert.Equal(2, Posts(moduleId).Elements("Post").Count());
        });

        [Fact]
        public void AnonymousVisitorUploadsOnlyWhenAllowedAndTheUploadIsAttached() => Site.WithModule(moduleId =>
        {
            FormInfo form = Site.NewForm(moduleId);
            // Same numeric send action as the first test, so the mail goes to EmailSendTo.
            form.EmailSendAction = 3;
            form.EmailSendTo = "office@example.com";
            FormController controller = AddFields(form, out FormControlInfo[] fields, "Name", "File");
            // The field becomes an upload of at most 100 in size, txt files only, attached to the
            // mail.
            ChangeField(controller, fields[1].ID, f => { f.Type = ControlType.FileUpload; f.MaxFileSize = 100; f.FileTypes = "txt"; f.AttachFile = true; });
            WebClientSession visitor = new WebClientSession();
            // Finds the input tag whose name contains the upload field's id.
            Func<HostPage, string> fileInput = p => Regex.Match(p.Html, "<input[^>]*name=\"[^\"]*" + fields[1].ID + "\"[^>]*>").Value;

            // Without AllowAnonUploads, an anonymous visitor gets the file input disabled.
            Assert.Contains("disabled", fileInput(Open(visitor, moduleId)));
            // The XSL template type lays the mail out by the module's XSLT.
            Utility.SaveFormSettings(moduleId, new FormSettings { AllowAnonUploads = true, TemplateType = TemplateType.XSL });
            HostPage page = Open(visitor, moduleId);
            Assert.DoesNotContain("disabled", fileInput(page));
            // Uploads need the multipart encoding on the form tag.
            Assert.Equal("multipart/form-data", page.FormTag()["enctype"]);

            // Maps the posted field name to a file name and its content.
            var files = new Dictionary<string, KeyValuePair<string, byte[]>> { { page.NameOf(fields[1].ID), new KeyValuePair<string, byte[]>("note.txt", Encoding.UTF8.GetBytes("a note")) } };
            HostPage after = visitor.PostBack(page, files, page.NameOf(fields[0].ID), "Fay " + moduleId, page.NameOf(fields[2].ID), "Send");
            Assert.Contains("Thank you", after.AssertServed().Text());
            // Exactly one file is stored for the module, under the visitor's file name.
            Assert.Equal("note.txt", new FormFileDataController().GetFilesByModuleID(moduleId).Rows.Cast<System.Data.DataRow>().Single()["OrigFileName"]);

            // The mail laid out by the module's XSLT, with the upload attached.
            string mail = MailFor("Name: Fay " + moduleId);
            // The mail lists the upload as a link to Render.aspx by its file id; "\r$" as in the
            // first test.
            Assert.Matches("(?m)^File: http://.*/Render.aspx\\?FileDataId=\\d+\r$", mail);
            Assert.Matches("content-disposition: attachment; filename=note.txt\r\n\r\n" + Convert.ToBase64String(Encoding.UTF8.GetBytes("a note")), mail);
        });

        [Fact]
        public void CascadingListsLoadTheChildsItemsOfTheParentsChoice() => Site.WithModule(moduleId =>
        {
            FormController controller = AddFields(Site.NewForm(moduleId), out FormControlInfo[] fields, "Country", "City");
            // The parent list's item values (FR, IT) are the categories that the child's items are
            // filtered by.
            ChangeField(controller, fields[0].ID, f =>
            {
                f.Type = ControlType.DropDownList;
                f.IsParentList = true;
                f.ChildControlID = fields[1].ID;
                f.ListItems.AddRange(new[] { new FMListItem("France", "FR"), new FMListItem("Italy", "IT") });
            });
            ChangeField(controller, fields[1].ID, f =>
            {
                f.Type = ControlType.DropDownList;
                f.IsChildList = true;
                f.ParentControlID = fields[0].ID;
                // Each child item's third value is its category, matched against the parent's
                // chosen value.
                f.ListItems.AddRange(new[] { new FMListItem("Paris", "paris", "FR"), new FMListItem("Rome", "rome", "IT") });
            });
            WebClientSession visitor = new WebClientSession();
            HostPage page = Open(visitor, moduleId);
            // The page script links the parent to its child and loads the child's items from the
            // parent's choice.
            Assert.Contains(".data(\"child\", \"" + fields[1].ID + "\");", page.Html);
            Assert.Contains("loadItemsRecursive('" + fields[0].ID + "');", page.Html);

            // With category IT the handler returns only the child's items of that category.
            string cities = visitor.Get("DesktopModules/VelsaLia_FormMaster/CascadeHandler.aspx?moduleid=" + moduleId + "&targetid=" + fields[1].ID + "&category=IT").Html;
            Assert.Contains("Rome", cities);
            Assert.DoesNotContain("Paris", cities);
            ChangeField(controller, fields[1].ID, f =>
            {
                f.FillListItemText = "City";
                f.FillListItemValue = "Code";
                // With a FieldQuery, the handler places the chosen category where the token
                // stands; FillListItemText and FillListItemValue name the text and value columns.
                // This query yields Milan only for IT.
                f.FieldQuery = "SELECT 'Milan' AS City, 'milan' AS Code, 'IT' AS Category WHERE 'IT' = '#Cascade:DO_NOT_EDIT#'";
            });
            // The handler also takes its parameters in a form-encoded POST body.
            cities = visitor.Post("DesktopModules/VelsaLia_FormMaster/CascadeHandler.aspx", "application/x-www-form-urlencoded",
                "moduleid=" + moduleId + "&targetid=" + fields[1].ID + "&category=IT").Html;
            Assert.Contains("Milan", cities);
            // The query's text column is cleared before the post.
            ChangeField(controller, fields[1].ID, f => f.FillListItemText = "");
            // Values of the chosen items are posted; the answers stored below are the items'
            // texts, as no ListItemToSave is set here.
            HostPage after = visitor.PostBack(page, page.NameOf(fields[0].ID), "IT", page.NameOf(fields[1].ID), "rome", page.NameOf(fields[2].ID), "Send");
            Assert.Contains("Thank you", after.AssertServed().Text());
            Assert.Equal(new[] { "Italy", "Rome" }, Posts(moduleId).Descendants("Answer").Select(a => a.Value));
        });

        [Fact]
        public void RequiredFieldAndWrongCaptchaAreRefused() => Site.WithModule(moduleId =>
        {
            FormInfo form = Site.NewForm(moduleId);
            form.UseCaptcha = true;
            AddFields(form, out FormControlInfo[] fields, "Name*");
            WebClientSession visitor = new WebClientSession();
            HostPage page = Open(visitor, moduleId);
            // The built-in captcha's text box is named by the module id.
            string captcha = page.NameOf("cpt_FormMaster_" + moduleId);

            // The empty required field is refused first.
            HostPage refused = Submit(visitor, page, fields, "").AssertServed();
            Assert.Contains("A value is required", refused.Text());
            // Text beyond ASCII comes back as typed, and is stored so.
            refused = Submit(visitor, refused, fields, "Zoë Müller").AssertServed();
            // This time the name passes but the captcha box was left empty.
            Assert.Contains("The code you entered is not correct", refused.Text());
            // The refused page keeps the typed value, read under the same field name as on the
            // first page.
            Assert.Equal("Zoë Müller", refused.FormFields()[page.NameOf(fields[0].ID)]);
            Assert.Empty(Posts(moduleId).Descendants("Answer"));

            // The code is read from the page's captchaText element and entered in lower case; the
            // post is taken, so case does not matter.
            string code = Regex.Match(refused.Html, "class=\"captchaText\"[^>]*>([^<]+)<").Groups[1].Value;
            // Posted from the refused page, which still holds the name; fields[1] is the submit
            // button.
            HostPage accepted = visitor.PostBack(refused, captcha, code.ToLowerInvariant(), page.NameOf(fields[1].ID), "Send");
            Assert.Contains("Thank you", accepted.AssertServed().Text());
            Assert.Equal("Zoë Müller", Posts(moduleId).Descendants("Answer").Single().Value);
        });

        [Fact]
        public void FieldHiddenByRuleHasItsValidatorOffAndStaysOutOfTheMail() => Site.WithModule(moduleId =>
        {
            FormInfo form = Site.NewForm(moduleId);
            form.EmailSendAction = 3;
            form.EmailSendTo = "office@example.com";
            FormController controller = AddFields(form, out FormControlInfo[] fields, "Answer", "Reason*");
            // The rule ties the Answer field, its value "yes" and the Reason field as the target;
            // the comment below states when Reason is hidden.
            new FormFieldRulesController().Add(new FormFieldRulesInfo(0, controller.FormInfo.FormID, fields[0].ID, "Answer", "yes", (byte)ControlType.TextBox, fields[1].ID));
            // With this setting, fields switched off by a rule are left out of the mail.
            Utility.SaveFormSettings(moduleId, new FormSettings { ExcludeFieldsHiddenByFieldRulesInEmails = true });
            // Name of the hidden input that carries the switched-off validators; NameOf turns it
            // into the posted name.
            string hidden = "ctl_ceb1ad59b2864732a1e4814ab87a5360";

            // The reason is hidden while the answer has no "yes": the browser posts its validator as switched off.
            WebClientSession visitor = new WebClientSession();
            HostPage page = Open(visitor, moduleId);
            // The input's value ends with the id of Reason's required validator, as served with no
            // "yes" in the answer.
            Assert.EndsWith(fields[1].Validators[0].ID, page.FormFields()[page.NameOf(hidden)]);
            // Reason is required but posted empty, and the post is still taken because its
            // validator is listed as off.
            Assert.Contains("Thank you", Submit(visitor, page, fields, "no " + moduleId, "").AssertServed().Text());
            XElement reason = Posts(moduleId).Descendants("Field").Single(f => (string)f.Attribute("ID") == fields[1].ID);
            // The stored field is marked as switched off by the rule.
            Assert.Equal("true", (string)reason.Attribute("DisabledByFieldRule"));
            string mail = MailFor("no " + moduleId);
            Assert.Contains("Answer: no " + moduleId, mail);
            // The setting keeps Reason's label out of the mail.
            Assert.DoesNotContain("Reason", mail);

            // Shown ("yes"), the browser's rule script leaves the list empty: the reason is required again.
            page = Open(visitor, moduleId);
            // An emptied list turns Reason's validator back on, and its empty value is refused.
            HostPage refused = visitor.PostBack(page, page.NameOf(hidden), "", page.NameOf(fields[0].ID), "yes", page.NameOf(fields[2].ID), "Send");
            Assert.Contains("A value is required", refused.AssertServed().Text());
            // Still only the first post is stored.
            Assert.Single(Posts(moduleId).Elements("Post"));
        });

        [Fact]
        public void PresetValuesRulesAndAlignmentAreShown() => Site.WithModule(moduleId =>
        {
            FormController controller = AddFields(Site.NewForm(moduleId), out FormControlInfo[] fields, "Pick", "Tags", "Note");
            ChangeField(controller, fields[0].ID, f =>
            {
                f.Type = ControlType.RadioButtonList;
                // The radio list stores the chosen item's value, and its choice is preset from the
                // URL parameter "pick".
                f.ListItemToSave = FormController.ListItemToSave.Value;
                f.AutoFillType = FormController.AutoFillType.Url;
                f.AutoFillFrom = "pick";
                f.ListItems.AddRange(new[] { new FMListItem("Apple", "a"), new FMListItem("Pear", "p") });
            });
            // A list box with one item, none selected, serves as the rule's source.
            ChangeField(controller, fields[1].ID, f => { f.Type = ControlType.ListBox; f.ListItems.Add(new FMListItem("Red", "r")); });
            ChangeField(controller, fields[2].ID, f => f.Text = "preset");
            // The "*.*" rule shows Note only when something is chosen in Tags.
            new FormFieldRulesController().Add(new FormFieldRulesInfo(0, controller.FormInfo.FormID, fields[1].ID, "Tags", "*.*", (byte)ControlType.ListBox, fields[2].ID));
            // ResponsiveLayout with a centred table gives the classes checked below.
            Utility.SaveFormSettings(moduleId, new FormSettings { ResponsiveLayout = true, FormTableAlignment = System.Web.UI.WebControls.HorizontalAlign.Center });

            // &pick=p presets the Pear item.
            HostPage page = new WebClientSession().Get(WebClientSession.ModuleUrl(moduleId, "") + "&pick=p").AssertServed();
            Assert.Matches("value=\"p\" checked=\"checked\"", page.Html);
            // Nothing chosen in the rule's source list: the target is hidden, whatever its own value.
            Assert.Matches(fields[2].ID + "div\"[^>]*style=\"[^\"]*display:none;", page.Html);
            // FormTableAlignment Center adds C5SLLC_center to the form's main element.
            Assert.Matches("class=\"c5sFormMain C5SLLC_width C5SLLC_center\"", page.Html);
        });

        [Fact]
        public void SurveyModeTakesOnePostPerUser() => Site.WithModule(moduleId =>
        {
            AddFields(Site.NewForm(moduleId), out FormControlInfo[] fields, "Name");
            Utility.SaveFormSettings(moduleId, new FormSettings { InSurveyMode = true });
            // The user is signed in, as survey mode counts posts per user.
            WebClientSession user = WebClientSession.SignIn("user", "user");
            HostPage page = Open(user, moduleId);
            Assert.Contains("Thank you", Submit(user, page, fields, "first").AssertServed().Text());

            HostPage again = Open(user, moduleId);
            // A second visit shows the notice instead of the form, and its field is not rendered.
            Assert.Contains("You have already sent this form", again.Text());
            Assert.DoesNotContain(fields[0].ID, again.Html);
            // Posting the page opened before the first post is refused in the same way.
            Assert.Contains("You have already sent this form", Submit(user, page, fields, "second").AssertServed().Text());
            // Only the first answer is stored.
            Assert.Equal("first", Posts(moduleId).Descendants("Answer").Single().Value);
        });

        // A form of one page: a text box a name (required when the name ends in '*'), then a submit button.
        private static FormController AddFields(FormInfo form, out FormControlInfo[] fields, params string[] names)
        {
            // Site.AddForm creates the form, and AddPage adds page 1 with the fields and a submit
            // button.
            FormController controller = Site.AddForm(form);
            fields = AddPage(controller, 1, true, names);
            // A fresh controller reads the form and its pages back as the module loads them.
            return new FormController(form.ModuleID);
        }

        // Fills page pageNum (added when missing) with text boxes and, when submit, a submit button.
        private static FormControlInfo[] AddPage(FormController controller, int pageNum, bool submit, params string[] names)
        {
            // An existing page of that number is filled again, not duplicated.
            FormPageInfo page = controller.Pages.FirstOrDefault(p => p.PageNum == pageNum);
            if (page == null)
            {
                // New page data starts with an empty Heading and Controls, which SetHeading and
                // AddControl work on.
                page = new FormPageInfo { FormID = controller.FormInfo.FormID, PageNum = pageNum, ShortName = "Page " + pageNum, TableColumns = 1,
                    PageData = "<Form><Heading></Heading><Controls/></Form>", CreatedDate = DateTime.Now, LastModifiedDate = DateTime.Now };
                // The database's new id is kept on the page so that UpdateFormPage below finds it.
                page.FormPageID = new FormPageController().AddFormPage(page);
                controller.Pages.Add(page);
            }
            // AddControl and UpdateControlValues run with CurrentPage on the page being edited, as
            // ChangeField does too.
            controller.FormInfo.CurrentPage = page;
            XDocument xDoc = XDocument.Parse(page.PageData);
            // One slot more for the submit button, which is always last; Submit relies on
            // fields.Last() being the button.
            FormControlInfo[] fields = new FormControlInfo[names.Length + (submit ? 1 : 0)];
            for (int i = 0; i < fields.Length; i++)
            {
                // Row i + 1, column "1": one column and one row per field.
                FormControlInfo field = controller.AddControl(xDoc, i < names.Length ? ControlType.TextBox : ControlType.SubmitButton, (i + 1).ToString(), "1");
                // The '*' is dropped from the name, and the button is named "Send", the value
                // Submit posts for it.
                field.FieldName = i < names.Length ? names[i].TrimEnd('*') : "Send";
                field.Label = field.FieldName;
                field.ButtonType = ButtonType.Button;
                field.Enabled = true;
                controller.UpdateControlValues(xDoc, field);
                // The required validator's id is read later through field.Validators[0].
                if (i < names.Length && names[i].EndsWith("*")) controller.AddValidatorControl(xDoc, field, ControlType.RequiredFieldValidator);
                fields[i] = field;
            }
            // The page gets as many rows as it has fields.
            page.TableRows = fields.Length;
            page.PageData = xDoc.ToString();
            // The edited XML is saved on the page; only what is written here reaches the database.
            new FormPageController().UpdateFormPage(page);
            return fields;
        }

        // Sets a page's heading as FormHeadingEdit saves it.
        private static void SetHeading(FormController controller, int pageNum, string html)
        {
            // The page must exist exactly once.
            FormPageInfo page = controller.Pages.Single(p => p.PageNum == pageNum);
            XDocument xDoc = XDocument.Parse(page.PageData);
            // The HTML is added as CDATA inside the existing Heading element.
            xDoc.Root.Element("Heading").Add(new XCData(html));
            page.PageData = xDoc.ToString();
            new FormPageController().UpdateFormPage(page);
        }

        // Changes a field of page 1 as the designer saves it.
        internal static void ChangeField(FormController controller, string id, Action<FormControlInfo> change)
        {
            // Always edits Pages[0], which the callers use as page 1.
            FormPageInfo page = controller.Pages[0];
            controller.FormInfo.CurrentPage = page;
            XDocument xDoc = XDocument.Parse(page.PageData);
            FormControlInfo field = controller.GetFormControlInfo(id);
            change(field);
            // The changed values are written back into the page's XML before it is saved.
            controller.UpdateControlValues(xDoc, field);
            page.PageData = xDoc.ToString();
            new FormPageController().UpdateFormPage(page);
        }

        // A web site on this machine for the module to call: answers each request by answer(path, body) and keeps
        // each request as "path?query body".
        private sealed class LoopbackSite : IDisposable
        {
            private readonly HttpListener _listener = new HttpListener();
            public readonly List<string> Requests = new List<string>();

            public LoopbackSite(string prefix, Func<string, string, string> answer)
            {
                // The prefix fixes the address and port the listener accepts.
                _listener.Prefixes.Add(prefix);
                _listener.Start();
                // A background loop answers one request at a time until the listener is closed.
                Task.Run(() =>
                {
                    while (_listener.IsListening)
                    {
                        // Closing the listener makes the pending GetContext throw; the filter
                        // drops only those exceptions, and the loop ends because IsListening is
                        // false.
                        try
                        {
                            HttpListenerContext context = _listener.GetContext();
                            // The whole body is read before answering, so it can be recorded and
                            // passed to answer.
                            string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                            // The list is written on the listener's thread, hence the lock.
                            lock (Requests) Requests.Add(context.Request.Url.PathAndQuery + " " + body);
                            // The answer is chosen by the path without its query, while the
                            // recorded entry keeps the query.
                            byte[] bytes = Encoding.UTF8.GetBytes(answer(context.Request.Url.AbsolutePath, body));
                            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                            context.Response.Close();
                        }
                        catch (Exception) when (!_listener.IsListening)
                        {
                        }
                    }
                });
            }

            public void Dispose()
            {
                // Stops the listener, which ends the loop as described above.
                _listener.Close();
            }
        }

        // The visitor's form of the module.
        private static HostPage Open(WebClientSession session, int moduleId)
        {
            // An empty control key selects the module's view, the visitor's form.
            return session.Get(WebClientSession.ModuleUrl(moduleId, "")).AssertServed();
        }

        // Posts the page back with the values in the fields' order, by the form's submit button.
        private static HostPage Submit(WebClientSession session, HostPage page, FormControlInfo[] fields, params string[] values)
        {
            // Pairs each field's posted name with its value for as many fields as values were
            // given, then adds the button. Fields [Name, Email, button] with one value "x" give
            // Name's name, "x", the button's name, "Send".
            string[] changes = fields.Take(values.Length).SelectMany((f, i) => new[] { page.NameOf(f.ID), values[i] })
                .Concat(new[] { page.NameOf(fields.Last().ID), "Send" }).ToArray();
            return session.PostBack(page, changes);
        }

        // The module's posts as the report reads them.
        private static XElement Posts(int moduleId)
        {
            try
            {
                // Yesterday to two days ahead covers every post made today; the first page of up
                // to 10 posts is read.
                return XElement.Parse(new FormDataController().GetFormResults(moduleId, DateTime.Today.AddDays(-1), DateTime.Today.AddDays(2), 1, 10));
            }
            catch (ArgumentException e) when (e.Message == "NoDataAvailable")
            {
                // With no posts GetFormResults throws, and an empty Report makes Descendants and
                // Elements return nothing.
                return new XElement("Report");
            }
        }

        // The body of a mail's part of the content type, its quoted-printable decoded.
        private static string Part(string mail, string contentType)
        {
            // Matches the part's content-type line, its quoted-printable header, a blank line,
            // then the body up to the next CRLF and boundary dashes.
            Match part = Regex.Match(mail, "content-type: " + contentType + "[^\r\n]*\r\ncontent-transfer-encoding: quoted-printable\r\n\r\n(.*?)\r\n--", RegexOptions.Singleline);
            Assert.True(part.Success, "no " + contentType + " part in " + mail);
            // Soft line breaks "=\r\n" are removed and each =XX, with upper-case hex only, becomes
            // the char of that byte.
            string bytes = Regex.Replace(part.Groups[1].Value.Replace("=\r\n", ""), "=([0-9A-F]{2})", m => ((char)Convert.ToByte(m.Groups[1].Value, 16)).ToString());
            // Latin-1 turns each char back into one byte, and the bytes are read as UTF-8:
            // "=C3=AB" becomes bytes C3 AB and then "ë".
            return Encoding.UTF8.GetString(Encoding.GetEncoding("iso-8859-1").GetBytes(bytes));
        }

        // The mail dropped into the host's mail folder that holds the text.
        private static string MailFor(string text)
        {
            // Returns the first file, in GetFiles' order, whose text contains the search text.
            string mail = Directory.GetFiles(MailFolder, "*.eml").Select(File.ReadAllText).FirstOrDefault(m => m.Contains(text));
            Assert.True(mail != null, "no mail with " + text);
            return mail;
        }
    }
}
