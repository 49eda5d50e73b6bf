/*
 * Drives the submissions report and the uploaded-files screen over HTTP as the signed-in
 * administrator. Posts and files are added directly through FormDataController and
 * FormFileDataController. Screens are worked by posting back with __EVENTTARGET set to a control's
 * full name, which is built from the Report or Files prefix. Results are scraped from the rendered
 * HTML with regular expressions (Column, FileNames, SortLink, PagerLink) and checked against what
 * the controllers return afterwards. Most tests run inside Site.WithModule. The date-range delete
 * test makes two modules itself so it can show the other module's post is kept.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // The submissions report (mctl=report: list, one post by fdid, exports, edit, deletes) and the uploaded files
    // screen (mctl=files) with the download page Render.aspx, as the administrator uses them through the host.
    public class ReportTests
    {
        /// <summary>
        /// Naming prefix of the report's controls inside the dispatcher. Joined with a control ID
        /// it gives the posted name, for example Report + "cmdView" as the event target.
        /// </summary>
        private const string Report = "FormDispatcher$FormReport$";
        private const string Files = "FormDispatcher$FormMasterFiles$";

        /// <summary>
        /// The list shows both posts, a range before any post shows none, and fdid narrows the page
        /// and its CSV export to one post.
        /// </summary>
        [Fact]
        public void ReportListsThePostsOfTheDateRangeAndOnePostByFdid() => Site.WithModule(moduleId =>
        {
            FormInfo form = NewForm(moduleId).FormInfo;
            FormDataController posts = new FormDataController();
            posts.Add(Site.NewPost(form, "Ann"));
            int bob = posts.Add(Site.NewPost(form, "Bob"));
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");

            HostPage list = admin.Get(ReportUrl(moduleId)).AssertServed();
            Assert.Equal(new[] { "Ann", "Bob" }, Column(list, "Name"));
            // The date is taken relative to the form's creation date, so a range of that one day
            // ends before any post was made.
            string yesterday = form.CreatedDate.AddDays(-1).ToString("yyyy-MM-dd");
            HostPage none = admin.PostBack(list, Report + "txtStartDate", yesterday, Report + "txtEndDate", yesterday,
                "__EVENTTARGET", Report + "cmdView", "__EVENTARGUMENT", "").AssertServed();
            Assert.Contains("There are no submissions in this date range.", none.Text());
            Assert.Empty(Column(none, "Name"));

            HostPage one = admin.Get(ReportUrl(moduleId, "fdid=" + bob)).AssertServed();
            Assert.Equal(new[] { "Bob" }, Column(one, "Name"));
            Assert.Contains("Showing one submission.", one.Text());
            // Its exports hold that post only.
            HostPage csv = Click(admin, one, "cmdCsv");
            // The second CSV line, the first after the header, starts with the quoted ID of Bob's
            // post, for example "42" in quotes for post 42.
            Assert.Equal("\"" + bob + "\"", csv.Html.Split('\n')[1].Split(',')[0]);
            Assert.DoesNotContain("Ann", csv.Html);
        });

        [Fact]
        public void ExportsHoldEveryPostInEachFormat() => Site.WithModule(moduleId =>
        {
            FormInfo form = NewForm(moduleId).FormInfo;
            FormDataController posts = new FormDataController();
            // 21 posts is one more than the grid's page of 20 (see ReportPagesAndSorts), so a
            // complete export shows that exports ignore paging.
            int[] ids = Enumerable.Range(1, 21).Select(n => posts.Add(Site.NewPost(form, "P" + n))).ToArray();
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            HostPage report = admin.Get(ReportUrl(moduleId)).AssertServed();

            // Each entry reads button:content-type prefix:file extension and is split on ':'. The
            // Excel 2007 button is expected to answer with the same type and .xls extension as the
            // Excel one.
            string[] formats = { "cmdCsv:text/csv:.csv", "cmdTab:text/tab-separated-values:.txt", "cmdExcel:application/vnd.ms-excel:.xls",
                "cmdExcel2007:application/vnd.ms-excel:.xls", "cmdWord:application/msword:.doc", "cmdPDF:application/pdf:.pdf" };
            foreach (string[] format in formats.Select(f => f.Split(':')))
            {
                HostPage file = Click(admin, report, format[0]);
                Assert.Equal(200, file.StatusCode);
                Assert.StartsWith(format[1], file.Headers["Content-Type"]);
                // The filename must be "Contact-" followed by digits and dashes, then the
                // extension. Regex.Escape keeps the extension's dot literal.
                Assert.Matches("^attachment; filename=\"Contact-[0-9-]+" + Regex.Escape(format[2]) + "\"$", file.Headers["Content-Disposition"]);
                if (format[0] == "cmdPDF")
                {
                    // The PDF body is binary, so only its header is checked.
                    Assert.StartsWith("%PDF-", file.Html);
                    continue;
                }
                // All 21 posts, not the report's first page of 20.
                Assert.Contains("P21", file.Html);
                // Each ID must stand between delimiters: >, a quote or a newline before it, and <,
                // a quote or a tab after it. This keeps ID 5 from matching inside 15. All 21 IDs
                // must be found in every non-PDF format.
                Assert.Equal(21, ids.Count(id => Regex.IsMatch(file.Html, "[>\"\\n]" + id + "[<\"\\t]")));
            }
            HostPage csv = Click(admin, report, "cmdCsv");
            // CSV rows are separated by CRLF. The header holds the three fixed columns, then the
            // form's one field, Name.
            Assert.Equal("\"FormDataID\",\"Submit Date\",\"Submitted By\",\"Name\"", csv.Html.Split(new[] { "\r\n" }, StringSplitOptions.None)[0]);
            // The last non-empty row belongs to P21, the last post added. Its submitter shows as
            // Anonymous.
            Assert.EndsWith(",\"Anonymous\",\"P21\"", csv.Html.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries).Last());
            HostPage tab = Click(admin, report, "cmdTab");
            Assert.EndsWith("\tAnonymous\tP21", tab.Html.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries).Last());
        });

        [Fact]
        public void ReportPagesAndSorts() => Site.WithModule(moduleId =>
        {
            FormInfo form = NewForm(moduleId).FormInfo;
            FormDataController posts = new FormDataController();
            // Names are zero-padded (P01 to P22) so a text sort on Name matches their numeric
            // order.
            for (int n = 1; n <= 22; n++) posts.Add(Site.NewPost(form, "P" + n.ToString("00")));
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");

            HostPage first = admin.Get(ReportUrl(moduleId)).AssertServed();
            Assert.Equal(20, Column(first, "Name").Length);
            Assert.Contains("Page 1 of 2, items 1 to 20 of 22.", first.Text());
            // The pager's "next" button, posted with its text ">", opens page two, which holds the
            // remaining two posts.
            HostPage second = admin.PostBack(first, first.NameOf("next"), ">").AssertServed();
            Assert.Equal(new[] { "P21", "P22" }, Column(second, "Name"));
            // The Name sort link is clicked twice; after the second click P22 comes before P21.
            HostPage down = admin.PostBack(second, "__EVENTTARGET", SortLink(second, "Name"), "__EVENTARGUMENT", "").AssertServed();
            down = admin.PostBack(down, "__EVENTTARGET", SortLink(down, "Name"), "__EVENTARGUMENT", "").AssertServed();
            Assert.Equal(new[] { "P22", "P21" }, Column(down, "Name"));
            HostPage back = admin.PostBack(down, down.NameOf("first"), "<<").AssertServed();
            Assert.Equal("P20", Column(back, "Name")[0]);
        });

        [Fact]
        public void EditSavesAMultiPagePostWithAnUploadedFileServedFromDisk() => Site.WithModule(moduleId =>
        {
            FormController controller = NewForm(moduleId, true);
            FormDataController posts = new FormDataController();
            posts.Add(Site.NewPost(controller.FormInfo, "Ann"));
            int post = posts.Add(Site.NewPost(controller.FormInfo, "Bob"));
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            HostPage report = admin.Get(ReportUrl(moduleId)).AssertServed();

            // r1 is the grid's second row, Bob's post, since rows appear in the order the posts
            // were added.
            HostPage edit = admin.PostBack(report, "__EVENTTARGET", Report + "dgFormReport$r1$edit", "__EVENTARGUMENT", "").AssertServed();
            string nameField = edit.NameOf(ControlId(controller, "Name"));
            Assert.Equal("Bob", edit.FormFields()[nameField]);
            // shown as a wizard: its script in the page's head, the panel under the class the wizard script selects
            Assert.Contains("assets/js/jquery-formToWizard.js", edit.Html);
            // The wizard panel's class ends with the FormID, so each form gets its own class.
            Assert.Contains("class=\"C5SLLC_wizard_" + controller.FormInfo.FormID + "\"", edit.Html);
            // The upload is keyed by the file field's posted name (Report prefix plus control ID),
            // and the value pairs the file name with its bytes.
            var upload = new Dictionary<string, KeyValuePair<string, byte[]>>
            {
                { Report + ControlId(controller, "CV"), new KeyValuePair<string, byte[]>("cv.txt", Encoding.ASCII.GetBytes("Bob's CV")) }
            };
            HostPage saved = admin.PostBack(edit, upload, nameField, "Robert", "__EVENTTARGET", Report + "cmdSubmit", "__EVENTARGUMENT", "").AssertServed();
            Assert.Equal(new[] { "Ann", "Robert" }, Column(saved, "Name"));

            // The stored FormData is XML of Field elements, each with a Question and
            // Answers/Answer. Saving replaced Bob's answer with Robert.
            XElement stored = XElement.Parse(posts.Get(post, moduleId).FormData);
            Assert.Equal("Robert", stored.Descendants("Field").First(f => (string)f.Element("Question") == "Name").Element("Answers").Element("Answer").Value);
            FormFileDataInfo file = new FormFileDataController().GetByFormData(post).Single();
            // InDB is false because the CV field keeps files on disk. An anonymous session still
            // gets the file here because the download option tested in
            // DownloadGoesToSignedInUsersOnlyUnderAuthFileDownloads is not turned on for this
            // module.
            Assert.False(file.InDB);
            Assert.Equal("cv.txt", file.OrigFileName);
            HostPage download = new WebClientSession().Get("DesktopModules/VelsaLia_FormMaster/Render.aspx?FileDataId=" + file.FileDataId);
            Assert.Equal("Bob's CV", download.Html);
            Assert.Equal("attachment;filename=\"cv.txt\"", download.Headers["Content-Disposition"]);
        });

        [Fact]
        public void EditShowsTheStoredValueOfAnEncryptedHiddenField() => Site.WithModule(moduleId =>
        {
            // The hidden field is stored with EncryptField set. The edit screen must show the
            // value held in the post, "Ann", rather than its encrypted form.
            AddField(Site.AddForm(Site.NewForm(moduleId)), 0, ControlType.HiddenField, "Name", true);
            FormController controller = new FormController(moduleId);
            new FormDataController().Add(Site.NewPost(controller.FormInfo, "Ann"));
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            HostPage report = admin.Get(ReportUrl(moduleId)).AssertServed();

            HostPage edit = admin.PostBack(report, "__EVENTTARGET", Report + "dgFormReport$r0$edit", "__EVENTARGUMENT", "").AssertServed();
            Assert.Equal("Ann", edit.FormFields()[edit.NameOf(ControlId(controller, "Name"))]);
        });

        [Fact]
        public void DeleteRemovesOnePost() => Site.WithModule(moduleId =>
        {
            FormInfo form = NewForm(moduleId).FormInfo;
            FormDataController posts = new FormDataController();
            int ann = posts.Add(Site.NewPost(form, "Ann")), bob = posts.Add(Site.NewPost(form, "Bob"));
            FormFileDataController files = new FormFileDataController();
            files.Add(Site.NewFile(form, ann));
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            HostPage report = admin.Get(ReportUrl(moduleId)).AssertServed();

            // r0$btn is the first row's delete button. Deleting Ann's post must also remove the
            // file linked to it.
            HostPage after = admin.PostBack(report, "__EVENTTARGET", Report + "dgFormReport$r0$btn", "__EVENTARGUMENT", "").AssertServed();
            Assert.Equal(new[] { "Bob" }, Column(after, "Name"));
            Assert.Null(posts.Get(ann, moduleId));
            Assert.Empty(files.GetByFormData(ann));
            Assert.NotNull(posts.Get(bob, moduleId));
        });

        [Fact]
        public void DateRangeDeleteRemovesTheModulesPostsOfTheRangeOnly()
        {
            int moduleId = Site.NewModuleId(), otherModuleId = Site.NewModuleId();
            try
            {
                FormInfo form = NewForm(moduleId).FormInfo;
                FormInfo other = NewForm(otherModuleId).FormInfo;
                FormDataController posts = new FormDataController();
                int[] ids = { posts.Add(Site.NewPost(form, "Ann")), posts.Add(Site.NewPost(form, "Bob")) };
                int kept = posts.Add(Site.NewPost(other, "Cy"));
                FormFileDataController files = new FormFileDataController();
                files.Add(Site.NewFile(form, ids[0]));
                WebClientSession admin = WebClientSession.SignIn("admin", "admin");
                HostPage report = admin.Get(ReportUrl(moduleId)).AssertServed();
                // Both dates are taken from the form's creation date: today covers the posts just
                // added, and yesterday covers none of them.
                string today = form.CreatedDate.ToString("yyyy-MM-dd"), yesterday = form.CreatedDate.AddDays(-1).ToString("yyyy-MM-dd");

                // Deleting a range of the day before removes nothing.
                admin.PostBack(report, Report + "txtStartDate", yesterday, Report + "txtEndDate", yesterday,
                    "__EVENTTARGET", Report + "cmdDelete", "__EVENTARGUMENT", "");
                Assert.All(ids, id => Assert.NotNull(posts.Get(id, moduleId)));

                // Without a start date the page refuses the delete.
                admin.PostBack(report, Report + "txtStartDate", "", "__EVENTTARGET", Report + "cmdDelete", "__EVENTARGUMENT", "");
                Assert.All(ids, id => Assert.NotNull(posts.Get(id, moduleId)));

                // A range of the creation day deletes both of this module's posts and their file.
                // The other module's post from the same day is kept.
                HostPage after = admin.PostBack(report, Report + "txtStartDate", today, Report + "txtEndDate", today,
                    "__EVENTTARGET", Report + "cmdDelete", "__EVENTARGUMENT", "");
                Assert.Equal(200, after.StatusCode);
                Assert.Empty(Column(after, "Name"));
                Assert.All(ids, id => Assert.Null(posts.Get(id, moduleId)));
                Assert.Empty(files.GetByFormData(ids[0]));
                Assert.NotNull(posts.Get(kept, otherModuleId));
            }
            finally
            {
                Site.DeleteForm(moduleId);
                Site.DeleteForm(otherModuleId);
            }
        }

        /// <summary>
        /// The setup adds 21 files: linked.txt on the post, unlinked.txt with post -1, and f01 to
        /// f19 on the post.
        /// </summary>
        [Fact]
        public void FilesScreenListsSearchesSortsPagesAndDeletesUnlinkedFilesOnly() => Site.WithModule(moduleId =>
        {
            FormInfo form = NewForm(moduleId).FormInfo;
            int post = new FormDataController().Add(Site.NewPost(form, "Ann"));
            FormFileDataController files = new FormFileDataController();
            int linked = files.Add(Site.NewFile(form, post, "linked.txt"));
            int unlinked = files.Add(Site.NewFile(form, -1, "unlinked.txt"));
            for (int n = 1; n <= 19; n++) files.Add(Site.NewFile(form, post, "f" + n.ToString("00") + ".txt"));
            WebClientSession admin = WebClientSession.SignIn("admin", "admin");

            HostPage list = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=files")).AssertServed();
            // Names sort as text, so f01 to f19 and linked.txt fill the first page of 20 and
            // unlinked.txt is left for page two.
            Assert.Equal(20, FileNames(list).Length);
            Assert.Equal("f01.txt", FileNames(list)[0]);
            Assert.Contains("Render.aspx?FileDataId=" + linked + "\"", list.Html);
            HostPage page2 = admin.PostBack(list, "__EVENTTARGET", PagerLink(list, "&gt;"), "__EVENTARGUMENT", "").AssertServed();
            Assert.Equal(new[] { "unlinked.txt" }, FileNames(page2));

            // The search matches "linked" anywhere in the name, so both linked.txt and
            // unlinked.txt are found.
            HostPage found = admin.PostBack(page2, Files + "txtFileName", "linked", "__EVENTTARGET", Files + "cmdSearch", "__EVENTARGUMENT", "").AssertServed();
            Assert.Equal(new[] { "linked.txt", "unlinked.txt" }, FileNames(found));
            // dgFiles$ctl01$ctl00 is the header's first link; clicking it reverses the order,
            // putting unlinked.txt first.
            HostPage sorted = admin.PostBack(found, "__EVENTTARGET", Files + "dgFiles$ctl01$ctl00", "__EVENTARGUMENT", "").AssertServed();
            Assert.Equal(new[] { "unlinked.txt", "linked.txt" }, FileNames(sorted));

            // Only the file of no post has a Delete link; it deletes the file.
            Assert.Single(Regex.Matches(sorted.Html, ">Delete</a>"));
            // ctl02$ctl00 is the first data row's link, which is unlinked.txt's Delete link.
            HostPage deleted = admin.PostBack(sorted, "__EVENTTARGET", Files + "dgFiles$ctl02$ctl00", "__EVENTARGUMENT", "").AssertServed();
            Assert.Equal(new[] { "linked.txt" }, FileNames(deleted));
            DataRow[] left = files.GetFilesByModuleID(moduleId).Rows.Cast<DataRow>().ToArray();
            // 20 files remain: f01 to f19 and linked.txt.
            Assert.Equal(20, left.Length);
            Assert.DoesNotContain(left, r => Convert.ToInt32(r["FileDataId"]) == unlinked);
        });

        [Fact]
        public void DownloadGoesToSignedInUsersOnlyUnderAuthFileDownloads() => Site.WithModule(moduleId =>
        {
            FormInfo form = NewForm(moduleId).FormInfo;
            int file = new FormFileDataController().Add(Site.NewFile(form, -1, "notes.txt"));
            string url = "DesktopModules/VelsaLia_FormMaster/Render.aspx?FileDataId=" + file;

            HostPage anonymous = new WebClientSession().Get(url);
            // With the option off, an anonymous request gets the file's body as text/plain.
            Assert.Equal("ZZ", anonymous.Html);
            Assert.StartsWith("text/plain", anonymous.Headers["Content-Type"]);
            // Appending "0" turns the ID into ten times its value, for example 7 into 70, an ID
            // the test expects to have no file, so the page answers 404.
            Assert.Equal(404, new WebClientSession().Get(url + "0").StatusCode);

            WebClientSession admin = WebClientSession.SignIn("admin", "admin");
            HostPage options = admin.Get(WebClientSession.ModuleUrl(moduleId, "Dispatcher", "mctl=voptions")).AssertServed();
            // Checks chkAuthDownloads on the module options screen and saves. After that an
            // anonymous request is refused, while the signed-in "user" still gets the file.
            admin.PostBack(options, options.NameOf("chkAuthDownloads"), "on", "__EVENTTARGET", "FormDispatcher$FormMasterOptions$cmdUpdateOptions", "__EVENTARGUMENT", "").AssertServed();

            HostPage refused = new WebClientSession().Get(url);
            Assert.Contains("You do not have access to this data.", refused.Text());
            Assert.DoesNotContain("ZZ", refused.Html);
            Assert.Equal("ZZ", WebClientSession.SignIn("user", "user").Get(url).Html);
        });

        // A saved form with a text field "Name" (and a second page with a file field "CV", kept on disk).
        private static FormController NewForm(int moduleId, bool withFilePage = false)
        {
            FormController controller = Site.AddForm(Site.NewForm(moduleId));
            if (withFilePage)
            {
                new FormPageController().AddFormPage(new FormPageInfo
                {
                    FormID = controller.FormInfo.FormID, PageNum = 2, TableColumns = 1, TableRows = 1, LabelPosition = 1, ShortName = "Files",
                    PageData = "<Form><Heading></Heading><Controls/></Form>", CreatedByID = 1, CreatedDate = DateTime.Now, LastModifiedByID = 1, LastModifiedDate = DateTime.Now
                });
                // The controller is reloaded so its Pages include the new page before the CV field
                // is added to page index 1.
                controller = new FormController(moduleId);
                AddField(controller, 1, ControlType.FileUpload, "CV");
            }
            AddField(controller, 0, ControlType.TextBox, "Name");
            // A fresh controller is returned so it reflects the page data saved by AddField.
            return new FormController(moduleId);
        }

        // A field as the designer adds it to row 1, column 1 of a page (its value encrypted in the page if asked).
        private static void AddField(FormController controller, int pageIndex, ControlType type, string name, bool encrypt = false)
        {
            // pageIndex is zero-based into Pages. The page's XML is edited in memory, then written
            // back with UpdateFormPage.
            FormPageInfo page = controller.FormInfo.CurrentPage = controller.Pages[pageIndex];
            XDocument xDoc = XDocument.Parse(page.PageData);
            FormControlInfo field = controller.AddControl(xDoc, type, "1", "1");
            field.Label = field.FieldName = name;
            field.Enabled = true;
            // MaxFileSize and FileTypes only bear on upload fields; the upload posted in the edit
            // test is a .txt file.
            field.MaxFileSize = 100;
            field.FileTypes = "txt";
            field.EncryptField = encrypt;
            controller.UpdateControlValues(xDoc, field);
            page.PageData = xDoc.ToString();
            new FormPageController().UpdateFormPage(page);
        }

        private static string ControlId(FormController controller, string fieldName)
        {
            // Searches the fields of every page. Single throws unless exactly one field has that
            // name.
            return controller.Pages.SelectMany(p => controller.GetFormControlArray(p)).Single(c => c.FieldName == fieldName).ID;
        }

        private static string ReportUrl(int moduleId, params string[] parameters)
        {
            // Extra parameters follow mctl=report, for example "fdid=12".
            return WebClientSession.ModuleUrl(moduleId, "Dispatcher", new[] { "mctl=report" }.Concat(parameters).ToArray());
        }

        // One of the report's link buttons clicked (an export answers with its file).
        private static HostPage Click(WebClientSession session, HostPage page, string button)
        {
            return session.PostBack(page, "__EVENTTARGET", Report + button, "__EVENTARGUMENT", "");
        }

        // The report grid's cells of one column, row by row.
        private static string[] Column(HostPage page, string header)
        {
            // The grid is the table with class rgMasterTable. Singleline lets .*? span lines.
            // Headers lose their tags and numeric entities, so a header inside a sort link still
            // reads as "Name".
            string table = Regex.Match(page.Html, "<table[^>]*class=\"rgMasterTable\".*?</table>", RegexOptions.Singleline).Value;
            string[] headers = Regex.Matches(Regex.Match(table, "<thead>.*?</thead>", RegexOptions.Singleline).Value, "<th[^>]*>(.*?)</th>", RegexOptions.Singleline)
                .Cast<Match>().Select(m => Regex.Replace(m.Groups[1].Value, "<[^>]*>|&#\\d+;", "").Trim()).ToArray();
            int index = Array.IndexOf(headers, header);
            // Only rgRow and rgAltRow rows count, and each gives the trimmed cell at the header's
            // index. A grid with no such rows yields an empty array.
            return Regex.Matches(table, "<tr[^>]*class=\"rg(?:Alt)?Row\"[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast<Match>()
                .Select(r => Regex.Matches(r.Groups[1].Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline)[index].Groups[1].Value.Trim()).ToArray();
        }

        private static string SortLink(HostPage page, string header)
        {
            // Returns the postback target of the link whose text starts with the header. The
            // rendered quotes are encoded as &#39;, and an empty string is returned when no link
            // matches.
            return Regex.Match(page.Html, "__doPostBack\\(&#39;([^&]*)&#39;,&#39;&#39;\\)\">" + header + "[ <]").Groups[1].Value;
        }

        private static string PagerLink(HostPage page, string text)
        {
            // Only links targeting the files grid whose text is exactly text. Files contains '$',
            // so it is escaped before going into the pattern.
            return Regex.Match(page.Html, "__doPostBack\\(&#39;(" + Regex.Escape(Files) + "dgFiles[^&]*)&#39;,&#39;&#39;\\)\">" + text + "<").Groups[1].Value;
        }

        private static string[] FileNames(HostPage page)
        {
            // Each file's name is the text of its Render.aspx download link, in page order.
            return Regex.Matches(page.Html, "Render\\.aspx\\?FileDataId=\\d+\">([^<]*)</a>").Cast<Match>().Select(m => m.Groups[1].Value).ToArray();
        }
    }
}
