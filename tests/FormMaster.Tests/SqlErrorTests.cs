using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using VelsaLia.FormMaster.Business;
using VelsaLia.FormMaster.Data;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // A query the database refuses reaches the module as the SqlException SQL Server would raise, and the
    // form query's test (FormController.GetQueryData over DataProvider.ExecuteSQL) shows its message.
    public class SqlErrorTests
    {
        [Fact]
        public void BadQueryRaisesSqlExceptionWithTheDatabaseMessage()
        {
            SqlException error = Assert.Throws<SqlException>(() => DataProvider.Instance().ExecuteSQL("", "SELECT NoSuchColumn FROM PELNEREL_Form"));

            Assert.Contains("NoSuchColumn", error.Message, StringComparison.OrdinalIgnoreCase);
        }

        [Fact]
        public void FormQueryTestShowsTheErrorThenResults() => Site.WithModule(moduleId =>
        {
            FormController controller = Site.AddForm(Site.NewForm(moduleId));

            DataTable refused = controller.GetQueryData("", "Select FormName From PELNEREL_Form Where NoSuchColumn = 1");
            Assert.Equal("Results", refused.Columns[0].ColumnName);
            Assert.Contains("NoSuchColumn", (string)refused.Rows[0]["Results"], StringComparison.OrdinalIgnoreCase);

            DataTable answered = controller.GetQueryData("", "Select FormName From PELNEREL_Form");
            Assert.Contains("Contact", answered.Rows.Cast<DataRow>().Select(r => r["FormName"]));
        });
    }
}
