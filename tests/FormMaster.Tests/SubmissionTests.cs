using System;
using System.Data;
using System.Linq;
using System.Threading;
using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // Posts stored by FormDataController.Add (PELNEREL_FormDataAdd) and listed by its List, as the report and the
    // download read them: GetFormResults reads one page of posts as XML (first result set of PELNEREL_FormDataList)
    // and the number of posts in the date range (second result set), which List hands on in the "Records" table.
    public class SubmissionTests
    {
        [Fact]
        public void DateRangeLimitsPostsAndTotal()
        {
            int moduleId = Site.NewModuleId();
            int clockModuleId = Site.NewModuleId();
            try
            {
                FormInfo form = Site.AddForm(Site.NewForm(moduleId)).FormInfo;
                FormDataController posts = new FormDataController();
                int early = posts.Add(Site.NewPost(form, "early"));
                Thread.Sleep(1500);
                // The database's clock between the two posts: the creation date of another form.
                DateTime between = Site.AddForm(Site.NewForm(clockModuleId)).FormInfo.CreatedDate;
                Thread.Sleep(1500);
                int late = posts.Add(Site.NewPost(form, "late"));

                DataSet before = List(moduleId, between.AddDays(-1), between, 1, 10);
                Assert.Equal(new[] { early }, PostIds(before));
                Assert.Equal(1, Total(before));
                DataSet after = List(moduleId, between, between.AddDays(1), 1, 10);
                Assert.Equal(new[] { late }, PostIds(after));
                Assert.Equal(1, Total(after));
                Assert.Equal(new[] { early, late }, PostIds(List(moduleId, between.AddDays(-1), between.AddDays(1), 1, 10)));
                ArgumentException none = Assert.Throws<ArgumentException>(() => List(moduleId, between.AddDays(-10), between.AddDays(-9), 1, 10));
                Assert.Equal("NoDataAvailable", none.Message);
                // A post is read within its own module only.
                Assert.Null(posts.Get(late, clockModuleId));
            }
            finally
            {
                Site.DeleteForm(moduleId);
                Site.DeleteForm(clockModuleId);
            }
        }

        private static DataSet List(int moduleId, DateTime dtStart, DateTime dtEnd, int pageNum, int pageSize)
        {
            Site.Request();
            return new FormDataController().List(moduleId, dtStart, dtEnd, pageNum, pageSize, Site.ModulePath);
        }

        private static int[] PostIds(DataSet results)
        {
            return results.Tables[0].Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["FormDataID"])).ToArray();
        }

        private static int Total(DataSet results)
        {
            return Convert.ToInt32(results.Tables["Records"].Rows[0]["RecordCount"]);
        }
    }
}
