using System;
using System.Data.SqlClient;
using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // The report's deletes (ReportTests) run in one transaction: FormDataController.Delete opens its own
    // SqlConnection and SqlTransaction and deletes the files (PELNEREL_FormFileDataDelete) and the post
    // (PELNEREL_FormDataDelete) in it, so a failure leaves both.
    public class DeleteTests
    {
        [Fact]
        public void FailedDeleteRollsBackThePostAndItsFiles() => Site.WithModule(moduleId =>
        {
            // The post's external table is missing: its DELETE fails after the post's rows were deleted in the transaction.
            FormInfo form = Site.NewForm(moduleId);
            form.ExtTableName = "NoSuchTable" + moduleId;
            form.ExtIdentityColumn = "ID";
            FormController controller = Site.AddForm(form);
            FormDataController posts = new FormDataController();
            int post = posts.Add(Site.NewPost(controller.FormInfo, "stays"));
            FormFileDataController files = new FormFileDataController();
            files.Add(Site.NewFile(controller.FormInfo, post));
            controller.FormInfo.UseExtTable = true;

            SqlException error = Assert.Throws<SqlException>(() => posts.Delete(moduleId, post, controller.FormInfo));

            Assert.Contains("NoSuchTable" + moduleId, error.Message, StringComparison.OrdinalIgnoreCase);
            Assert.NotNull(posts.Get(post, moduleId));
            Assert.Single(files.GetByFormData(post));
        });
    }
}
