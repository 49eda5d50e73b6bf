/*
 * Drives the form designer through HTTP postbacks as a signed-in administrator, then checks what
 * each action stored in the form's pages. Each test builds a Designer, which creates a new module
 * and its form through the console and keeps the page of the last answer. Each step posts that
 * page back with an event target and named fields, so every step acts on the page the step before
 * returned. Results are read back through a new FormController and the XML in each page's
 * PageData, either as elements or as the compact string from Cells. Dispose deletes the module's
 * form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using VelsaLia.FormMaster.Business;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // The form designer (ctl=Dispatcher&mctl=edit) as the administrator uses it in the example host, through HTTP
    // requests; the designer's client scripts would fill hdnMoveFrom ("p,r,c|m") and hdnManagerLoc ("p,r,c").
    public class DesignerTests
    {
        /// <summary>
        /// One cmdUpdate carries all six layout fields at once. The add button for row 3, column 2
        /// shows that the rendered grid took the new 3 by 2 size, since cell button IDs name the
        /// row and then the column.
        /// </summary>
        [Fact]
        public void PageLayoutIsStored()
        {
            using (Designer d = new Designer())
            {
                HostPage page = d.Do("cmdUpdate", "lstTableRows", "3", "lstTableColumns", "2", "lstLabelPosition", "2",
                    "txtPageShortName", "Start", "txtPageTitle", "Contact us", "chkUseTitle", "on");

                // Single also proves the update changed the one page in place and added no second
                // page.
                FormPageInfo stored = d.Form().Pages.Single();
                // Boxed ints and the bool compare by value, so one assertion checks all six stored
                // settings, with the check box's "on" read as true.
                Assert.Equal(new object[] { 3, 2, 2, "Start", "Contact us", true },
                    new object[] { stored.TableRows, stored.TableColumns, stored.LabelPosition, stored.ShortName, stored.Title, stored.UseTitle });
                Assert.Contains("cmdAdd3_2", page.Html);
            }
        }

        [Fact]
        public void FieldIsAddedWithListItemsValidatorAndQuery()
        {
            using (Designer d = new Designer())
            {
                // Opens the field editor for row 1, column 1; every later step posts back that
                // editor until cmdControlUpdate stores the field.
                d.Do("cmdAdd1_1");
                // The list is its own postback target, so the type change re-renders the editor;
                // type "2" is stored as DropDownList.
                d.Do("lstType", "lstType", "2", "txtLabel", "Colour", "txtFieldName", "Colour");
                // An item added with no value takes its text as value, stored as Red=Red, unlike
                // Green=G below.
                d.Do(d.Link("dgListItems", "Add"), "txtNewItemText", "Red");
                d.Do("cmdFillCountries");
                // The US states are added next to the countries, so two items can share the value
                // CA, as the Canada and California checks show.
                d.Do("cmdFillStates", "lstCountries", "US");
                // Validator type "6" is stored as RequiredFieldValidator.
                d.Do(d.Link("dgValidators", "Add Validator"), "lstValidatorType", "6");
                d.Do(d.Link("dgListItems", "Add"), "txtNewItemText", "Green", "txtNewItemValue", "G");
                d.Do(d.Link("dgValidators", "Save"), "EditValErrMsgValue", "Pick a colour");
                // Try rather than Do, because a DELETE query must be refused with the validation
                // summary; the SELECT that runs next shows its result and is the query that gets
                // stored.
                Assert.Contains("dnnFormValidationSummary", d.Try("cmdTestQuery", "txtFieldQuery", "DELETE FROM colours").Html);
                Assert.Contains("Blue", d.Do("cmdTestQuery", "txtFieldQuery", "SELECT 'Blue' AS colour").Text());
                HostPage page = d.Do("cmdControlUpdate");

                XElement field = d.Field("Colour");
                // Each list item becomes "Text=Value" so order and values can be checked as
                // strings.
                List<string> items = field.Element("ListItems").Elements().Select(i => i.Attribute("Text").Value + "=" + i.Attribute("Value").Value).ToList();
                Assert.Equal(new[] { "DropDownList", "SELECT 'Blue' AS colour" }, new[] { field.Attribute("Type").Value, field.Attribute("FieldQuery").Value });
                Assert.Equal("Red=Red", items.First());
                Assert.Equal("Green=G", items.Last());
                Assert.Contains("Canada=CA", items);
                Assert.Contains("California=CA", items);
                XElement validator = field.Element("Validators").Element("Control");
                Assert.Equal(new[] { "RequiredFieldValidator", "Pick a colour" }, new[] { validator.Attribute("Type").Value, validator.Attribute("ErrorMessage").Value });
                // After the update the cell shows an edit button instead of an add button, and the
                // rendered list already holds Green.
                Assert.Contains("cmdEdit1_1", page.Html);
                Assert.Contains(">Green</option>", page.Html);
            }
        }

        [Fact]
        public void FieldIsDeleted()
        {
            using (Designer d = new Designer())
            {
                d.AddField("1_1", "Name");
                // Deleting the only field leaves no field on any page and gives the cell its add
                // button back.
                HostPage page = d.Do("cmdDel1_1");

                Assert.Empty(d.Fields());
                Assert.Contains("cmdAdd1_1", page.Html);
            }
        }

        [Fact]
        public void FieldIsMovedAndCopied()
        {
            using (Designer d = new Designer())
            {
                d.Do("cmdUpdate", "lstTableRows", "3", "lstTableColumns", "2");
                d.AddField("1_1", "Name");
                // The button ID names the target page, row and column; "|m" in hdnMoveFrom moves
                // the field from page 1, row 1, column 1 to row 2.
                d.Do("cmdMoveToCell1_2_1", "hdnMoveFrom", "1,1,1|m");
                // "|c" copies instead. The copy is stored as Name followed by six or more digits,
                // which Cells shows as "Name*".
                HostPage page = d.Do("cmdMoveToCell1_3_2", "hdnMoveFrom", "1,2,1|c");

                Assert.Equal("Name@1:2,1 Name*@1:3,2", d.Cells());
                // The copy gets its own ID rather than sharing the original's.
                Assert.Equal(2, d.Fields().Select(f => f.Attribute("ID").Value).Distinct().Count());
                Assert.Contains("cmdEdit2_1", page.Html);
                Assert.Contains("cmdEdit3_2", page.Html);
                Assert.Contains("cmdAdd1_1", page.Html);

                // a formula that names the moved field by its place ($ column letter, page, row) follows it to another page
                d.AddField("3_1", "Total");
                // After the move, Name sits at column A, page 1, row 2, so the formula names it as
                // A12.
                VisitorFormTests.ChangeField(d.Form(), d.Field("Total").Attribute("ID").Value, f => f.Formula = "$A12*2");
                // "new" adds page 2 and switches to it, and "1" returns to page 1, where the move
                // button is posted from.
                d.Do("lstFormPage", "lstFormPage", "new");
                d.Do("lstFormPage", "lstFormPage", "1");
                d.Do("cmdMoveToCell2_1_1", "hdnMoveFrom", "1,2,1|m");
                // Moving Name to page 2, row 1 rewrites A12 to A21.
                Assert.Equal("$A21*2", d.Field("Total").Element("Formula").Value);
            }
        }

        [Fact]
        public void RowsAndColumnsAreInsertedAndDeletedAndSpansAndTabIndexSet()
        {
            using (Designer d = new Designer())
            {
                d.Do("cmdUpdate", "lstTableRows", "2", "lstTableColumns", "2");
                d.AddField("1_1", "Name");
                d.AddField("2_2", "Email");
                // hdnManagerLoc is "page,row,column", and a 0 picks the other axis. This inserts
                // one row at row 1, and the next step inserts one column at column 1. Both fields
                // shift by one each way: Name goes from 1,1 to 2,2 and Email from 2,2 to 3,3.
                d.Do("cmdInsDelRowCol", "hdnManagerLoc", "1,1,0", "lstNumToInsert", "1");
                d.Do("cmdInsDelRowCol", "hdnManagerLoc", "1,0,1", "lstNumToInsert", "1");
                Assert.Equal("Name@1:2,2 Email@1:3,3", d.Cells());
                Assert.Equal(3, d.Form().Pages.Single().TableColumns);
                // RowCol set to rdoDelete turns the same button into a delete. Removing that
                // column and row puts both fields back where they were.
                d.Do("cmdInsDelRowCol", "hdnManagerLoc", "1,0,1", "RowCol", "rdoDelete", "lstNumToDelete", "1");
                HostPage page = d.Do("cmdInsDelRowCol", "hdnManagerLoc", "1,1,0", "RowCol", "rdoDelete", "lstNumToDelete", "1");
                Assert.Equal("Name@1:1,1 Email@1:2,2", d.Cells());
                // Counts the options between lstNumToInsert and its closing select tag: the insert
                // count list offers 201 choices.
                Assert.Equal(201, Regex.Matches(Regex.Match(page.Html, "lstNumToInsert\".*?</select>", RegexOptions.Singleline).Value, "<option").Count);
                // The span list's value carries the cell's row and column, then the new setting.
                // This holds for the ColSpan, TabIndex and RowSpan lists in these tests.
                d.Do("lstColSpan1_1_1", "lstColSpan1_1_1", "1;1;2");
                d.Do("lstTabIndex1_2_2", "lstTabIndex1_2_2", "2;2;2");

                FormPageInfo stored = d.Form().Pages.Single();
                // After one insert and one delete on each axis, the page is 2 by 2 again.
                Assert.Equal(new[] { 2, 2 }, new[] { stored.TableRows, stored.TableColumns });
                Assert.Equal("2", d.Field("Name").Attribute("ColSpan").Value);
                Assert.Equal("2", d.Field("Email").Attribute("TabIndex").Value);
            }
        }

        [Fact]
        public void PagesAreAddedSwitchedCopiedAndDeleted()
        {
            using (Designer d = new Designer())
            {
                d.Do("cmdUpdate", "lstTableColumns", "2");
                d.AddField("1_1", "Name");
                d.Do("lstColSpan1_1_1", "lstColSpan1_1_1", "1;1;2");
                // "new" adds a page and shows it. The designer then shows only that page's cells,
                // so page 1's edit button for row 1, column 1 is absent.
                d.Do("lstFormPage", "lstFormPage", "new");
                d.Do("cmdUpdate", "txtPageShortName", "Second");
                Assert.DoesNotContain("cmdEdit1_1", d.Page.Html);
                d.AddField("1_1", "Phone");
                // page 2's span lists do not change page 1's fields
                Assert.Contains("cmdEdit1_1", d.Do("lstFormPage", "lstFormPage", "1").Html);
                Assert.Equal("2", d.Field("Name").Attribute("ColSpan").Value);
                // "copy" copies the page being shown, page 1, as "Copy of Page 1". Its field is
                // named CopyofName, which has no trailing digits and so is shown as stored.
                d.Do("lstFormPage", "lstFormPage", "copy");
                Assert.Equal(new[] { "Page 1", "Second", "Copy of Page 1" }, d.Form().Pages.OrderBy(p => p.PageNum).Select(p => p.ShortName));
                Assert.Equal("Name@1:1,1 Phone@2:1,1 CopyofName@3:1,1", d.Cells());

                // right after the designer opens (on page 1)
                d.Page = d.Admin.Get(WebClientSession.ModuleUrl(d.ModuleId, "Dispatcher", "mctl=edit")).AssertServed();
                // Deleting the page being shown renumbers the rest: Second becomes page 1 and is
                // selected in the list, and the copy becomes page 2.
                HostPage page = d.Do("lstFormPage", "lstFormPage", "delete");
                Assert.Equal(new[] { "Second", "Copy of Page 1" }, d.Form().Pages.OrderBy(p => p.PageNum).Select(p => p.ShortName));
                Assert.Equal("Phone@1:1,1 CopyofName@2:1,1", d.Cells());
                Assert.Contains("<option selected=\"selected\" value=\"1\">Second</option>", page.Html);
            }
        }

        [Fact]
        public void PreviewShowsTheFormInTableAndResponsiveLayout()
        {
            using (Designer d = new Designer())
            {
                d.Do("cmdUpdate", "lstTableRows", "2");
                d.AddField("1_1", "Name");
                d.Do("cmdAdd2_1");
                // Type "15" is added as Notes; its editor renders a control with the ID
                // txtDesktopHTML.
                d.Do("lstType", "lstType", "15", "txtLabel", "Notes", "txtFieldName", "Notes");
                Assert.Contains("txtDesktopHTML", d.Do("cmdControlUpdate").Html);
                // The field's stored ID is the suffix of its rendered HTML id, so the preview can
                // be checked for the control itself.
                string name = d.Field("Name").Attribute("ID").Value;

                // Preview renders the form's controls without the designer's edit buttons.
                // Switching pages while in preview keeps that mode.
                HostPage preview = d.Do("lstMode", "lstMode", "preview");
                Assert.Contains("id=\"FormDispatcher_FormMasterEdit_" + name + "\"", preview.Html);
                Assert.Contains("txtDesktopHTML", preview.Html);
                Assert.DoesNotContain("cmdEdit1_1", preview.Html);
                Assert.DoesNotContain("cmdEdit1_1", d.Do("lstFormPage", "lstFormPage", "1").Html);

                // The options screen (mctl=voptions) is posted with chkResponsiveLayout ticked.
                // The designer reopened afterwards renders the responsive row class and still
                // shows the field.
                HostPage options = d.Admin.Get(WebClientSession.ModuleUrl(d.ModuleId, "Dispatcher", "mctl=voptions")).AssertServed();
                d.Admin.PostBack(options, "__EVENTTARGET", "FormDispatcher$FormMasterOptions$cmdUpdateOptions", "__EVENTARGUMENT", "",
                    options.NameOf("chkResponsiveLayout"), "on").AssertServed();
                d.Page = d.Admin.Get(WebClientSession.ModuleUrl(d.ModuleId, "Dispatcher", "mctl=edit")).AssertServed();
                Assert.Contains("C5LLC_row-fluid", d.Page.Html);
                Assert.Contains("id=\"FormDispatcher_FormMasterEdit_" + name + "\"", d.Page.Html);
                // Switching the mode list back to design brings the edit buttons back.
                Assert.Contains("cmdEdit1_1", d.Do("lstMode", "lstMode", "design").Html);
            }
        }

        [Fact]
        public void ResetEmptiesThePageAndDropsItsRules()
        {
            using (Designer d = new Designer())
            {
                d.Do("cmdUpdate", "lstTableColumns", "2");
                d.AddField("1_1", "Name");
                d.AddField("1_2", "Email");
                d.AddRule("Name", "Email");
                // Reset removes every field and every rule stored for the form but keeps the
                // layout, so the 2-column grid still offers cmdAdd1_2.
                HostPage page = d.Do("cmdResetForm");

                Assert.Empty(d.Fields());
                Assert.Empty(new FormFieldRulesController().GetByForm(d.Form().FormInfo.FormID));
                Assert.DoesNotContain("cmdEdit1_1", page.Html);
                Assert.Contains("cmdAdd1_2", page.Html);
            }
        }

        [Fact]
        public void DeleteIsRefusedWhileARuleMappingOrCascadeUsesTheField()
        {
            using (Designer d = new Designer())
            {
                d.Do("cmdUpdate", "lstTableRows", "3", "lstTableColumns", "2");
                d.AddField("1_1", "Name");
                d.AddField("1_2", "Email");
                // Country is a drop-down (type "2") so it can be the cascade parent of City.
                d.AddField("2_1", "Country", "2");
                d.AddField("3_1", "Phone");
                d.AddRule("Name", "Email");
                FormController form = d.Form();
                // The mapping ties Phone to a table column, which is what blocks Phone's delete.
                new FormMappingController().Add(new List<FormMappingInfo> { new FormMappingInfo {
                    FormID = form.FormInfo.FormID, FormField = d.Field("Phone").Attribute("ID").Value, TableField = "Phone", DataType = "nvarchar", Length = 50, PageNum = 1 } });
                d.Do("cmdAdd2_2");
                d.Do("lstType", "lstType", "2", "txtLabel", "City", "txtFieldName", "City");
                // Ticking chkCascadingList posts back so the cascade fields appear before
                // cmdControlUpdate sets Country as the parent.
                d.Do("chkCascadingList", "chkCascadingList", "on");
                d.Do("cmdControlUpdate", "lstCascadeParent", d.Field("Country").Attribute("ID").Value, "txtPromptText", "Choose",
                    "txtNotFoundText", "None", "txtSelectText", "Select");

                // Each of the four cells is used by a rule (Name as source, Email as target), the
                // cascade (Country) or the mapping (Phone). Every delete answers with the
                // validation summary, and Cells proves nothing moved or vanished.
                foreach (string cell in new[] { "1_1", "1_2", "2_1", "3_1" })
                {
                    Assert.Contains("dnnFormValidationSummary", d.Try("cmdDel" + cell).Html);
                }
                Assert.Equal("Name@1:1,1 Email@1:1,2 Country@1:2,1 City@1:2,2 Phone@1:3,1", d.Cells());

                // a list of a cascade keeps the drop-down type; a child whose parent is gone still opens
                d.Do("cmdEdit2_1");
                d.Do("lstType", "lstType", "2");
                // A ParentControlID of "0" matches no field, standing in for a parent that is
                // gone.
                VisitorFormTests.ChangeField(d.Form(), d.Field("City").Attribute("ID").Value, f => f.ParentControlID = "0");
                Assert.Contains("lstCascadeParent", d.Do("cmdEdit2_2").Html);
            }
        }

        [Fact]
        public void LayoutIsRefusedWhenASpanNoLongerFits()
        {
            using (Designer d = new Designer())
            {
                // Name will span 2 columns in row 1, and Email 2 rows from row 2, reaching row 3.
                d.Do("cmdUpdate", "lstTableRows", "3", "lstTableColumns", "2");
                d.AddField("1_1", "Name");
                d.AddField("2_2", "Email");
                d.Do("lstColSpan1_1_1", "lstColSpan1_1_1", "1;1;2");
                d.Do("lstRowSpan1_2_2", "lstRowSpan1_2_2", "2;2;2");

                // Two rows would cut Email's row span, and one column would cut Name's column
                // span. Both are refused with a warning, and the stored size and spans stay as
                // they were.
                Assert.Contains("dnnFormWarning", d.Try("cmdUpdate", "lstTableRows", "2").Html);
                Assert.Contains("dnnFormWarning", d.Try("cmdUpdate", "lstTableRows", "3", "lstTableColumns", "1").Html);
                FormPageInfo stored = d.Form().Pages.Single();
                Assert.Equal(new[] { 3, 2 }, new[] { stored.TableRows, stored.TableColumns });
                Assert.Equal(new[] { "2", "2" }, new[] { d.Field("Name").Attribute("ColSpan").Value, d.Field("Email").Attribute("RowSpan").Value });
            }
        }

        // An administrator's designer on a new module's form, made with the console's Create Form button.
        private sealed class Designer : IDisposable
        {
            /// <summary>
            /// Naming container of the designer's controls; Try prepends it to any target without a
            /// "$".
            /// </summary>
            private const string Prefix = "FormDispatcher$FormMasterEdit$";
            /// <summary>
            /// Each Designer gets its own module ID and its own administrator session.
            /// </summary>
            public readonly int ModuleId = Site.NewModuleId();
            public readonly WebClientSession Admin = WebClientSession.SignIn("admin", "admin");
            /// <summary>
            /// Always the answer to the last request. Every Try posts this page back and replaces
            /// it, and tests set it directly to reopen a screen.
            /// </summary>
            public HostPage Page;

            /// <summary>
            /// Opens the console, clicks Create Form, then opens the designer (mctl=edit) on the
            /// new form.
            /// </summary>
            public Designer()
            {
                HostPage console = Admin.Get(WebClientSession.ModuleUrl(ModuleId, "Dispatcher")).AssertServed();
                Admin.PostBack(console, console.NameOf("btnCreateForm"), "Create Form").AssertServed();
                Page = Admin.Get(WebClientSession.ModuleUrl(ModuleId, "Dispatcher", "mctl=edit")).AssertServed();
            }

            // Posts the page back as the control with this ID does (a link, or a list that posts back on change),
            // with fields given by control ID and value; the answer must show no error.
            public HostPage Do(string target, params string[] fields)
            {
                // Do is Try followed by AssertServed, for steps that must succeed.
                return Try(target, fields).AssertServed();
            }

            /// <summary>
            /// Try posts back without checking the answer, for steps expected to show a validation
            /// or warning message.
            /// </summary>
            public HostPage Try(string target, params string[] fields)
            {
                // A target taken from Link is already a full unique ID containing "$" and is used
                // as is.
                List<string> changes = new List<string> { "__EVENTTARGET", target.Contains("$") ? target : Prefix + target, "__EVENTARGUMENT", "" };
                // Fields come in ID and value pairs; a last unpaired item is skipped by the i + 1
                // bound.
                for (int i = 0; i + 1 < fields.Length; i += 2)
                {
                    // NameOf turns a control ID into the name the current page posts it under.
                    changes.Add(Page.NameOf(fields[i]));
                    changes.Add(fields[i + 1]);
                }
                // Page is replaced even when the answer is an error, so the next step posts from
                // it.
                return Page = Admin.PostBack(Page, changes.ToArray());
            }

            // The postback target of the link with this text inside the grid with this ID.
            public string Link(string grid, string text)
            {
                // Matches postback anchors made with either __doPostBack or WebForm_DoPostback,
                // whose quotes are HTML-encoded as &#39; or &quot;. Group 1 is the target and
                // group 2 the link's text.
                foreach (Match m in Regex.Matches(Page.Html, "href=\"javascript:(?:__doPostBack|WebForm_DoPostback)\\((?:&#39;|&quot;)([^&]+)(?:&#39;|&quot;)[^\"]*\"[^>]*>([^<]*)</a>", RegexOptions.IgnoreCase))
                {
                    // The target must contain "$grid$", which places the link inside that grid.
                    // The decoded text must equal the given text exactly, and the first match
                    // wins.
                    if (m.Groups[1].Value.Contains("$" + grid + "$") && WebUtility.HtmlDecode(m.Groups[2].Value) == text) return m.Groups[1].Value;
                }
                // The page's text goes in the message to show which links were there.
                throw new Xunit.Sdk.XunitException("no link " + text + " in " + grid + ": " + Page.Text());
            }

            public void AddField(string cell, string name, string type = "1")
            {
                // Type "1" needs no type change; any other type is posted first, which re-renders
                // the editor before the final update.
                Do("cmdAdd" + cell);
                if (type != "1") Do("lstType", "lstType", type, "txtLabel", name, "txtFieldName", name);
                Do("cmdControlUpdate", "txtLabel", name, "txtFieldName", name);
            }

            public void AddRule(string source, string target)
            {
                // Builds the rule from the source field's ID and name and the target field's ID,
                // with the other arguments fixed, and stores it directly rather than through the
                // designer.
                new FormFieldRulesController().Add(new FormFieldRulesInfo(0, Form().FormInfo.FormID, Field(source).Attribute("ID").Value,
                    source, "x", 1, Field(target).Attribute("ID").Value));
            }

            public FormController Form()
            {
                // A new FormController is built on every call, after Site.Request, rather than
                // kept between steps.
                Site.Request();
                return new FormController(ModuleId);
            }

            // The stored fields of all pages, page by page.
            public List<XElement> Fields()
            {
                // Pages are taken in page number order, and each page's fields are the Control
                // elements under Controls in its PageData.
                return Form().Pages.OrderBy(p => p.PageNum).SelectMany(p => XDocument.Parse(p.PageData).Root.Element("Controls").Elements("Control")).ToList();
            }

            public XElement Field(string name)
            {
                // Single throws when no field, or more than one, has the name.
                return Fields().Single(f => f.Attribute("FieldName").Value == name);
            }

            // The stored fields as "Name@page:row,col" by the page that holds them, in row and column order, copies' generated names as "Name*".
            public string Cells()
            {
                // Rows and columns sort as numbers, so row 10 follows row 2. The lazy \w+? leaves
                // all trailing digits to \d{6,}: Name followed by six digits becomes "Name*",
                // while a name ending in fewer than six digits is kept as is.
                return string.Join(" ", Form().Pages.OrderBy(p => p.PageNum).SelectMany(p => XDocument.Parse(p.PageData).Root.Element("Controls").Elements("Control")
                    .OrderBy(f => int.Parse(f.Attribute("TableRow").Value)).ThenBy(f => int.Parse(f.Attribute("TableCol").Value)).Select(f => Regex.Replace(f.Attribute("FieldName").Value, "^(\\w+?)\\d{6,}$", "$1*") + "@" + p.PageNum + ":"
                        + f.Attribute("TableRow").Value + "," + f.Attribute("TableCol").Value)));
            }

            public void Dispose()
            {
                // Removes the form of this Designer's module.
                Site.DeleteForm(ModuleId);
            }
        }
    }
}
