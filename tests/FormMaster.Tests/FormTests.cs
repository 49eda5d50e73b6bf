using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // A form as "Create form" and the option screens store it: FormController.Add/Update through
    // DataProvider.Instance() (PELNEREL_FormAdd/_FormUpdate), read back by CBO from PELNEREL_FormGet.
    public class FormTests
    {
        [Fact]
        public void AddedFormReadsBackWithItsFirstPage()
        {
            int moduleId = Site.NewModuleId();
            try
            {
                FormInfo form = Site.NewForm(moduleId);
                form.ConnectionString = "Data Source=elsewhere";
                FormController loaded = Site.AddForm(form);

                Assert.True(loaded.FormInfo.FormID > 0);
                Assert.Equal(moduleId, loaded.FormInfo.ModuleID);
                Assert.Equal("Contact", loaded.FormInfo.FormName);
                Assert.Equal("owner@example.com", loaded.FormInfo.FromAddress);
                Assert.Equal("", loaded.FormInfo.EmailSendFromControl);
                Assert.Equal(FormInfo.SendActions.Always, loaded.FormInfo.EmailSendAction);
                Assert.True(loaded.FormInfo.SaveData);
                Assert.False(loaded.FormInfo.UseCaptcha);
                Assert.Equal("Data Source=elsewhere", loaded.FormInfo.ConnectionString);
                FormPageInfo page = Assert.Single(loaded.Pages);
                Assert.Equal(1, page.PageNum);
                Assert.Equal("Page 1", page.ShortName);
            }
            finally
            {
                Site.DeleteForm(moduleId);
            }
            Assert.Null(new FormController(moduleId).FormInfo);
        }

        [Fact]
        public void UpdatedFormReadsBackChanged() => Site.WithModule(moduleId =>
        {
            FormController controller = Site.AddForm(Site.NewForm(moduleId));
            FormInfo form = controller.FormInfo;
            form.FormName = "Feedback";
            form.FromAddress = "";
            form.EmailSendFromControl = "txtEmail";
            form.UseCaptcha = true;
            form.TableColumns = 3;
            form.FormQuery = "Select 1";
            form.LastModifiedByID = 2;
            controller.Update(form);

            FormInfo loaded = new FormController(moduleId).FormInfo;
            Assert.Equal(form.FormID, loaded.FormID);
            Assert.Equal("Feedback", loaded.FormName);
            Assert.Equal("", loaded.FromAddress);
            Assert.Equal("txtEmail", loaded.EmailSendFromControl);
            Assert.True(loaded.UseCaptcha);
            Assert.Equal(3, loaded.TableColumns);
            Assert.Equal("Select 1", loaded.FormQuery);
            Assert.Equal(2, loaded.LastModifiedByID);
        });
    }
}
