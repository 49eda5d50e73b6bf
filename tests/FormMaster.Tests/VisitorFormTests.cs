using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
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
        private static readonly string MailFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../host/App_Data/Mail"));

        [Fact]
        public void VisitorPostIsStoredAndMailedWithTheTemplate()
        {
            int moduleId = Site.NewModuleId();
            try
            {
                FormInfo form = Site.NewForm(moduleId);
                form.EmailSendAction = 3;
                form.EmailSendTo = "office@example.com;sales@example.com";
                form.EmailFromAction = 2;
                form.BccAddress = "archive@example.com";
                form.ReplyToAction = 4;
                FormController controller = AddFields(form, out FormControlInfo[] fields, "Name", "Email");
                form = controller.FormInfo;
                form.ReplyToControl = fields[1].ID;
                controller.Update(form);
                Utility.SaveFormSettings(moduleId, new FormSettings { TemplateType = TemplateType.Text, UseFieldForSubject = true, AppendToSubject = true, SubjectFieldValue = fields[0].ID });

                WebClientSession visitor = new WebClientSession();
                HostPage page = visitor.Get(WebClientSession.ModuleUrl(moduleId, "")).AssertServed();
                Assert.Contains("DRAMETEC_cmdSubmit_" + form.FormID, page.Html);
                HostPage after = Submit(visitor, page, fields, "Alice " + moduleId, "alice@example.com").AssertServed();
                Assert.Contains("Thank you", after.Text());

                XElement post = XElement.Parse(new FormDataController().GetFormResults(moduleId, DateTime.Today.AddDays(-1), DateTime.Today.AddDays(2), 1, 10));
                Assert.Equal(new[] { "Alice " + moduleId, "alice@example.com" }, post.Descendants("Answer").Select(a => a.Value));

                string mail = MailFor("Alice " + moduleId);
                Assert.Matches("(?m)^To: office@example.com, sales@example.com", mail);
                Assert.Matches("(?m)^X-Receiver: office@example.com, sales@example.com, archive@example.com\r$", mail);
                Assert.Matches("(?m)^From: .*owner@example.com", mail);
                Assert.Matches("(?m)^Reply-To: .*alice@example.com", mail);
                Assert.Matches("(?m)^Subject: Contact - Alice " + moduleId, mail);
                Assert.Contains("Name: Alice " + moduleId, mail);
                Assert.Contains("Email: alice@example.com", mail);
            }
            finally
            {
                Site.DeleteForm(moduleId);
            }
        }

        // A form of one page: a required text box per name, then a submit button.
        private static FormController AddFields(FormInfo form, out FormControlInfo[] fields, params string[] names)
        {
            form.TableRows = (byte)(names.Length + 1);
            FormController controller = Site.AddForm(form);
            FormPageInfo page = controller.Pages[0];
            XDocument xDoc = XDocument.Parse(page.PageData);
            fields = new FormControlInfo[names.Length + 1];
            for (int i = 0; i <= names.Length; i++)
            {
                FormControlInfo field = controller.AddControl(xDoc, i < names.Length ? ControlType.TextBox : ControlType.SubmitButton, (i + 1).ToString(), "1");
                field.FieldName = i < names.Length ? names[i] : "Send";
                field.Label = field.FieldName;
                field.ButtonType = ButtonType.Button;
                controller.UpdateControlValues(xDoc, field);
                if (i < names.Length) controller.AddValidatorControl(xDoc, field, ControlType.RequiredFieldValidator);
                fields[i] = field;
            }
            page.TableRows = names.Length + 1;
            page.PageData = xDoc.ToString();
            new FormPageController().UpdateFormPage(page);
            return new FormController(form.ModuleID);
        }

        // Posts the page back with the values in the fields' order, by the form's submit button.
        private static HostPage Submit(WebClientSession session, HostPage page, FormControlInfo[] fields, params string[] values)
        {
            string[] changes = fields.Take(values.Length).SelectMany((f, i) => new[] { page.NameOf(f.ID), values[i] })
                .Concat(new[] { page.NameOf(fields.Last().ID), "Send" }).ToArray();
            return session.PostBack(page, changes);
        }

        // The mail dropped into the host's mail folder that holds the text.
        private static string MailFor(string text)
        {
            string mail = Directory.GetFiles(MailFolder, "*.eml").Select(File.ReadAllText).FirstOrDefault(m => m.Contains(text));
            Assert.True(mail != null, "no mail with " + text);
            return mail;
        }
    }
}
