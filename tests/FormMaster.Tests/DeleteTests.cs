using System;
using System.Data.SqlClient;
using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // The report's deletes: FormDataController.Delete and DeleteRange open their own SqlConnection and
    // SqlTransaction and delete the files (PELNEREL_FormFileDataDelete) and the posts (PELNEREL_FormDataDelete,
    // _FormDataDeleteRange) in it.
    public class DeleteTests
    {
        [Fact]
        public void DeleteRemovesThePostAndItsFilesTogether() => Site.WithModule(moduleId =>
        {
            FormController controller = Site.AddForm(Site.NewForm(moduleId));
            FormDataController posts = new FormDataController();
            int deleted = posts.Add(Site.NewPost(controller.FormInfo, "gone"));
            int kept = posts.Add(Site.NewPost(controller.FormInfo, "kept"));
            FormFileDataController files = new FormFileDataController();
            files.Add(Site.NewFile(controller.FormInfo, deleted));

            posts.Delete(moduleId, deleted, controller.FormInfo);

            Assert.Null(posts.Get(deleted, moduleId));
            Assert.Empty(files.GetByFormData(deleted));
            Assert.NotNull(posts.Get(kept, moduleId));
        });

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

        [Fact]
        public void DeleteRangeRemovesTheModulesPostsOfTheRangeAndTheirFiles()
        {
            int moduleId = Site.NewModuleId();
            int otherModuleId = Site.NewModuleId();
            try
            {
                FormInfo form = Site.AddForm(Site.NewForm(moduleId)).FormInfo;
                FormInfo otherForm = Site.AddForm(Site.NewForm(otherModuleId)).FormInfo;
                FormDataController posts = new FormDataController();
                int first = posts.Add(Site.NewPost(form, "first"));
                int second = posts.Add(Site.NewPost(form, "second"));
                int other = posts.Add(Site.NewPost(otherForm, "other"));
                FormFileDataController files = new FormFileDataController();
                files.Add(Site.NewFile(form, first));

                Site.Request();
                posts.DeleteRange(form, moduleId, form.CreatedDate.AddDays(-1), form.CreatedDate.AddDays(1), Site.ModulePath);

                Assert.Null(posts.Get(first, moduleId));
                Assert.Null(posts.Get(second, moduleId));
                Assert.Empty(files.GetByFormData(first));
                Assert.NotNull(posts.Get(other, otherModuleId));
            }
            finally
            {
                Site.DeleteForm(moduleId);
                Site.DeleteForm(otherModuleId);
            }
        }
    }
}
