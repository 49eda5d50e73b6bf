/*
 * Tests the module's export and import end to end. Each test builds a form in a new module through
 * the business controllers. Copy then moves it to a second module by driving the host's export and
 * import screens over HTTP as the administrator. The result is read back through the same
 * controllers. The tests check what travels with the copy, what happens when the target already
 * has a form, and that special characters in rule values survive. Each test deletes both modules'
 * forms in finally, so a failed assertion still cleans up.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // The module's content as the host moves it (FormDataController as IPortable): the administrator exports one
    // module (ctl=ExportModule) and imports that text into another (ctl=ImportModule), through HTTP requests to the host.
    public class PortableTests
    {
        /// <summary>
        /// The source form comes from HandlerTests.CascadeForm, which returns the ID of a child
        /// list whose ParentControlID names the region control. The test then adds a second page,
        /// changed settings, one field rule and one mapping, so each kind of content can be checked
        /// on the copy.
        /// </summary>
        [Fact]
        public void ImportedModuleGetsTheFormPagesSettingsRulesAndMappings()
        {
            int moduleId = Site.NewModuleId(), copyId = Site.NewModuleId();
            try
            {
                string country = HandlerTests.CascadeForm(moduleId);
                FormController source = new FormController(moduleId);
                int formId = source.FormInfo.FormID;
                // The parent ID is read from the source so the copy can be checked against it.
                // This shows that control IDs are carried over unchanged rather than renumbered.
                string region = source.GetFormControlInfo(country).ParentControlID;
                new FormPageController().AddFormPage(new FormPageInfo
                {
                    FormID = formId, PageNum = 2, TableColumns = 1, TableRows = 1, Title = "More", ShortName = "Page 2",
                    PageData = "<Form><Controls /></Form>", CreatedByID = 1, CreatedDate = DateTime.Now, LastModifiedByID = 1, LastModifiedDate = DateTime.Now
                });
                FormSettings settings = Utility.GetFormSettings(moduleId);
                settings.WizardNextText = "Onwards";
                settings.SendHtmlEmail = true;
                Utility.SaveFormSettings(moduleId, settings);
                new FormFieldRulesController().Add(new FormFieldRulesInfo(0, formId, region, "Region", "EU", 2, country));
                new FormMappingController().Add(new List<FormMappingInfo> { new FormMappingInfo
                {
                    FormID = formId, FormField = "Region", TableField = "RegionCode", DataType = "nvarchar", Length = 20, Nullable = true, PageNum = 1
                } });

                Copy(moduleId, copyId);

                FormController copy = new FormController(copyId);
                // The copy gets a form row of its own, so its FormID differs, while its name and
                // sender address come from the source.
                Assert.NotEqual(formId, copy.FormInfo.FormID);
                Assert.Equal("Contact", copy.FormInfo.FormName);
                Assert.Equal("owner@example.com", copy.FormInfo.FromAddress);
                Assert.Equal(new[] { "Page 1", "Page 2" }, copy.Pages.OrderBy(p => p.PageNum).Select(p => p.ShortName));
                FormControlInfo child = copy.GetFormControlInfo(country);
                Assert.Equal(region, child.ParentControlID);
                // The child list's items keep their categories in the order the cascade form gave
                // them.
                Assert.Equal(new[] { "EU", "AS", "EU" }, child.ListItems.Select(i => i.Category));
                FormSettings copied = Utility.GetFormSettings(copyId);
                Assert.Equal("Onwards", copied.WizardNextText);
                Assert.True(copied.SendHtmlEmail);
                FormFieldRulesInfo rule = Assert.Single(new FormFieldRulesController().GetByForm(copy.FormInfo.FormID));
                // The rule still points at the same source and target control IDs. That only holds
                // because controls keep their IDs in the copy.
                Assert.Equal(new[] { region, "Region", "EU", country }, new[] { rule.SourceField, rule.SourceFieldName, rule.ContainsValue, rule.FormFields });
                FormMappingInfo mapping = Assert.Single(new FormMappingController().GetByForm(copy.FormInfo.FormID));
                Assert.Equal(new object[] { "Region", "RegionCode", "nvarchar", 20, true, 1 },
                    new object[] { mapping.FormField, mapping.TableField, mapping.DataType, mapping.Length, mapping.Nullable, mapping.PageNum });
            }
            finally
            {
                Site.DeleteForm(moduleId);
                Site.DeleteForm(copyId);
            }
        }

        /// <summary>
        /// A target that already has a form is overwritten in place. Its FormID stays oldFormId,
        /// while its name, single page and controls come from the source. The old form's rule is
        /// removed rather than merged with the imported ones.
        /// </summary>
        [Fact]
        public void ImportIntoAModuleWithAFormReplacesItsContent()
        {
            int moduleId = Site.NewModuleId(), targetId = Site.NewModuleId();
            try
            {
                string country = HandlerTests.CascadeForm(moduleId);
                FormInfo old = Site.NewForm(targetId);
                old.FormName = "Old";
                int oldFormId = Site.AddForm(old).FormInfo.FormID;
                new FormFieldRulesController().Add(new FormFieldRulesInfo(0, oldFormId, "ctl_x", "X", "1", 2, "ctl_y"));

                Copy(moduleId, targetId);

                FormController target = new FormController(targetId);
                Assert.Equal(oldFormId, target.FormInfo.FormID);
                Assert.Equal("Contact", target.FormInfo.FormName);
                Assert.Single(target.Pages);
                Assert.NotNull(target.GetFormControlInfo(country));
                Assert.Empty(new FormFieldRulesController().GetByForm(oldFormId));
            }
            finally
            {
                Site.DeleteForm(moduleId);
                Site.DeleteForm(targetId);
            }
        }

        /// <summary>
        /// Checks that &lt;, &gt; and &amp; in a rule's field name and value reach the imported
        /// rule unchanged after passing through the export text.
        /// </summary>
        [Fact]
        public void RuleValuesWithAnAmpersandOrAngleBracketsSurviveTheCopy()
        {
            int moduleId = Site.NewModuleId(), copyId = Site.NewModuleId();
            try
            {
                int formId = Site.AddForm(Site.NewForm(moduleId)).FormInfo.FormID;
                new FormFieldRulesController().Add(new FormFieldRulesInfo(0, formId, "ctl_x", "Dept <UK>", "R&D", 2, "ctl_y"));

                Copy(moduleId, copyId);

                FormFieldRulesInfo rule = Assert.Single(new FormFieldRulesController().GetByForm(new FormController(copyId).FormInfo.FormID));
                Assert.Equal(new[] { "Dept <UK>", "R&D" }, new[] { rule.SourceFieldName, rule.ContainsValue });
            }
            finally
            {
                Site.DeleteForm(moduleId);
                Site.DeleteForm(copyId);
            }
        }

        // Exports module from and imports the content into module to as the administrator does in a browser.
        private static void Copy(int from, int to)
        {
            // An anonymous request for the export screen must be redirected to the login page
            // before the administrator signs in and repeats it.
            string export = WebClientSession.ModuleUrl(from, "ExportModule");
            Assert.EndsWith("/Login.aspx", new WebClientSession().Get(export).Url.AbsolutePath);
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            HostPage exported = admin.Get(export).AssertServed();
            // The export text is read from the export page's txtContent box. It is posted
            // unchanged into the import page's txtContent box together with the cmdImport button,
            // as a browser would send it.
            string content = exported.FormFields()[exported.NameOf("txtContent")];
            HostPage import = admin.Get(WebClientSession.ModuleUrl(to, "ImportModule")).AssertServed();
            HostPage imported = admin.PostBack(import, import.NameOf("txtContent"), content, import.NameOf("cmdImport"), "Import").AssertServed();
            Assert.Contains("Imported into module " + to, imported.Html);
            // Called after the import, before the test reads the copy back through the
            // controllers; the screen tests' Form and AddFields helpers also call it before
            // reading.
            Site.Request();
        }
    }
}
