/*
 * Stores and reads back form submissions for a module. A post is turned into a results XML
 * document built from the live page controls. That document is saved as a form-data record, and
 * when the form uses external tables the mapped answers are also written to those SQL tables.
 * Reading goes two ways: paged XML is transformed into a DataSet, or the external tables are
 * joined and queried directly. In both cases the total count comes from the paging query's second
 * result set and is kept in `_intReportRecCount` until the `Records` table is built. On a
 * transactional post, files written to disk are listed in `_alSavedFiles` so a failure can delete
 * them. Import fills `objFormSettings` before saving it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Data.SqlClient;
using System.Data;
using System.IO;
using System.Reflection;
using System.Security;
using System.Web;
using System.Web.Caching;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Data.SqlTypes;
using System.Drawing;
using System.Transactions;

using VelsaLia.FormMaster.Data;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.UserControls;


namespace VelsaLia.FormMaster.Business {
	/// <summary>
	/// Implements the DotNetNuke module export/import contract through `ExportModule` and
	/// `ImportModule`; the other methods serve submission posting, reporting and deletion.
	/// </summary>
	public class FormDataController : DotNetNuke.Entities.Modules.IPortable {

		#region Private Members

		/// <summary>
		/// Total record count across all pages of the last paged read. It is set by
		/// `GetFormResults` (XML) or `GetFormResultsExt` and then copied into a `Records` table, so
		/// the read and the DataSet build must run on the same instance and in that order.
		/// </summary>
		private int _intReportRecCount = 0;
		/// <summary>
		/// Resolved once per instance. It is used to localize the submitted-by and submit-date
		/// column names and the upload messages.
		/// </summary>
		private string _sharedResourceFile;
		/// <summary>
		/// Absolute disk paths of uploaded files saved during a post. The transactional
		/// `GetFormResults` overload deletes them when the post fails. Nothing in this class clears
		/// the list, so it spans every post made through the same instance.
		/// </summary>
		private List<string> _alSavedFiles = new List<string>();
		/// <summary>
		/// Settings object that import fills before `Utility.SaveFormSettings`.
		/// `DeserializeSettings` replaces it wholesale, while `GetLegacySettings` only overwrites
		/// the fields whose elements exist, leaving the constructor defaults for the rest.
		/// </summary>
		private FormSettings objFormSettings = new FormSettings();
		#endregion	

		#region Constructor, Properties
		public FormDataController() {
			_sharedResourceFile = Utility.GetSharedResourceFile();
		}

		public string SharedResourceFile {
			get { return _sharedResourceFile; }
		}
			
		#endregion


        /// <summary>
        /// Maps the provider's reader to one `FormDataInfo`. `GetFormPostResults` treats a null
        /// result as "no such record" and inserts a new one instead.
        /// </summary>
        public FormDataInfo Get(int formDataID, int moduleId) {
            return CBO.FillObject<FormDataInfo>(DataProvider.Instance().GetFormData(formDataID, moduleId));
        }


        /// <summary>
        /// Reads one page of stored submissions as a single XML string. The first result set
        /// carries the XML split over rows, which must be joined in order; the second carries the
        /// total count, which is stored in `_intReportRecCount`. When nothing comes back it throws
        /// `ArgumentException("NoDataAvailable")`, which `DeleteRange` catches to treat an empty
        /// range as nothing to delete.
        /// </summary>
        public string GetFormResults(int moduleId, DateTime dtStart, DateTime dtEnd, int pageNum, int pageSize, bool fromControl = true) {
			bool isDataAvailable = false;
			SqlDataReader objResults = null;
			StringBuilder sbXmlResults = new StringBuilder(50000);
			// The cast assumes the provider returns a `SqlDataReader`, because `NextResult` and
			// `GetInt32` are used on it below.
			objResults = (SqlDataReader)(DataProvider.Instance().ListFormData(moduleId, dtStart, dtEnd, pageNum, pageSize));
			while (objResults.Read()) {
				// *** The Xml is split up between multiple rows, this is done after the DB returns 2-byte chars (0xff) every 2033 chars ***
				// *** This does not cause issues with our use, but could break your xml if not concatenated back together ***
				sbXmlResults.Append(objResults.GetValue(0));
			}
			// An empty builder means either no rows or only empty fragments. The reader is closed
			// before throwing so the connection is released.
			if (sbXmlResults.Length > 0) {
				isDataAvailable = true;
			}
			else {
				objResults.Close();
				throw new ArgumentException("NoDataAvailable");
			}
			if (isDataAvailable) {
				// Moves to the second result set. If it has no row, `_intReportRecCount` keeps
				// whatever value it held before.
				objResults.NextResult();
				if (objResults.Read()) {
					_intReportRecCount = objResults.GetInt32(0);					
				}
			}
			objResults.Close();
			return sbXmlResults.ToString();
		}

		/// <summary>
		/// `idCsv` is the comma list from `GetExternalTableIDCsvString`, passed through to the
		/// provider unchanged.
		/// </summary>
		public int GetFormDataToCopyCount(int moduleId, string idCsv) {
			return DataProvider.Instance().GetFormDataToCopyCount(moduleId, idCsv);
        }

        public List<FormDataInfo> GetFormDataToCopy(int moduleId, string idCsv) {
            return CBO.FillCollection<FormDataInfo>(DataProvider.Instance().GetFormDataToCopy(moduleId, idCsv));
        }

		/// <summary>
		/// Returns the number of rows in the current page's external table minus the number of
		/// form-data rows stored for this form. For example, 120 external rows and 100 form-data
		/// rows give 20. The result goes negative when there are more form-data rows than external
		/// rows.
		/// </summary>
		public int GetExttableDataToCopyCount(FormInfo oFormInfo) {
			string strQuery = null;
			int intCountExtTable = 0;
			int intCount = 0;


			// The table name is inserted as given, without brackets, so it must already be a valid
			// SQL identifier.
			strQuery = "SELECT COUNT(*) FROM {0}";
			strQuery = string.Format(strQuery, oFormInfo.CurrentPage.ExtTableName);
			
			DataTable dtTable = DataProvider.Instance().ExecuteSQL(oFormInfo.ExtTableConnStr, strQuery);
			intCountExtTable = int.Parse(dtTable.Rows[0][0].ToString());

			// `ObjectQualifier` is prefixed to the module's own table name, because that table
			// lives in the main database reached through `ConnectionString` rather than the
			// external connection.
			strQuery = "SELECT COUNT(*) FROM {0}PELNEREL_FormData WHERE FormID = {1}";
			strQuery = string.Format(
				strQuery
				, DataProvider.Instance().ObjectQualifier
				, oFormInfo.FormID
			);
			dtTable = DataProvider.Instance().ExecuteSQL(oFormInfo.ConnectionString, strQuery);
			// Both counts are read from the first cell of a one-row, one-column result.
			int countXml = int.Parse(dtTable.Rows[0][0].ToString());

			intCount = intCountExtTable- countXml;
			return intCount;
		}

		/// <summary>
		/// Builds the SELECT text that `GetFormResultsExt` and `GetExternalData` finish with a
		/// WHERE clause. Page 1's external table is aliased `Ext1`. Each table that `sp_help` lists
		/// as referencing it, and that has page 1's identity column exactly once, is joined as
		/// `Ext2`, `Ext3` and so on. Those joined tables contribute every column except the
		/// identity column.
		/// </summary>
		public string GetExtTableSelectAll(string moduleID, bool addSelectNull = true) {
			string strQuery = null;
			List<string> alTableNames = new List<string>();
			List<string> alSelect = new List<string>();
			List<string> alFrom = new List<string>();
			// Alias numbering starts at 2 because `Ext1` is reserved for the main table.
			int intCount = 2;
			DataTable dt = null;

			StringBuilder sb = new StringBuilder();
			FormController objFormCtl = new FormController(int.Parse(moduleID));
			
			// Exists FormDataID
			if (addSelectNull) {
				// With `addSelectNull` the first output column is a null `FormDataID`, which
				// `GetFormResultsExt` fills in later. The trailing comma here is the separator
				// before `Ext1.*`.
				sb.Append("SELECT Null As FormDataID" + Environment.NewLine + ",");
			}
			else {
				sb.Append("SELECT" + Environment.NewLine);
			}

			// `sp_help` returns a different number of result sets per table. Only when exactly
			// eight come back is the eighth read as the list of referencing tables.
			DataSet ds = objFormCtl.ExecuteDataSet(objFormCtl.Pages[0].ExtTableConnStr, "EXEC sp_help [" + objFormCtl.Pages[0].ExtTableName + "]");
			if (ds.Tables.Count == 8) {
				dt = ds.Tables[7];
				foreach (DataRow dr in dt.Rows) {
					strQuery = dr[0].ToString();
					// Keeps the text before the first ':' of each referencing-table entry as that
					// table's name.
					strQuery = strQuery.Split(':')[0];
					alTableNames.Add(strQuery);
				}
			}

			// add pk field, also provides alias for table, Ext1.
			alSelect.Add("Ext1.*" + Environment.NewLine);

			// get fk fields for each table, generate select and join
			// pk & fk fields are excluded.
			foreach (string item in alTableNames) {
				ds = objFormCtl.ExecuteDataSet(objFormCtl.Pages[0].ExtTableConnStr, "EXEC sp_help [" + item + "]");
				// The second `sp_help` result set lists the table's columns. Sorting it on
				// `Column_name` is required before `FindRows` can search that column.
				dt = ds.Tables[1];
				//Find FormExternalPKName
				dt.DefaultView.Sort = "Column_name";
				DataRowView[] oRows = dt.DefaultView.FindRows(objFormCtl.Pages[0].ExtIdentityColumn);
				// A table is joined only if page 1's identity column appears in it exactly once;
				// other referencing tables are ignored.
				if (oRows.Count() == 1) {
					// Takes the third dot-separated part of the name, so the name is expected in
					// `a.b.table` form; `INFORMATION_SCHEMA` is queried by that bare table name.
					strQuery = item.Split('.')[2];
					// Single quotes in the table name are doubled so the name stays inside the
					// string literal of the column query.
					using (SqlDataReader objReader = (SqlDataReader)DataProvider.Instance().ExecuteDataReader("", string.Format("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = '{0}'", strQuery.Replace("'", "''")))) {
						while (objReader.Read()) {
							// The identity column is skipped because `Ext1.*` already supplies it.
							// This keeps a duplicate key column out of the result.
							if (objReader.GetString(0) != objFormCtl.Pages[0].ExtIdentityColumn) {
								alSelect.Add(string.Format(",Ext{0}.[{1}]{2}", intCount, objReader.GetString(0), Environment.NewLine));
							}
						}
					}
					// Each join matches the child's identity column to `Ext1`'s, for example `JOIN
					// x.dbo.Child AS Ext2 ON Ext1.[Id] = Ext2.[Id]`.
					alFrom.Add(string.Format("JOIN {0} AS Ext{1} ON Ext1.[{2}] = Ext{1}.[{2}]{3}", item, intCount, objFormCtl.Pages[0].ExtIdentityColumn, Environment.NewLine));
					intCount = intCount + 1;
				}
			}
			foreach (string item in alSelect) {
				sb.Append(item);
			}
			// All select columns come first, then the `FROM` clause for page 1's table, then the
			// joins, matching SQL clause order.
			sb.Append(string.Format("FROM [{0}] AS Ext1{1}", objFormCtl.Pages[0].ExtTableName, Environment.NewLine));
			foreach (string item in alFrom) {
				sb.Append(item);
			}
			return sb.ToString();
		}

		/// <summary>
		/// Reads one page of external-table results. The provider's first result set pairs
		/// `FormDataID` (column 0) with `ExtTableRowId` (column 1). The row ids are placed in an IN
		/// list on top of `GetExtTableSelectAll`, that query runs against the external connection,
		/// and column 0 of each returned row is set back to its `FormDataID`. A one-row `Records`
		/// table holding the total count is appended.
		/// </summary>
		public DataSet GetFormResultsExt(FormInfo formInfo, int moduleId, DateTime dtStart, DateTime dtEnd, int pageNum, int pageSize, bool fromControl = true) {
			bool isDataAvailable = false;
			DataSet dsResults = null;
			Dictionary<int, int> dIds = new Dictionary<int, int>();
			StringBuilder sbQuery = new StringBuilder();

			using (SqlDataReader objReader = (SqlDataReader)DataProvider.Instance().ListFormDataExt(moduleId, dtStart, dtEnd, pageNum, pageSize))
			{ 
				sbQuery.Append(GetExtTableSelectAll(formInfo.ModuleID.ToString(), true));
				sbQuery.Append(string.Format("WHERE Ext1.[{0}] IN (", formInfo.CurrentPage.ExtIdentityColumn));
				while (objReader.Read())
				{
					// Only the first `FormDataID` seen for a given external row id is kept, so the
					// IN list has no duplicates.
					if (!dIds.ContainsKey(objReader.GetInt32(1)))
					{
						dIds.Add(objReader.GetInt32(1), objReader.GetInt32(0));
						sbQuery.Append(objReader.GetValue(1).ToString() + ",");
					}
					isDataAvailable = true;
				}
				
				if (!isDataAvailable)
				{
					// With no rows the list becomes `IN (0)`, so the SQL stays valid and only
					// matches a row whose id is 0.
					sbQuery.Append("0,");
				}
				// Drops the trailing comma, for example `IN (5,9,` becomes `IN (5,9` before the
				// closing parenthesis is added.
				sbQuery.Replace(",", "", sbQuery.Length - 1, 1);
				sbQuery.Append(")");

				if (isDataAvailable)
				{
					// The total count is read only when rows came back; otherwise
					// `_intReportRecCount` is left as it was.
					objReader.NextResult();
					if (objReader.Read())
					{
						_intReportRecCount = objReader.GetInt32(0);
					}
				}
			}

			dsResults = DataProvider.Instance().ExecuteDataSet(formInfo.ExtTableConnStr, sbQuery.ToString());
			foreach (DataRow dr in dsResults.Tables[0].Rows)
			{
				// Column 1 is the first column of `Ext1.*` and is read as the external row id.
				// Rows whose id is not in the dictionary keep their null `FormDataID`.
				if (dIds.ContainsKey(Convert.ToInt32(dr[1])))
				{
					dr[0] = dIds[Convert.ToInt32(dr[1])];
				}
			}

			// Unlike the XML path, this `Records` table is added even when the page is empty.
			DataTable records = new DataTable("Records");
			DataColumn recordCount = new DataColumn("RecordCount");
			records.Columns.Add(recordCount);
			DataRow record = records.NewRow();
			record["RecordCount"] = _intReportRecCount;
			records.Rows.Add(record);
			dsResults.Tables.Add(records);
			return dsResults;
		}

		/// <summary>
		/// Fetches the joined external row for one stored submission, keyed by its `ExtTableRowId`.
		/// The result has no `FormDataID` column because `addSelectNull` is false.
		/// </summary>
		public DataSet GetExternalData(FormInfo formInfo, FormDataInfo formDataInfo) {
			StringBuilder sbQuery = new StringBuilder();
			FormController objFormCtl = new FormController(formInfo.ModuleID);
			sbQuery.Append(GetExtTableSelectAll(formInfo.ModuleID.ToString(), false));
			sbQuery.Append(string.Format("WHERE Ext1.[{0}] = {1}", objFormCtl.Pages[0].ExtIdentityColumn, formDataInfo.ExtTableRowId));
			return DataProvider.Instance().ExecuteDataSet(formInfo.ExtTableConnStr, sbQuery.ToString());
		}

		/// <summary>
		/// Transforms the concatenated results XML with `FormResultsDataSet.xslt` into a shape
		/// `DataSet.ReadXml` can load. It then renames columns for display and folds columns whose
		/// names collide after renaming. A `Records` table with the count from `GetFormResults` is
		/// appended only when data rows exist.
		/// </summary>
		public DataSet GetDataSetFromFormResults(string xml, string modulePath, bool fromControl = true) {
            DataSet dsResults = null;
			XslCompiledTransform xslTrans = null;
			XsltArgumentList xslArgs = null;
			StringWriter writer = null;
			NameTable nt = new NameTable();
			XmlNamespaceManager nsmgr = new XmlNamespaceManager(nt);
			// Registers an empty default namespace so the XML fragments parse without namespace
			// declarations.
			nsmgr.AddNamespace("", "");
			bool reportHasRecords = true;
			XmlParserContext context = new XmlParserContext(null, nsmgr, null, XmlSpace.None);
			
			// Perform transformation
			xslTrans = new XslCompiledTransform();
			xslArgs = new XsltArgumentList();
			// When called from a control the stylesheet path is built from `modulePath`; otherwise
			// it is mapped relative to the current request.
			if (fromControl) {
				xslTrans.Load(HttpContext.Current.Server.MapPath(modulePath + "assets/xslt/FormResultsDataSet.xslt"));
			}
			else {
				xslTrans.Load(HttpContext.Current.Server.MapPath("assets/xslt/FormResultsDataSet.xslt"));
			}
			
			writer = new StringWriter();
			// Setting `XmlResolver` to null stops the reader from resolving external entities or
			// DTDs. The transform output is written to the `StringWriter` and then parsed again
			// into a reader for `ReadXml`.
			xslTrans.Transform(new XmlTextReader(xml, XmlNodeType.Document, context) { XmlResolver = null }, xslArgs, XmlWriter.Create(writer), null);
			XmlTextReader reader = new XmlTextReader(writer.ToString(), XmlNodeType.Document, context) { XmlResolver = null };
			writer.Close();
			dsResults = new DataSet();
            dsResults.ReadXml(reader);

			// Handles the situations where multiple columns have the same name after the xsl transformation.
			int iColumnRenamer = 1;
			var dictColumnRenamed = new Dictionary<string, string>();
			// Removes the _ from the field label and
			// if the label is duplacated then rename the columns
			if (dsResults.Tables.Count > 0) {
				// Data Available in Results
				DataTable dt = null;
				dt = dsResults.Tables[0];
				if (dt.Rows.Count > 0) {
					foreach (DataColumn dc in dt.Columns) {
                        // The fixed `Submitted_By` column takes the localized caption when one
                        // exists. The caption is then made control-ID safe before the
                        // underscore-to-space step below.
                        if (dc.ColumnName == "Submitted_By") {
                            string strSubmittedBy = Localization.GetString("SubmittedBy", _sharedResourceFile);
                            if (strSubmittedBy == string.Empty) {
                                strSubmittedBy = "Submitted_By";
                            }
                            strSubmittedBy = Utility.GetValidControlID(strSubmittedBy);
                            dc.ColumnName = strSubmittedBy;
                        }

                        // The `Submit_Date` column is handled the same way under its own resource
                        // key; a null or empty lookup falls back to the raw name.
                        if (dc.ColumnName == "Submit_Date") {
                            string strSubmitDate = Localization.GetString("Submit Date", _sharedResourceFile);
                            if (String.IsNullOrEmpty(strSubmitDate)) {
                                strSubmitDate = "Submit_Date";
                            }
                            strSubmitDate = Utility.GetValidControlID(strSubmitDate);
                            dc.ColumnName = strSubmitDate;
                        }
						try {
							// Underscores become spaces and outer spaces are trimmed, for example
							// `First_Name` becomes `First Name`. The `DataColumnCollection` throws
							// `DuplicateNameException` when another column already has that name.
							dc.ColumnName = dc.ColumnName.Replace("_", " ").Trim();
						}
						catch (DuplicateNameException) {
							// Records that the base name's values may now sit in the suffixed
							// column; the merge loop below relies on this mapping.
							dictColumnRenamed.Add(dc.ColumnName.Replace("_", " ").Trim(), dc.ColumnName.Replace("_", " ").Trim() + iColumnRenamer.ToString());
							dc.ColumnName = dc.ColumnName.Replace("_", " ").Trim() + iColumnRenamer.ToString();
							iColumnRenamer = iColumnRenamer + 1;
							continue;
						}
						catch (Exception ex) {
							throw ex;
						}
					}
				}
				else {
					// A table with no rows, or no table at all, is reported as having no records,
					// so no `Records` table is added.
					reportHasRecords = false;
				}
			}
			else {
				reportHasRecords = false;
			}

			// For each collided name, rows with `DBNull` in the base column take the value from
			// the suffixed column, and the suffixed column is then removed. For example, `Name` =
			// DBNull and `Name1` = "Ann" gives `Name` = "Ann".
			foreach (string strColumnName in dictColumnRenamed.Keys) {
                foreach (DataRow oRow in dsResults.Tables[0].Rows) {
                    if (oRow[strColumnName] == System.DBNull.Value) {
                        oRow[strColumnName] = oRow[dictColumnRenamed[strColumnName]];
                    }
                }
				dsResults.Tables[0].Columns.Remove(dictColumnRenamed[strColumnName]);
			}

			if (reportHasRecords) {
				DataTable dtRecords = new DataTable("Records");
				DataColumn dcRecordCount = new DataColumn("RecordCount");
				dtRecords.Columns.Add(dcRecordCount);

				DataRow drCount = dtRecords.NewRow();
				drCount["RecordCount"] = _intReportRecCount;
				dtRecords.Rows.Add(drCount);

				dsResults.Tables.Add(dtRecords);
			}

			return dsResults;
        }

        /// <summary>
        /// Chooses the reading path from the form's `UseExtTable` flag. On the XML path
        /// `GetFormResults` must run first because it sets the count used by the transform step,
        /// and it throws `ArgumentException` when the range is empty.
        /// </summary>
        public DataSet List(int moduleId, DateTime dtStart, DateTime dtEnd, int pageNum, int pageSize,  string modulePath, bool fromControl = true) {
            FormController objFormCtl = new FormController(moduleId);
            if (objFormCtl.FormInfo.UseExtTable) {
                return GetFormResultsExt(objFormCtl.FormInfo, moduleId, dtStart, dtEnd, pageNum, pageSize, fromControl);
            }
            else {
                return GetDataSetFromFormResults(GetFormResults(moduleId, dtStart, dtEnd, pageNum, pageSize, fromControl), modulePath);
            }                        
        }
        
        /// <summary>
        /// Inserts a form-data row and returns the new `FormDataID` from the provider. The optional
        /// transaction lets `Delete` and similar callers group the insert with other work.
        /// </summary>
        public int Add(FormDataInfo objFormData, SqlTransaction objTransaction = null)
        {

            return DataProvider.Instance().AddFormData(objFormData.FormID,
                                                                    objFormData.PortalID,
                                                                    objFormData.ModuleID,
                                                                    objFormData.FormData,
																	objFormData.ExtTableRowId,
																	objFormData.CreatedByID,
                                                                    objTransaction);
        }

        /// <summary>
        /// Writes every stored column back, attributing the change to `LastModifiedByID`.
        /// </summary>
        public void Update(FormDataInfo objFormData, SqlTransaction objTransaction = null)
        {
            DataProvider.Instance().UpdateFormData(objFormData.FormDataID,
                                                objFormData.FormID,
                                                objFormData.PortalID,
                                                objFormData.ModuleID,
                                                objFormData.FormData,
												objFormData.ExtTableRowId,
												objFormData.LastModifiedByID,
                                                objTransaction);
        }

        /// <summary>
        /// Inserts one row into a page's external table and returns its new identity. It picks the
        /// page's data out of the stored results XML, builds a parameterized INSERT from the page's
        /// mappings, fills each mapping's `Value` from the matching answers, and hands the SQL and
        /// mappings to `AddExtTableData`. For later pages it also writes `foreignKeyID` into page
        /// 1's identity column.
        /// </summary>
        private int AddPageToExternalTable(FormController objFormCtl, FormDataInfo oFormDataInfo, FormPageInfo oPage, int foreignKeyID, List<FormMappingInfo> alMappings = null) {
			FormMappingController objFormMappingCtl = new FormMappingController();
            XDocument xDoc = null;
            XDocument xResultsDoc = null;
            List<XElement> answers = null;
            StringBuilder sbQuery = new StringBuilder();
            int intNewRecId;

            bool hasFkField = false;
            
            FormMappingInfo fkMapping = new FormMappingInfo();

			XElement thisFormPage = null;
			// `oFormDataInfo.FormData` must already hold the full results XML;
			// `GetFormPostResults` sets it before calling in.
			xDoc = XDocument.Parse(oFormDataInfo.FormData);
			// Page number selection supports masters/details/children pages.
			FormMappingInfo oMapping = null;
			// *** If multiple pages and separate tables for each page then only use the data from this page for the insert ***
			if (objFormCtl.FormInfo.ExtTableForEachPage == false && objFormCtl.Pages.Count > 1) {
				// Each Page element must have a `PageNum` attribute. `SingleOrDefault` throws if
				// two pages share a number.
				thisFormPage = xDoc.Root.Elements("Pages").Elements("Page").Where(p => Convert.ToInt32(p.Attributes("PageNum").First().Value) == 1).SingleOrDefault();
				if (thisFormPage != null) {
					xResultsDoc = XDocument.Parse(thisFormPage.ToString());
					for (int i = 2; i <= objFormCtl.Pages.Count; i++) {
						int iLocal = i;
						thisFormPage = xDoc.Root.Elements("Pages").Elements("Page").Where(p => Convert.ToInt32(p.Attributes("PageNum").First().Value) == iLocal).SingleOrDefault();
						if (thisFormPage != null) {
							foreach (XElement fld in thisFormPage.Elements("Field")) {
								xResultsDoc.Root.Add(fld);
							}
						}
					}
				}
				else {
					throw new Exception("xFormPageData is Null DBMethods.vb");
				}
			}
			else {
				thisFormPage = xDoc.Root.Elements("Pages").Elements("Page").Where(p => Convert.ToInt32(p.Attributes("PageNum").First().Value) == oPage.PageNum).SingleOrDefault();
				if (thisFormPage != null) {
					xResultsDoc = XDocument.Parse(thisFormPage.ToString());
				}
				else {
					throw new Exception("xFormPageData is Null DBMethods.vb");
				}
			}			
			// Mappings are loaded for this page when the caller passes none.
			// `CopyDataFromXmlStore`'s callers may pass their own list instead.
			if (alMappings == null) {
				alMappings = objFormMappingCtl.GetByPage(oFormDataInfo.FormID, oPage.PageNum);
			}

            sbQuery.Append("INSERT INTO [" + oPage.ExtTableName + "] (" + Environment.NewLine);
 
            // This section add the Primary / Foreign Key
			if ((foreignKeyID > -1 && oPage.PageNum > 1)) {
                // Determine the FormExtPKName
				string idFieldName = objFormCtl.Pages[0].ExtIdentityColumn;
                DataSet ds = objFormCtl.ExecuteDataSet(oPage.ExtTableConnStr, "EXEC sp_help [" + oPage.ExtTableName + "]");
                DataTable dt = ds.Tables[1];
                //Find FormExternalPKName
                dt.DefaultView.Sort = "Column_name";				
				// The same `sp_help` column lookup as `GetExtTableSelectAll`. The child table must
				// contain page 1's identity column exactly once to receive the key.
				DataRowView[] oRows = dt.DefaultView.FindRows(objFormCtl.Pages[0].ExtIdentityColumn);
				if (oRows.Count() == 1) {                    
                    hasFkField = true;
                    // A synthetic int mapping whose parameter name is the control-safe form of the
                    // identity column. It is inserted at the front of `alMappings` later so the
                    // parameters line up with the column list.
                    fkMapping.DataType = "int";
                    fkMapping.PageNum = oPage.PageNum;
                    fkMapping.TableField = objFormCtl.Pages[0].ExtIdentityColumn;
                    fkMapping.FormField = Utility.GetValidControlID(objFormCtl.Pages[0].ExtIdentityColumn);
					fkMapping.Value = foreignKeyID.ToString();
					sbQuery.Append("[" + objFormCtl.Pages[0].ExtIdentityColumn + "]");
					if (alMappings.Count > 0) {
                        sbQuery.Append("," + Environment.NewLine);
                    }
                    else {
                        sbQuery.Append(Environment.NewLine);
                    }
                }
            }

            // Column list in mapping order, comma-separated with no trailing comma; the VALUES
            // list below uses the same order.
            for (int iMappings = 0; iMappings <= alMappings.Count - 1; iMappings++) {
                oMapping = alMappings[iMappings];
                sbQuery.Append("[" + oMapping.TableField + "]");
                if (iMappings < alMappings.Count - 1) {
                    sbQuery.Append("," + Environment.NewLine);
                }
				else {
                    sbQuery.Append(Environment.NewLine);
                }
            }
            sbQuery.Append(") VALUES (" + Environment.NewLine);

			if (hasFkField) {
				sbQuery.Append("@" + Utility.GetValidControlID(objFormCtl.Pages[0].ExtIdentityColumn));
				if (alMappings.Count > 0) {
					sbQuery.Append("," + Environment.NewLine);
				}
				else {
					sbQuery.Append(Environment.NewLine);
				}
            }

			for (int i = 0; i <= alMappings.Count - 1; i++) {
				oMapping = alMappings[i];
				// `Value` is cleared because the mapping objects may come from the caller and
				// still hold values from a previous record. Answers are appended to it below.
				oMapping.Value = "";
				 
				sbQuery.Append("@" + oMapping.FormField);
				if (i < alMappings.Count - 1) {
					sbQuery.Append("," + Environment.NewLine);
				}
				else {
					sbQuery.Append(Environment.NewLine);
				}

				// Collects every Answer under the Field whose `ID` attribute equals the mapping's
				// `FormField`; multi-select fields give several answers.
				answers = xResultsDoc.Root.Elements("Field").Elements("Answers").Elements("Answer").Where(a => a.Parent.Parent.Attributes("ID").First().Value == oMapping.FormField).ToList();
				// This if statement supports defect 820.
				if (answers.Count() == 0 && !string.IsNullOrEmpty(oMapping.FormFieldLabel)) {
					answers = xResultsDoc.Root.Elements("Field").Elements("Answers").Elements("Answer").Where(a => a.Parent.Parent.Attributes("ID").First().Value == oMapping.FormField).ToList();
					if (answers.Count() == 0) {
						answers = xResultsDoc.Root.Elements("Field").Elements("Answers").Elements("Answer").Where(a => a.Parent.Parent.Element("Question").Value == Utility.GetValidXmlSafeString(oMapping.FormFieldLabel)).ToList();
						if (answers.Count() == 0) {
							throw new Exception(String.Format(Localization.GetString("ImportFormFileNotFound", Utility.GetSharedResourceFile()), oMapping.FormFieldLabel));
						}
					}
				}
				
                for (int j = 0; j <= answers.Count() - 1; j++) {
                    // For bit columns only the text before the first ':' is compared with the
                    // localized `Yes.Text`. For example, a checkbox answer `Yes:1` yields "True"
                    // when the localized word is "Yes". Other types join multiple answers with
                    // commas, so "A" and "B" become "A,B".
                    switch (oMapping.DataType) {
                        case "bit":
                            string[] answerValues = answers[j].Value.Split(new char[] { ':' }, StringSplitOptions.RemoveEmptyEntries);
                            if (answerValues[0] == Localization.GetString("Yes.Text", Utility.GetSharedResourceFile())) {
                                oMapping.Value = "True";
                            }
							else {
                                oMapping.Value = "False";
                            }
                            break;
                        default:
                            oMapping.Value += answers[j].Value;
                            break;
                    }
                    if (j < answers.Count - 1) {
                        oMapping.Value += ",";
                    }
                }
            }
            // The key mapping is placed first so its parameter matches the first column named in
            // the INSERT.
            if (hasFkField) {
				alMappings.Insert(0, fkMapping);
            }
            sbQuery.Append(")" + Environment.NewLine);
            // `SCOPE_IDENTITY()` returns the identity created by this INSERT, which
            // `AddExtTableData` passes back as the new row id. The user's culture is supplied
            // alongside the values.
            sbQuery.Append("SELECT SCOPE_IDENTITY()");
            intNewRecId = DataProvider.Instance().AddExtTableData(
			sbQuery.ToString(),
			alMappings,
			oPage.ExtTableConnStr,
			Utility.GetUserCulture()
			);
            
            return intNewRecId;
        }
        
        /// <summary>
        /// Writes a submission to the external tables and returns the row id of page 1's table.
        /// With a table per page, pages run in order: page 1 gets no key, its new id is remembered,
        /// and later pages receive it. For example, page 1 inserts as 57 and pages 2 and 3 store 57
        /// in the key column. Any failure is rethrown as `ExtTableException`, using the localized
        /// `SQLCustomError` text when it exists.
        /// </summary>
        public int AddToExternalTable(FormController objFormCtl, FormDataInfo oFormDataInfo, List<FormMappingInfo> alMappings = null) {
            int intForeignKeyID = -1;
            int intRetVal = -1;
            
            try {
                if (objFormCtl.FormInfo.ExtTableForEachPage) {
                    foreach (FormPageInfo oPage in objFormCtl.Pages) {
                        intRetVal = AddPageToExternalTable(objFormCtl, oFormDataInfo, oPage, intForeignKeyID);
                        if (intForeignKeyID == -1) {
                            intForeignKeyID = intRetVal;
                        }
                    }
                }
                else {
                    // `intRetVal` is still -1 here, so the single shared row is inserted without a
                    // key column.
                    intForeignKeyID = AddPageToExternalTable(objFormCtl, oFormDataInfo, objFormCtl.Pages[0], intRetVal);
                }
                return intForeignKeyID;
            }
            catch (Exception ex) {
                string newCustomError = null;
				if (!String.IsNullOrEmpty(Localization.GetString("SQLCustomError", Utility.GetSharedResourceFile()))) {
					newCustomError = Localization.GetString("SQLCustomError", Utility.GetSharedResourceFile());
				}
				else {
					newCustomError = ex.Message;
				}
                throw new ExtTableException(newCustomError, ex, objFormCtl.FormInfo.ExtTableName, oFormDataInfo.FormDataID);
            }
        }

        public void UpdateExternalTable(FormController objFormCtl, FormDataInfo oformDataInfo)
        {
            XDocument xDoc = null;
            List<XElement> answers = null;
            StringBuilder sb = new StringBuilder();
            FormMappingController objFormMappingCtl = new FormMappingController();
            List<FormMappingInfo> alMappings = null;
            xDoc = XDocument.Parse(oformDataInfo.FormData);
            FormMappingInfo oMapping = null;
			for (int i = 0; i <= objFormCtl.Pages.Count - 1; i++) {
				// The builder is reused per page, so it is emptied before each page's statement.
				sb.Remove(0, sb.Length);
                alMappings = objFormMappingCtl.GetByPage(oformDataInfo.FormID, objFormCtl.Pages[i].PageNum);
                sb.Append("UPDATE [" + objFormCtl.Pages[i].ExtTableName + "] SET " + Environment.NewLine);
                for (int j = 0; j <= alMappings.Count - 1; j++) {
                    oMapping = alMappings[j];
                    oMapping.Value = "";
                    sb.Append("[" + oMapping.TableField + "] = ");
                    sb.Append("@" + oMapping.FormField);
					if (j < alMappings.Count - 1) {
						sb.Append("," + Environment.NewLine);
					}
					else {
						sb.Append(Environment.NewLine);
					}
                    // Searches Answer elements across the whole document, not only the current
                    // page, matching by the owning Field's `ID`.
                    answers = xDoc.Descendants("Answer").Where(a => a.Parent.Parent.Attributes("ID").First().Value == oMapping.FormField).ToList();
                    for (int k = 0; k <= answers.Count() - 1; k++) {
                        switch (oMapping.DataType) {
                            case "bit":
                                // Here a bit column becomes "True" only when the whole answer text
                                // equals `Yes.Text`; any other answer gives "False".
                                if (answers[k].Value == Localization.GetString("Yes.Text", Utility.GetSharedResourceFile())) {
                                    oMapping.Value = "True";
                                }
								else {
                                    oMapping.Value = "False";
                                }
                                break;
                            default:
                                oMapping.Value += answers[k].Value;
                                break;
                        }
                        if (k < answers.Count - 1) {
                            oMapping.Value += ",";
                        }
                    }
                }
                // Every page's table is matched on page 1's identity column, so child tables are
                // updated through the key they were inserted with.
                sb.Append("WHERE " + objFormCtl.Pages[0].ExtIdentityColumn + " = " + oformDataInfo.ExtTableRowId.ToString());
                if (alMappings.Count > 0) {
					DataProvider.Instance().UpdateExternalTable(
					sb.ToString(),
					alMappings,
					objFormCtl.FormInfo.ExtTableConnStr,
					Utility.GetUserCulture()
					);
                }
                if (!objFormCtl.FormInfo.ExtTableForEachPage) {
                    break;
                }
            }
        }

        /// <summary>
        /// Runs schema checks for stored submissions selected through the current page's external
        /// row ids, and tallies total, succeeded and failed rows. Only `ExtTableException` is
        /// counted as a failure; any other exception ends the run and propagates.
        /// </summary>
        public DataTransferInfo CopyDataFromXmlStore(FormController objFormCtl, string modulePath, List<FormMappingInfo> alMappings) {
            DataTransferInfo oRetVal = new DataTransferInfo();
            List<FormDataInfo> fdList = null;
            oRetVal.ExtTableName = objFormCtl.FormInfo.CurrentPage.ExtTableName;
			fdList = GetFormDataToCopy(objFormCtl.FormInfo.ModuleID, GetExternalTableIDCsvString(objFormCtl.FormInfo));
			foreach (FormDataInfo fdRow in fdList) {
				try {
					oRetVal.TotalRows += 1;
					VerifyExtTableSchemaToXmlData(objFormCtl, fdRow, alMappings);
					if (objFormCtl.FormInfo.CurrentPage.PageNum == 1) {                        
                    }
					oRetVal.SuccessRows += 1;
				}
				catch (ExtTableException extEx) {
					oRetVal.FailedRows += 1;
					oRetVal.ExceptionList.Add(extEx);
				}
			}
            return oRetVal;
        }

        /// <summary>
        /// Checks a submission against the current page's external table. Each mapped column must
        /// exist in the `sp_help` column list with a Type equal to the mapping's `DataType`, and
        /// the submission XML must contain a Field with the mapping's ID on some page. The first
        /// failed check throws a localized `ExtTableException`.
        /// </summary>
        private void VerifyExtTableSchemaToXmlData(FormController objFormCtl, FormDataInfo oFormDataInfo, List<FormMappingInfo> alMappings) {
            DataSet ds = null;
            XDocument xDoc = XDocument.Parse(oFormDataInfo.FormData);
            XElement thisFormPage = null;

            ds = objFormCtl.ExecuteDataSet(objFormCtl.FormInfo.CurrentPage.ExtTableConnStr, "EXEC sp_help [" + objFormCtl.FormInfo.CurrentPage.ExtTableName + "]");
            DataTable dt = ds.Tables[1];
            DataView dv = dt.DefaultView;
            foreach (FormMappingInfo localMapping in alMappings) {
				// `RowFilter` narrows the column list to the mapped column name. An empty view
				// means the table has no such column.
				dv.RowFilter = string.Format("Column_Name = '{0}'", localMapping.TableField);
				if (dv.Count == 0) {
                    throw new ExtTableException(string.Format(Localization.GetString("InvalidMapping", Utility.GetSharedResourceFile()), localMapping.TableField), null, objFormCtl.FormInfo.CurrentPage.ExtTableName, oFormDataInfo.FormDataID);
                }
				else {
					if (dv[0].Row["Type"].ToString() != localMapping.DataType) {
                        throw new ExtTableException(string.Format(Localization.GetString("InvalidDataType", Utility.GetSharedResourceFile()), localMapping.DataType, localMapping.FormFieldLabel), null, objFormCtl.FormInfo.CurrentPage.ExtTableName, oFormDataInfo.FormDataID);
                    }
				}				
				thisFormPage = xDoc.Root.Elements("Pages").Elements("Page").Elements("Field").FirstOrDefault(c => c.Attributes("ID").First().Value == localMapping.FormField);
                if (thisFormPage == null) {
                    throw new ExtTableException(string.Format(Localization.GetString("MissingFormField", Utility.GetSharedResourceFile()), localMapping.TableField, localMapping.FormFieldLabel), null, objFormCtl.FormInfo.CurrentPage.ExtTableName, oFormDataInfo.FormDataID);
                }
            }
        }

        /// <summary>
        /// Creates one placeholder form-data record per row of the form's external table. Each
        /// record has `&lt;FormResults/&gt;` as its XML and points at that row through
        /// `ExtTableRowId`. Insert failures are counted and kept as `ExtTableException`s, wrapping
        /// other exception types, while the loop goes on.
        /// </summary>
        public DataTransferInfo AttachExtTableData(FormInfo oFormInfo, int userId) {
            String extTableConnection;
            DataTransferInfo oRetVal = new DataTransferInfo();
            FormDataInfo fdInfo = null;
            FormDataController fdCtl = new FormDataController();
            // This SELECT prefixes the table name with `ObjectQualifier`, unlike the other
            // external-table queries in this class.
            string sql = string.Format(
                "SELECT {0} FROM {1}{2}"
                , oFormInfo.ExtIdentityColumn
                , DataProvider.Instance().ObjectQualifier
                , oFormInfo.ExtTableName
            );

            oRetVal.ExtTableName = oFormInfo.ExtTableName;
            // An unset external connection string is passed on as an empty string.
            extTableConnection = string.Empty;
            if (!string.IsNullOrEmpty(oFormInfo.ExtTableConnStr)) {
                extTableConnection = oFormInfo.ExtTableConnStr;
            }

            DataTable exttableIds = DataProvider.Instance().ExecuteSQL(extTableConnection, sql);
            foreach (DataRow dr in exttableIds.Rows) {
                oRetVal.TotalRows += 1;

                fdInfo = new FormDataInfo();
                fdInfo.FormID = oFormInfo.FormID;
                fdInfo.ModuleID = oFormInfo.ModuleID;
                fdInfo.PortalID = oFormInfo.PortalID;
                // The id is parsed outside the try block, so a non-integer id stops the whole run
                // instead of being counted as one failed row.
                fdInfo.ExtTableRowId = int.Parse(dr[oFormInfo.ExtIdentityColumn].ToString());
                fdInfo.CreatedByID = userId;

                fdInfo.FormData = "<FormResults/>";
                try {
                    fdCtl.Add(fdInfo);
                    oRetVal.SuccessRows += 1;
                }
                catch (Exception ex) {
                    oRetVal.FailedRows += 1;
                    oRetVal.ExceptionList.Add(ex as ExtTableException ?? new ExtTableException(ex.Message, ex, oFormInfo.ExtTableName, fdInfo.FormDataID));
                }
            }

            return oRetVal;
        }

        /// <summary>
        /// Returns all identity values of the current page's external table as a comma list, for
        /// example "3,7,12". With no rows it returns `int.MinValue` as text, so the list is never
        /// empty.
        /// </summary>
        public string GetExternalTableIDCsvString(FormInfo oFormInfo) {
            StringBuilder sb = new StringBuilder();
            
            string sql = "SELECT [" + oFormInfo.CurrentPage.ExtIdentityColumn + "] FROM [" + oFormInfo.CurrentPage.ExtTableName + "]" + Environment.NewLine;
            using (IDataReader objReader = DataProvider.Instance().ExecuteDataReader(oFormInfo.ExtTableConnStr, sql)) {
				while (objReader.Read()) {
					sb.Append(objReader.GetValue(0).ToString() + ",");
				}
			}
            if (sb.Length > 0) {
                sb.Remove(sb.Length - 1, 1);
            }
            else {
                sb.Append(int.MinValue.ToString());
            }
            return sb.ToString();
        }

        /// <summary>
        /// Returns the external row ids of submissions in the date range as a comma list, or an
        /// empty string when there are none.
        /// </summary>
        public string GetExtIdByDate(int moduleId, DateTime dtStart, DateTime dtEnd) {
            string retVal = string.Empty;

            using (IDataReader objReader = DataProvider.Instance().GetExtIdByDate(moduleId, dtStart, dtEnd)) {
				while (objReader.Read()) {
					retVal += objReader.GetValue(0).ToString() + ",";
				}
			}
			
			if (retVal.Length > 0) {
				retVal = retVal.Remove(retVal.Length - 1, 1);
			}
            return retVal;
        }

        /// <summary>
        /// Deletes the external rows of all submissions in the date range. Page tables are
        /// processed last page first, so tables holding page 1's identity column as a key are
        /// cleared before page 1's own table. Nothing runs when the range has no ids.
        /// </summary>
        public void DeleteExtTableRange(FormInfo oFormInfo, int moduleId, DateTime dtStart, DateTime dtEnd) {
            string strQuery = null;
			FormController objFormCtl = new FormController(moduleId);
			string idCsv = GetExtIdByDate(moduleId, dtStart, dtEnd);
			
			if(!string.IsNullOrEmpty(idCsv)) {
				for (int i = objFormCtl.Pages.Count - 1; i >= 0; i--) {
					strQuery = string.Empty;
					strQuery = "DELETE FROM [" + objFormCtl.Pages[i].ExtTableName + "]" + Environment.NewLine;
					// Every table is filtered on page 1's identity column with the same id list.
					strQuery += "WHERE " + objFormCtl.Pages[0].ExtIdentityColumn + " IN (" + idCsv + ")";
					DataProvider.Instance().ExecuteSQL(oFormInfo.ExtTableConnStr, strQuery);
				}
			}
        }

        /// <summary>
        /// Deletes every submission in a date range together with its uploaded files. One
        /// connection and transaction cover the file rows and form-data rows. External-table
        /// deletes go through their own connection string and are not part of that transaction.
        /// Files on disk are removed only after the commit, so a rollback leaves them in place. An
        /// empty range surfaces as `ArgumentException` from the XML read and is rolled back without
        /// being rethrown.
        /// </summary>
        public void DeleteRange(FormInfo oFormInfo, int moduleId, DateTime dtStart, DateTime dtEnd, string modulePath)
        {
            SqlTransaction objTransaction = null;
            SqlConnection objConnection = new SqlConnection();
            objConnection = new SqlConnection(DataProvider.Instance().ConnectionString);
            objConnection.Open();
            objTransaction = objConnection.BeginTransaction();
            try
            {
                int formDataID = 0;
            
				FormFileDataController fileCtl = new FormFileDataController();
                List<FormFileDataInfo> fileList = new List<FormFileDataInfo>();
                // Page 1 with a page size of `int.MaxValue` fetches the whole range in one call.
                DataSet results = List(moduleId, dtStart, dtEnd, 1, int.MaxValue, modulePath);
                DataTable resultsTable = results.Tables[0];
                foreach (DataRow dr in resultsTable.Rows)
                {
                    // `FormDataId` is column 0 on both paths; on the external path it comes from
                    // the dictionary filled in `GetFormResultsExt`.
                    formDataID = Convert.ToInt32(dr["FormDataId"]);
                    List<FormFileDataInfo> tmpFiles = fileCtl.GetByFormData(formDataID);
                    foreach (FormFileDataInfo item in tmpFiles)
                    {
                        fileList.Add(item);
                    }
                }
                foreach (FormFileDataInfo file in fileList)
                {
                    fileCtl.Delete(file.FileDataId, objTransaction);
                }
                if (oFormInfo.UseExtTable)
                {
                    // Runs before `DeleteFormDataRange` in the same sequence; the ids come from
                    // `GetExtIdByDate` for the same module and range.
                    DeleteExtTableRange(oFormInfo, moduleId, dtStart, dtEnd);
                }
                DataProvider.Instance().DeleteFormDataRange(moduleId, dtStart, dtEnd, objTransaction);
                objTransaction.Commit();
                foreach (FormFileDataInfo file in fileList)
                {
                    if (File.Exists(HttpContext.Current.Server.MapPath(file.FullFilePath)))
                    {
                        File.Delete(HttpContext.Current.Server.MapPath(file.FullFilePath));
                    }
                }
            }
            catch (ArgumentException)
            {
                objTransaction.Rollback();
            }
            catch (IOException IOex)
            {
                objTransaction.Rollback();
                throw IOex;
            }
            catch (SqlException SqlEx)
            {
                objTransaction.Rollback();
                throw SqlEx;
            }
            catch (Exception ex)
            {
                objTransaction.Rollback();
                throw ex;
            }
            finally
            {
                if (objConnection.State == ConnectionState.Open)
                {
                    objConnection.Close();
                }
            }
        }

        /// <summary>
        /// Deletes one submission inside its own transaction. The order is: its file rows, its
        /// form-data row, then its external rows page by page from last to first. Disk files are
        /// removed after the commit. Every failure rolls back and is rethrown with its original
        /// stack.
        /// </summary>
        public void Delete(int moduleId, int formDataId, FormInfo oFormInfo)
        {
            SqlTransaction objTransaction = null;
            SqlConnection objConnection = new SqlConnection();
            FormDataInfo oFormData = null;
            objConnection = new SqlConnection(DataProvider.Instance().ConnectionString);
            objConnection.Open();
            objTransaction = objConnection.BeginTransaction();
            try
            {
				FormFileDataController fileCtl = new FormFileDataController();
				List<FormFileDataInfo> fileList = null;
				FormController objFormCtl = null;
				string strQuery = null;
                fileList = fileCtl.GetByFormData(formDataId);
				// - delete files
				foreach (FormFileDataInfo file in fileList)
				{
					fileCtl.Delete(file.FileDataId, objTransaction);
				}
                if (oFormInfo.UseExtTable)
                {
                    // The record is read before its row is deleted because its `ExtTableRowId` is
                    // needed for the external deletes that follow.
                    oFormData = Get(formDataId, moduleId);
                }
                // -Delete the result xml
                DataProvider.Instance().DeleteFormData(moduleId, formDataId, objTransaction);
                if (oFormInfo.UseExtTable)
                {
                    // - delete external table
                    objFormCtl = new FormController(moduleId);
                    for (int i = objFormCtl.Pages.Count - 1; i >= 0; i--)
                    {
                        strQuery = string.Empty;
                        strQuery = "DELETE FROM [" + objFormCtl.Pages[i].ExtTableName + "]" + Environment.NewLine;
						// Each page table is filtered on page 1's identity column with this
						// record's external id, as in `DeleteExtTableRange`.
						strQuery += "WHERE " + objFormCtl.Pages[0].ExtIdentityColumn + " = " + oFormData.ExtTableRowId.ToString();
                        // All external deletes use the current page's connection string.
                        DataProvider.Instance().DeleteExternalTable(strQuery, oFormInfo.CurrentPage.ExtTableConnStr);
                    }
                }
                // - Commit the transaction
                objTransaction.Commit();
                // - Delete the Files
                foreach (FormFileDataInfo file in fileList)
                {
                    if (File.Exists(HttpContext.Current.Server.MapPath(file.FullFilePath)))
                    {
                        File.Delete(HttpContext.Current.Server.MapPath(file.FullFilePath));
                    }
                }
            }
			catch (IOException)
			{
				objTransaction.Rollback();
				throw;
			}
			catch (SqlException)
			{
				objTransaction.Rollback();
				throw;
			}
			catch (Exception)
			{
				objTransaction.Rollback();
				throw;
			}
			finally
			{
				if (objConnection.State == ConnectionState.Open)
				{
					objConnection.Close();
				}
			}
		}

		/// <summary>
		/// Hands the module id to the provider, which resets the external-row links.
		/// </summary>
		public void SetExtTableIdNull(int moduleId) {
			// Only used if one page1 is saved, should never happen but will clean up data.
			DataProvider.Instance().SetExtTableIdNull(moduleId);
        }

		/// <summary>
		/// Page-level form of the same reset, scoped to one form and page number.
		/// </summary>
		public void SetPageExtTableIdNull(int formID, int pageNum) {			
			DataProvider.Instance().SetPageExtTableIdNull(formID, pageNum);
		}

		public DataSet ExecuteDataSet(string connString, string query) {
			return DataProvider.Instance().ExecuteDataSet(connString, query);
		}

		/// <summary>
		/// Entry point for saving a post. When the module's settings enable transactions, the work
		/// runs inside a `TransactionScope` that commits only if `Complete` is reached. On any
		/// exception the files listed in `_alSavedFiles` are deleted from disk before the exception
		/// is rethrown. Without transactions nothing is cleaned up on failure.
		/// </summary>
		public XDocument GetFormResults(int moduleId, Panel pnlForm, string modulePath, List<string> disabledValidators, int portalId = -1, int userId = 0, int formDataId = 0) {
			bool rollBack = false;
			XDocument xResults = null;
			FormSettings settings = Utility.GetFormSettings(moduleId);

			if (settings.UseTransactions) {
				using (TransactionScope scope = new TransactionScope()) {
					try {
						xResults = GetFormPostResults(moduleId, pnlForm, modulePath, disabledValidators, portalId, userId, formDataId);
						scope.Complete();
					}
					catch (IOException) {
						rollBack = true;
						throw;
					}
					catch (SqlException) {
						rollBack = true;
						throw;
					}
					catch (Exception) {
						rollBack = true;
						throw;
					}
					finally {
						// - Remove the files saved to disk when the post failed
						if (rollBack) {
							foreach (string savedFile in _alSavedFiles) {
								if (File.Exists(savedFile)) {
									File.Delete(savedFile);
								}
							}
						}
					}
				}
			}
			else {
				xResults = GetFormPostResults(moduleId, pnlForm, modulePath, disabledValidators, portalId, userId, formDataId);
			}
			return xResults;
		}

		/// <summary>
		/// Builds the results XML for a post and saves it. It loads the `FormResults.xml` template,
		/// stamps submitter, date and form name, and reserves a form-data record first when data is
		/// saved. It then adds a Page element per form page with one Field per input control, its
		/// answers read from the live control, and collects query-string and post parameters. At
		/// the end it writes external tables and stores the final XML. `formDataId` &gt; 0 means an
		/// existing record is being saved again.
		/// </summary>
		private XDocument GetFormPostResults(int moduleId, Panel pnlForm, string modulePath, List<string> disabledValidators, int portalId = -1, int userId = 0, int formDataId = 0) {
			// - Get results xml structure
			// - post process flags that are set throughout
			XDocument xPageData = null;
			XDocument xResultsXml = null;
			FormController objFormCtl = null;
			WebControl oControl = null;
			HtmlControl objFile = null;
			HtmlInputHidden objHtmlHidden = null;
			TextEditor objHTMLEditor = null;
			List<FormControlInfo> formControlInfo = null;
			XElement xPage = null;
			XElement xPageRoot = null;
			string strQParams = "";
			XElement xField = null;
			XElement xQuestion = null;
			XElement xAnswers = null;
			XElement xFormName = null;
			string strFieldName = "";
			string strSetPostParams = "";
			FormSettings settings = Utility.GetFormSettings(moduleId);

			// -Get Needed Info
			objFormCtl = new FormController(moduleId);
			// The template is read from the module's assets on every post; its root must contain a
			// `Pages` element, which receives the page entries.
			xResultsXml = XDocument.Load(HttpContext.Current.Server.MapPath(modulePath + "/assets/xml/FormResults.xml"));
			// Hide Posted By Checkbox in Module Settings.
			if (!settings.HidePostedBy) {
				GetSubmittedBy(xResultsXml, portalId, userId);
			}
			
			WebControl objSubmitBtn = null;
			if (objFormCtl.Pages.Count == 1) {
				objSubmitBtn = pnlForm;
			}
			else {
				objSubmitBtn = (WebControl)pnlForm.FindControl("formWizard");
			}

			xPageRoot = xResultsXml.Root.Elements("Pages").SingleOrDefault();
			// The date uses the general short pattern "g" of the current culture, for example
			// "3/5/2024 2:07 PM" in en-US.
			xResultsXml.Root.Add(new XAttribute("Date", System.DateTime.Now.ToString("g")));
			xFormName = xResultsXml.Root.Elements("FormName").SingleOrDefault();
			if (xFormName != null) {
				xFormName.Value = objFormCtl.FormInfo.FormName;
			}
			FormDataInfo oFormDataInfo = null;
			bool updateExtTable = false;
			// The record is created before any answers are processed. Its `FormDataID` is needed
			// for uploaded-file rows and the `datarecordid` hidden field. Its empty `FormData` is
			// replaced by `Update` at the end.
			if (objFormCtl.FormInfo.SaveData) {
				if (formDataId > 0) {
					oFormDataInfo = Get(formDataId, moduleId);
				}
				if (oFormDataInfo == null) {					
					oFormDataInfo = new FormDataInfo();
					oFormDataInfo.FormID = objFormCtl.FormInfo.FormID;
					oFormDataInfo.PortalID = portalId;
					oFormDataInfo.ModuleID = moduleId;
					oFormDataInfo.FormData = string.Empty;
					oFormDataInfo.CreatedByID = userId;
					oFormDataInfo.FormDataID = Add(oFormDataInfo);
					formDataId = oFormDataInfo.FormDataID;
				} else {
					// existing entry found. need to do update instead of insert.
					updateExtTable = true;
				}
			}

			foreach (FormPageInfo oPage in objFormCtl.Pages)
			{
				// Controls are reordered by `SortControls` first, so Field elements follow the
				// sorted order.
				xPageData = XDocument.Parse(oPage.PageData);
				xPageData = SortControls(xPageData, modulePath);
				xPage = new XElement("Page");
				xPage.Add(new XAttribute("PageNum", oPage.PageNum));
                xPage.Add(new XAttribute("ExtTableName", oPage.ExtTableName));
                xPage.Add(new XAttribute("ExtIdentityColumn", oPage.ExtIdentityColumn));
                // Each Page element carries its external-table settings so
                // `AddPageToExternalTable` can select pages by number from the stored XML.
                xPage.Add(new XAttribute("ExtTableConnStr", oPage.ExtTableConnStr));
                xPageRoot.Add(xPage);

				if (xPage != null) {
					// The `FormDataID` attribute is added once, with 0 when data is not being
					// saved and no id was passed.
					if (xResultsXml.Root.Attributes("FormDataID").FirstOrDefault() == null) {
						xResultsXml.Root.Add(new XAttribute("FormDataID", formDataId));
					}
					
					formControlInfo = objFormCtl.GetFormControlArray(xPageData);
					string emailSendToControl = null;
					if (objFormCtl.FormInfo.EmailSendAction == FormInfo.EmailActionNone.UseForm) {
						emailSendToControl = objFormCtl.FormInfo.EmailSendToControl;
					}

					// - processing field uploads requires external data source.
					FormFileDataController fileCtl = new FormFileDataController();
					List<FormFileDataInfo> files = null;
					// Existing file rows are loaded so a re-submitted upload can reuse its
					// `FormFileDataInfo` instead of creating a new row.
					if (formDataId > 0) {
						files = fileCtl.GetByFormData(formDataId);
					}
					foreach (FormControlInfo oFormControlInfo in formControlInfo) {
						// Labels and submit buttons produce no Field element.
						if (oFormControlInfo.Type != ControlType.Label && oFormControlInfo.Type != ControlType.SubmitButton) {
							strFieldName = Utility.GetValidControlID(oFormControlInfo.FieldName);
							if (string.IsNullOrEmpty(strFieldName)) {
								strFieldName = Utility.GetValidControlID(oFormControlInfo.Label);
                            }
							xField = new XElement("Field");
							xPage.Add(xField);
							xField.Add(new XAttribute("ID", oFormControlInfo.ID));
							foreach (FormControlInfo validator in oFormControlInfo.Validators) {
								// A Field is flagged `DisabledByFieldRule` when any posted
								// validator client id ends with one of its validator IDs; the flag
								// is added at most once.
								string disabledValidatorId = disabledValidators.Where(d => d.EndsWith(validator.ID)).SingleOrDefault();
								if (!String.IsNullOrEmpty(disabledValidatorId)) {
									if (xField.Attributes("DisabledByFieldRule").FirstOrDefault() == null) {
											xField.Add(new XAttribute("DisabledByFieldRule", "true"));
									}
								}
							}
                            // The Question text is the control-safe field name, falling back to
                            // the control-safe label when the field name is empty.
                            xQuestion = new XElement("Question", strFieldName);
							xField.Add(xQuestion);
							xAnswers = new XElement("Answers");
							xField.Add(xAnswers);

							switch (oFormControlInfo.Type) {
								case ControlType.FileUpload:
									// Controls are found by ID among all descendants of the form
									// panel, using the variable that matches the control type.
									objFile = Utility.GetChildsRecursive(pnlForm).OfType<HtmlControl>().Where(c => c.ID == oFormControlInfo.ID).FirstOrDefault();
									break;
								case ControlType.HiddenField:
									objHtmlHidden = Utility.GetChildsRecursive(pnlForm).OfType<HtmlInputHidden>().Where(c => c.ID == oFormControlInfo.ID).FirstOrDefault();
									if (objHtmlHidden == null) {
										// A hidden field with no control of its own falls back to
										// the control with ID `datarecordid`.
										objHtmlHidden = Utility.GetChildsRecursive(pnlForm).OfType<HtmlInputHidden>().Where(c => c.ID == "datarecordid").FirstOrDefault();
                                    }
									break;
								case ControlType.HTMLEditor:
									objHTMLEditor = Utility.GetChildsRecursive(pnlForm).OfType<TextEditor>().Where(c => c.ID == oFormControlInfo.ID).FirstOrDefault();
									break;
								default:
									oControl = Utility.GetChildsRecursive(pnlForm).OfType<WebControl>().Where(c => c.ID == oFormControlInfo.ID).FirstOrDefault();
									break;
							}
							if (oControl != null || objFile != null || objHtmlHidden != null || objHTMLEditor != null) {
								string strValue = string.Empty;
								switch (oFormControlInfo.Type) {
									case ControlType.CheckBox:
										C5CheckBox objCheckBox = oControl as C5CheckBox;
										// The literal marker value is cleared, so the stored
										// answer ends with an empty value part.
										if (objCheckBox.Value == "PELNEREL") {
											objCheckBox.Value = string.Empty;
                                        }
										// Checkbox answers are stored as `word:value`, with the
										// localized No or Yes word. For example, a checked box
										// with value "News" gives `Yes:News` when the localized
										// word is "Yes".
										strValue = string.Format("{0}:{1}", Localization.GetString("No", Utility.GetSharedResourceFile()), objCheckBox.Value);
										if (objCheckBox.Checked) {
											strValue = string.Format("{0}:{1}", Localization.GetString("Yes", Utility.GetSharedResourceFile()), objCheckBox.Value);
										}
										AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue);
										break;
                                    case ControlType.TextBox:
                                        // Calendar text boxes are read through the date picker's
                                        // selected date in the current culture's short date
                                        // format; no date leaves an empty answer.
                                        if (oFormControlInfo.UseCalendar) {
                                            var rdp = (Telerik.Web.UI.RadDatePicker)oControl;
                                            if (rdp.SelectedDate != null) {
                                                strValue = Utility.CleanInput(rdp.SelectedDate.Value.ToShortDateString(), oFormControlInfo.AllowMarkup);
                                            }
                                        }
                                        else {
                                            if (((TextBox)oControl).Text != string.Empty) {
                                                strValue = Utility.CleanInput(((TextBox)oControl).Text, oFormControlInfo.AllowMarkup);
                                            }
                                        }
										AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue);
										break;
									case ControlType.RadioButtonList:
										C5RadioButtonList objRadButtonList = oControl as C5RadioButtonList;
										if (objRadButtonList.SelectedIndex > -1) {
											// `ListItemToSave` decides whether the item's display
											// text or its value is stored.
											if (oFormControlInfo.ListItemToSave == FormController.ListItemToSave.Text) {
												strValue = Utility.CleanInput(objRadButtonList.SelectedItem.Text, oFormControlInfo.AllowMarkup);
											}
											else {
												strValue = Utility.CleanInput(objRadButtonList.SelectedItem.Value, oFormControlInfo.AllowMarkup);
											}
										}
										AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue);
										break;
									case ControlType.DropDownList:
										if(((DropDownList)oControl).SelectedIndex > -1) {											
											if(oFormControlInfo.ListItemToSave == FormController.ListItemToSave.Text) {												
												strValue = Utility.CleanInput(((DropDownList)oControl).SelectedItem.Text, oFormControlInfo.AllowMarkup);
											} else {												
												strValue = Utility.CleanInput(((DropDownList)oControl).SelectedItem.Value, oFormControlInfo.AllowMarkup);
											}
										}
										AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue);
										break;
									case ControlType.CheckBoxList:
										string[] strListParams = null;
										string strListValue = null;
                                        C5CheckBoxList objCheckBoxList = oControl as C5CheckBoxList;                                        
										XElement oAnsNode = null;
										// A checkbox item value may hold `answer[#]param`. The
										// part before `[#]` is stored as the answer and the part
										// after becomes the answer's `ParamName` attribute, which
										// `GetMultiValuedParams` turns into a named parameter. For
										// example, "red[#]color" stores "red" with `ParamName`
										// "color".
										Regex objParamRegEx = new Regex(@"\[#\]");
										foreach (ListItem ctrl in objCheckBoxList.Items) {
											strListValue = string.Empty;
											if (ctrl.Selected) {
												if (oFormControlInfo.ListItemToSave == FormController.ListItemToSave.Text) {
													strValue = Utility.CleanInput(ctrl.Text, oFormControlInfo.AllowMarkup);
												}
												else {
													// The limit of 2 keeps any later `[#]` inside the
													// parameter part.
													strListParams = objParamRegEx.Split(ctrl.Value, 2);
													if (strListParams.Length > 0) {
														strValue = strListParams[0];
														strValue = Utility.CleanInput(strValue, oFormControlInfo.AllowMarkup);
													}
													if (strListParams.Length == 2) {
														if (!string.IsNullOrEmpty(strListParams[1])) {
															strListValue = strListParams[1];
														}
													}
												}
												oAnsNode = AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue);
												if (!string.IsNullOrEmpty(strListValue)) {
													Utility.AddAttribute(xPageData, oAnsNode, "ParamName", strListValue);
                                                }
											}
										}
										break;
									case ControlType.ListBox:
										ListBox objListBox = (ListBox)oControl;
										foreach (ListItem lbControl in objListBox.Items) {
											if (lbControl.Selected) {
												if (oFormControlInfo.ListItemToSave == FormController.ListItemToSave.Text) {
													strValue = Utility.CleanInput(lbControl.Text, oFormControlInfo.AllowMarkup);
												}
												else {
													strValue = Utility.CleanInput(lbControl.Value, oFormControlInfo.AllowMarkup);
												}
												AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue);
											}
										}
										break;
									case ControlType.HiddenField:
										// Three hidden field names, compared case-insensitively,
										// get server values: the record id, the client's host
										// address and the user id. Any other hidden field stores
										// its posted value after `CleanInput`.
										if (oFormControlInfo.FieldName.ToLower() == "datarecordid") {
											strValue = formDataId.ToString();
										}
										else if (oFormControlInfo.FieldName.ToLower() == "clientid") {
											strValue = HttpContext.Current.Request.UserHostAddress;
										}
										else if (oFormControlInfo.FieldName.ToLower() == "userid") {
											strValue = userId.ToString();
										}
										else {
											if (objHtmlHidden.Value != string.Empty) {
												strValue = Utility.CleanInput(objHtmlHidden.Value, oFormControlInfo.AllowMarkup);
											}
										}
										AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue);
										break;
									case ControlType.FileUpload:
										FormFileDataInfo fileInfo = null;
										HtmlInputFile fileUpload = null;
										fileUpload = (HtmlInputFile)objFile;
										// A disabled upload control is skipped entirely, so its
										// Field keeps an empty Answers element.
										if (fileUpload.Disabled) {
											break;
										}
										fileInfo = null;
										// The answer defaults to the localized no-upload text
										// until a file or an existing file row replaces it.
										strValue = Localization.GetString("NoUpload.Text", _sharedResourceFile);
										// - see if there is an existing file from previous saves/submits
										if (formDataId > 0) {
											foreach (FormFileDataInfo file in files) {
												if (file.ControlId == oFormControlInfo.ID) {
													fileInfo = file;
													break;
												}
											}
                                        }
										if (fileInfo == null) {
											fileInfo = new FormFileDataInfo();
										}
										if (fileUpload.PostedFile != null) {
											if (fileUpload.PostedFile.FileName != string.Empty) {
												// `MaxFileSize` is multiplied by 1000 to get bytes,
												// so a limit of 500 allows 500,000 bytes. A larger
												// upload throws `IOException`, which in
												// transactional mode removes files already saved in
												// this post.
												if (fileUpload.PostedFile.ContentLength > (oFormControlInfo.MaxFileSize * 1000)) {
													string strMaxFileSizeError = "";
													strMaxFileSizeError = Localization.GetString("FileSize.ErrorMessage", _sharedResourceFile);
													strMaxFileSizeError = strMaxFileSizeError.Replace("[FILENAME]", fileUpload.PostedFile.FileName);
													strMaxFileSizeError = strMaxFileSizeError.Replace("[MAXFILESIZE]", oFormControlInfo.MaxFileSize.ToString());
													throw new IOException(strMaxFileSizeError);
												}
												//Handle what file name IE or Firefox
												string[] fileNameBits = fileUpload.PostedFile.FileName.Split('\\', '/');
												if (fileNameBits.Length > 0) {
													strValue = fileNameBits[fileNameBits.Length - 1];
												}
												// **** Start DelFileFromFile === all files are moved to a lookup table with an FormFileDataID, this supports multiple saves of same record
												if (formDataId > 0) {
													if (fileInfo != null) {
														if (!oFormControlInfo.StoreInDB) {
															// -- only delete the file on a new filename
															if (fileInfo.OrigFileName != strValue || oFormControlInfo.StoreInDB) {
																if (!string.IsNullOrEmpty(fileInfo.FullFilePath)) {
																	// -- Remove the original file from disk
																	if (File.Exists(HttpContext.Current.Server.MapPath(fileInfo.FullFilePath))) {
																		File.Delete(HttpContext.Current.Server.MapPath(fileInfo.FullFilePath));
																	}
																}
															}
														}
													}
												}
												// **** End DelFileFromFile ***
												if (fileUpload.PostedFile.FileName != string.Empty) {
													Guid fileGuid = Guid.NewGuid();
													fileInfo.ControlId = oFormControlInfo.ID;
													fileInfo.CreatedByID = userId;
													fileInfo.PortalId = portalId;
													fileInfo.ModuleId = moduleId;
													fileInfo.OrigFileName = strValue;
													// The stored file name is a new GUID followed by the
													// original name, so uploads with the same name do
													// not overwrite each other.
													fileInfo.FileName = fileGuid.ToString() + strValue;
													fileInfo.ContentLegth = fileUpload.PostedFile.ContentLength;
													fileInfo.ContentType = fileUpload.PostedFile.ContentType;
													// Without a global upload path, files go under the
													// portal home directory in `FormMaster/<moduleId>`.
													if (string.IsNullOrEmpty(settings.GlobalUploadPath)) {
														string formMasterUploadPath = DotNetNuke.Entities.Portals.PortalController.GetCurrentPortalSettings().HomeDirectory;
														fileInfo.FilePath = formMasterUploadPath + "FormMaster/" + moduleId.ToString();
													}
													else {
														fileInfo.FilePath = settings.GlobalUploadPath;
													}
													// The file row is linked to the submission only when
													// data is saved; otherwise `FormDataId` stays at its
													// default.
													if (objFormCtl.FormInfo.SaveData) {
														fileInfo.FormDataId = oFormDataInfo.FormDataID;
													}
													if (oFormControlInfo.StoreInDB == true) {
														// -- Save the file in the database
														fileInfo.InDB = true;
														BinaryReader objBinary = new BinaryReader(fileUpload.PostedFile.InputStream);
														// For database storage the whole posted stream,
														// `ContentLength` bytes, is read into memory.
														fileInfo.FileData = objBinary.ReadBytes(fileUpload.PostedFile.ContentLength);
													}
													else {
														// -- Save the file in the filesystem
														fileInfo.InDB = false;
														if (!Directory.Exists(HttpContext.Current.Server.MapPath(fileInfo.FilePath))) {
															Directory.CreateDirectory(HttpContext.Current.Server.MapPath(fileInfo.FilePath));
														}
														string strFileName = HttpContext.Current.Server.MapPath(fileInfo.FullFilePath);
														fileUpload.PostedFile.SaveAs(strFileName);
														// The disk path is recorded so a failed
														// transactional post can delete the file.
														_alSavedFiles.Add(strFileName);
													}
													// A reused file row is updated; a new one is
													// inserted and its id kept for the download URL
													// below.
													if (fileInfo.FileDataId > 0) {
														fileCtl.Update(fileInfo);
													}
													else {
														fileInfo.FileDataId = fileCtl.Add(fileInfo);
													}
													// For attachments, database-stored files are
													// referenced by `FileDataId`. Disk-stored files are
													// saved again under `AttachFilePath` with a fresh
													// GUID, and that path and the original name are
													// recorded.
													if (oFormControlInfo.AttachFile) {
														if (oFormControlInfo.StoreInDB) {
															XElement oAttachElement = new XElement("AttachFile");
															xPage.Add(oAttachElement);
															Utility.AddElement(xPageData, oAttachElement, "FileDataId", fileInfo.FileDataId.ToString());
														}
														else {
															fileGuid = Guid.NewGuid();
															string strAttachFilePath = HttpContext.Current.Server.MapPath(fileInfo.AttachFilePath + fileGuid.ToString() + strValue);
															fileUpload.PostedFile.SaveAs(strAttachFilePath);
															XElement oAttachElement = new XElement("AttachFile");
															xPage.Add(oAttachElement);
															oAttachElement.Add(new XElement("AttachPath", strAttachFilePath));
															oAttachElement.Add(new XElement("FileName", new XCData(fileInfo.OrigFileName)));
														}
													}
												}
											}
										}
										// A saved file row turns the answer into its download URL
										// in CDATA, with a text-mode URL alongside. Otherwise the
										// answer is the file name or the no-upload text.
										if (fileInfo.FileDataId > 0) {
											strValue = fileInfo.GetDownloadUrl(portalId);
											AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue, true);
											xAnswers.Add(new XElement("AnswerText", new XCData(Utility.GetTextModeUrl(strValue))));
										}
										else {
											AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue);
										}
										if (oFormControlInfo.ExcludeLink) {
											xAnswers.Add(new XAttribute("ExcludeLink", "1"));
										}
										break;
									case ControlType.HTMLEditor:
										if (objHTMLEditor != null) {
											strValue = pnlForm.Page.Server.HtmlDecode(Utility.CleanInput(objHTMLEditor.Text, oFormControlInfo.AllowMarkup));
										}
										AddAnswer(oFormControlInfo, xPageData, xAnswers, "Answer", strValue);
										break;								
								}
								// `ARToken` is copied into Answers whenever it differs from the
								// empty string.
								if (oFormControlInfo.ARToken != string.Empty) {
									xAnswers.Add(new XElement("ARToken", oFormControlInfo.ARToken));
								}
							}

							// - Paramemeters handling.
							if (oFormControlInfo.Type != ControlType.FileUpload) {
								string strParamValue = Utility.GetCsvFromNodeList(xAnswers.Descendants());
								switch (oFormControlInfo.SendValueBy) {
									case FormController.SendValueBy.Post:
									case FormController.SendValueBy.PostAndSession:
									case FormController.SendValueBy.PostAndCookie:
										strSetPostParams += SetSendValueBy(oFormControlInfo, xAnswers, strParamValue);
										break;
									default:
										strQParams += SetSendValueBy(oFormControlInfo, xAnswers, strParamValue);
										break;
								}
							}
							// Excluded fields still feed parameters, because this removal comes
							// after that step, but they are left out of the saved XML.
							if (oFormControlInfo.ExcludeField) {
								if (xField != null) {
									xField.Remove();
								}
							}
						}
					}
				}
			}
			// Both parameter strings are stored as CDATA, so the `&` separators need no escaping.
			xResultsXml.Root.Add(new XElement("QParams", new XCData(strQParams)));
			xResultsXml.Root.Add(new XElement("PostParams", new XCData(strSetPostParams)));
			
			// - Save the results xml
			if (objFormCtl.FormInfo.SaveData) {
				// `FormData` is set first because `AddPageToExternalTable` and
				// `UpdateExternalTable` parse it to find the answers.
				oFormDataInfo.FormData = xResultsXml.ToString();
                if (objFormCtl.FormInfo.UseExtTable) {
					if (updateExtTable) {
						UpdateExternalTable(objFormCtl, oFormDataInfo);
					} else {
						// The new external id is stored on the record, and the following `Update`
						// persists it together with the XML. The session key is set only when no
						// earlier post in the session has set it.
						oFormDataInfo.ExtTableRowId = AddToExternalTable(objFormCtl, oFormDataInfo);
                        if (!Utility.SessionItemExists("ExtForeignKey")) {
                            Utility.AddSessionItem("ExtForeignKey", oFormDataInfo.ExtTableRowId);
                        }
					}
				}
				Update(oFormDataInfo);
			}

			return xResultsXml;
		}

        /// <summary>
        /// Creates an answer element under `parent` and returns it so callers can add attributes.
        /// When the control has `EncryptField` set, the value is passed through
        /// `Utility.DecryptString` first. With `cdata` the value is wrapped in CDATA, which the
        /// download URLs use.
        /// </summary>
        public XElement AddAnswer(FormControlInfo controlInfo, XDocument xDoc, XElement parent, string elementName, string value, bool cdata = false) {
            XElement retVal = null;

            if (controlInfo.EncryptField) {
                value = Utility.DecryptString(value);
            }
            if (cdata) {
                retVal = new XElement(elementName, new XCData(value));
            }
            else {
                retVal = new XElement(elementName, value);
            }
            parent.Add(retVal);
            return retVal;
        }

		/// <summary>
		/// Writes the submitter into the `Submitted_By` element of the `FormResults` root, creating
		/// it if missing, but only when the root exists and `portalId` is non-negative. A known
		/// user gives "First Last,Street,City,Region,PostalCode,Country,,UID: name,IP: host".
		/// Otherwise the text is "Unauthenticated User IP: host".
		/// </summary>
		internal void GetSubmittedBy(XDocument objResultsXmlDoc, int portalId, int userId) {
			// - Add the User that submitted the form to the results if applicable
            XElement xSubmittedBy = null;
            XElement objFormResults = null;

            objFormResults = objResultsXmlDoc.Element("FormResults");
            if (objFormResults != null) {
                if (portalId >= 0) {
                    string strPostedBy = "Unauthenticated User ";
                    xSubmittedBy = objFormResults.Element("Submitted_By");
                    if (xSubmittedBy == null) {
                        xSubmittedBy = Utility.AddElement(objResultsXmlDoc, objFormResults, "Submitted_By", "");
                    }
                    if (xSubmittedBy != null) {
                        if (userId > 0) {
                            DotNetNuke.Entities.Users.UserInfo oUserInfo = null;
                            // Use the current instance instead of the global shared instance
                            DotNetNuke.Entities.Users.UserController userController = new DotNetNuke.Entities.Users.UserController();
                            oUserInfo = userController.GetUser(portalId, userId);
                            if (oUserInfo != null) {
                                strPostedBy = String.Format("{0} {1}", oUserInfo.FirstName, oUserInfo.LastName) + ",";
                                strPostedBy = strPostedBy + oUserInfo.Profile.Street + ",";
                                strPostedBy = strPostedBy + oUserInfo.Profile.City + ",";
                                strPostedBy = strPostedBy + oUserInfo.Profile.Region + ",";
                                strPostedBy = strPostedBy + oUserInfo.Profile.PostalCode + ",";
                                strPostedBy = strPostedBy + oUserInfo.Profile.Country + ",";
                                strPostedBy = strPostedBy + ",UID: " + oUserInfo.Username + ",";
                            }
                        }
                        strPostedBy = strPostedBy + "IP: " + HttpContext.Current.Request.ServerVariables["REMOTE_HOST"];
                        xSubmittedBy.Value = strPostedBy;
                    }
                }
            }
        }

        /// <summary>
        /// Reorders a page's control definitions with `SortControls.xslt` under `modulePath` and
        /// returns a new parsed document; the input document is not changed.
        /// </summary>
        public XDocument SortControls(XDocument xDoc, string modulePath) {
            XslCompiledTransform oTransform = null;
            XsltArgumentList oArgsList = null;
            StringWriter oWriter = null;
            NameTable nt = new NameTable();
            XmlNamespaceManager nsmgr = new XmlNamespaceManager(nt);
            nsmgr.AddNamespace("", "");
            XmlParserContext context = new XmlParserContext(null, nsmgr, null, XmlSpace.None);

            // - Perform transformation
            oTransform = new XslCompiledTransform();
            oArgsList = new XsltArgumentList();
            oTransform.Load(HttpContext.Current.Server.MapPath(modulePath + "assets/xslt/SortControls.xslt"));
            oWriter = new StringWriter();
            XmlWriterSettings oSettings = new XmlWriterSettings();
            oSettings.OmitXmlDeclaration = false;
            oSettings.ConformanceLevel = ConformanceLevel.Auto;
            oSettings.CloseOutput = false;
            // Reading with a null `XmlResolver` stops external entity resolution during the
            // transform.
            oTransform.Transform(new XmlTextReader(xDoc.ToString(), XmlNodeType.Document, context) { XmlResolver = null }, oArgsList, XmlWriter.Create(oWriter, oSettings), null);
            xDoc = XDocument.Parse(oWriter.ToString());
            return xDoc;
        }

        /// <summary>
        /// Delivers one field's value by its `SendValueBy` mode and returns any text to append to
        /// the query or post string. Cookie and session modes only store the value and return an
        /// empty string. Url mode returns `&amp;name=value` with the value URL-encoded, for example
        /// "&amp;color=a+b" for "a b". Post modes also encode the name. Multi-value controls use
        /// their `ParamName` pairs when any exist.
        /// </summary>
        private string SetSendValueBy(FormControlInfo oFormControlInfo, XElement ansNodes, string value) {
            string retVal = String.Empty;
            string strParam = String.Empty;
            DateTime expTime = DateTime.MinValue;
            // Without a positive `CookieExpires` the expiry is passed as `DateTime.MinValue`.
            if (oFormControlInfo.CookieExpires > 0) {
                expTime = DateTime.Now.AddDays(oFormControlInfo.CookieExpires);
            }

            switch (oFormControlInfo.SendValueBy) {
                case FormController.SendValueBy.Cookie:
                    Utility.SetCookie(oFormControlInfo.SendValueByName, value, expTime);
                    break;
                case FormController.SendValueBy.Session:
                    HttpContext.Current.Session.Add(oFormControlInfo.SendValueByName, value);
                    break;
                case FormController.SendValueBy.Url:
                    if (oFormControlInfo.Type == ControlType.CheckBoxList | oFormControlInfo.Type == ControlType.ListBox) {
                        strParam = GetMultiValuedParams(oFormControlInfo, ansNodes.Elements());
                        if (!string.IsNullOrEmpty(strParam)) {
                            retVal = strParam;
                        }
                        else {
                            retVal = "&" + oFormControlInfo.SendValueByName + "=" + HttpUtility.UrlEncode(value);
                        }
                    }
                    else {
                        retVal = "&" + oFormControlInfo.SendValueByName + "=" + HttpUtility.UrlEncode(value);
                    }
                    break;
                case FormController.SendValueBy.Post:
                    value = HttpUtility.UrlEncode(value);
                    if (oFormControlInfo.Type == ControlType.CheckBoxList | oFormControlInfo.Type == ControlType.ListBox) {
                        strParam = GetMultiValuedParams(oFormControlInfo, ansNodes.Elements());
                        if (!string.IsNullOrEmpty(strParam)) {
                            retVal = strParam;
                        }
                        else {
                            retVal = "&" + HttpUtility.UrlEncode(oFormControlInfo.SendValueByName) + "=" + value;
                        }
                    }
                    else {
                        retVal = "&" + HttpUtility.UrlEncode(oFormControlInfo.SendValueByName) + "=" + value;
                    }
                    break;
                case FormController.SendValueBy.PostAndSession:
                    // The session gets the raw value; encoding happens only afterwards for the
                    // post string.
                    HttpContext.Current.Session.Add(oFormControlInfo.SendValueByName, value);
                    value = HttpUtility.UrlEncode(value);
                    if (oFormControlInfo.Type == ControlType.CheckBoxList | oFormControlInfo.Type == ControlType.ListBox) {
                        strParam = GetMultiValuedParams(oFormControlInfo, ansNodes.Elements());
                        if (!string.IsNullOrEmpty(strParam)) {
                            retVal = strParam;
                        }
                        else {
                            retVal = "&" + HttpUtility.UrlEncode(oFormControlInfo.SendValueByName) + "=" + value;
                        }
                    }
                    else {
                        retVal = "&" + HttpUtility.UrlEncode(oFormControlInfo.SendValueByName) + "=" + value;
                    }
                    break;
                case FormController.SendValueBy.PostAndCookie:
                    Utility.SetCookie(oFormControlInfo.SendValueByName, value, expTime);
                    value = HttpUtility.UrlEncode(value);
                    if (oFormControlInfo.Type == ControlType.CheckBoxList | oFormControlInfo.Type == ControlType.ListBox) {
                        strParam = GetMultiValuedParams(oFormControlInfo, ansNodes.Elements());
                        if (!string.IsNullOrEmpty(strParam)) {
                            retVal = strParam;
                        }
                        else {
                            retVal = "&" + HttpUtility.UrlEncode(oFormControlInfo.SendValueByName) + "=" + value;
                        }
                    }
                    else {
                        retVal = "&" + HttpUtility.UrlEncode(oFormControlInfo.SendValueByName) + "=" + value;
                    }
                    break;
            }
            return retVal;

        }

        /// <summary>
        /// Builds `&amp;param=value` pairs from answers that have a `ParamName` attribute, for
        /// example "&amp;color=red&amp;size=L". Values are URL-encoded only in Url mode, and
        /// parameter names are never encoded. Answers without the attribute are skipped, and the
        /// result is empty when none have it.
        /// </summary>
        private string GetMultiValuedParams(FormControlInfo oFormControlInfo, IEnumerable<XElement> ansNodes) {
            string strRetVal = String.Empty;
            string strParam = String.Empty;
            XAttribute paramAttribute = null;

            foreach (XElement ansNode in ansNodes) {
                paramAttribute = ansNode.Attribute("ParamName");
                if (paramAttribute != null) {
                    if (oFormControlInfo.SendValueBy == FormController.SendValueBy.Url) {
                        strParam = HttpUtility.UrlEncode(ansNode.Value);
                    }
                    else {
                        strParam = ansNode.Value;
                    }
                    strRetVal += "&" + paramAttribute.Value + "=" + strParam;
                }
            }
            return strRetVal;
        }
		#region Import/Export

		/// <summary>
		/// Serializes the module's form into one XML string: the form with its connection string
		/// encrypted, its settings, field rules, mappings, raw form definition and pages.
		/// `ImportModule` reads the same element names back, including the `FormMappigs` spelling.
		/// The settings' last report date, redirect type and custom-XSLT flag are reset before
		/// serializing.
		/// </summary>
		public string ExportModule(int ModuleID) {
            StringBuilder strXML = new StringBuilder();
            FormController objFormCtl = new FormController(ModuleID);
            FormInfo objFormInfo = objFormCtl.FormInfo;
            FormSettings oFormSettings = Utility.GetFormSettings(ModuleID);
            FormFieldRulesController ffrCtl = new FormFieldRulesController();

            strXML.Append("<Form>");

            // Form
			objFormInfo.ConnectionString = Utility.EncryptString(objFormInfo.ConnectionString);
            string strForm = Utility.XmlSerialize(objFormInfo);
            strXML.Append(strForm);
            
            // FormSetting Export
            oFormSettings.LastReportDate = DateTime.MinValue;
            oFormSettings.RedirectType = "N";
            oFormSettings.UseCustomXslt = false;
            string strSettings = Utility.XmlSerialize(oFormSettings);
            strXML.Append(strSettings);

            // FormFieldRules Export
            strXML.Append("<FieldRules>");
            List<FormFieldRulesInfo> alFormFieldRules = ffrCtl.GetByForm(objFormInfo.FormID);
            if (alFormFieldRules.Count > 0) {
                foreach (FormFieldRulesInfo oRule in alFormFieldRules) {
                    strXML.Append("<Rule>");
                    strXML.Append("<SourceField>" + oRule.SourceField + "</SourceField>");
                    // Only the free-text rule and mapping fields go through
                    // `SecurityElement.Escape`; the others are written as they are.
                    strXML.Append("<SourceFieldName>" + SecurityElement.Escape(oRule.SourceFieldName) + "</SourceFieldName>");
                    strXML.Append("<ContainsValue>" + SecurityElement.Escape(oRule.ContainsValue) + "</ContainsValue>");
                    strXML.Append("<FieldType>" + oRule.FieldType + "</FieldType>");
                    strXML.Append("<FormFields>" + oRule.FormFields + "</FormFields>");
                    strXML.Append("</Rule>");
                }
            }
            strXML.Append("</FieldRules>");

            // FormMapping Export
            strXML.Append("<FormMappigs>");
            FormMappingController mapCtl = new FormMappingController();
            List<FormMappingInfo> alMappings = mapCtl.GetByForm(objFormInfo.FormID);
            if (alMappings.Count > 0) {
                foreach (FormMappingInfo oMapping in alMappings) {
                    strXML.Append("<Mapping>");
                    strXML.Append("<FormField>" + oMapping.FormField + "</FormField>");
                    strXML.Append("<FormFieldLabel>" + SecurityElement.Escape(oMapping.FormFieldLabel) + "</FormFieldLabel>");
                    strXML.Append("<TableField>" + oMapping.TableField + "</TableField>");
                    strXML.Append("<DataType>" + oMapping.DataType + "</DataType>");
                    strXML.Append("<Length>" + oMapping.Length.ToString() + "</Length>");
                    strXML.Append("<Prec>" + oMapping.Prec + "</Prec>");
                    strXML.Append("<Scale>" + oMapping.Scale + "</Scale>");
                    strXML.Append("<Nullable>" + oMapping.Nullable.ToString().ToLower() + "</Nullable>");
                    strXML.Append("<Value>" + SecurityElement.Escape(oMapping.Value) + "</Value>");
                    strXML.Append("<PageNum>" + oMapping.PageNum.ToString() + "</PageNum>"); // Support Multi-Pages
                    strXML.Append("</Mapping>");
                }
            }
            strXML.Append("</FormMappigs>");

            // The definition is inserted as markup, not escaped, so it nests inside the export as
            // XML elements.
            strXML.Append("<FormDefinition>" + objFormInfo.FormDefinition + "</FormDefinition>");
            // FormPages Export
            strXML.Append("<Pages>");
            FormPageController fpCtl = new FormPageController();
            List<FormPageInfo> alFormPages = fpCtl.ListFormPagesByFormID(objFormInfo.FormID);
            foreach (FormPageInfo fpInfo in alFormPages) {
                // Each serialized page is wrapped in a Page element; import finds them through
                // every `FormPage` descendant.
                strXML.Append("<Page>" + Utility.XmlSerialize(fpInfo) + "</Page>");
            }
            strXML.Append("</Pages>");
            strXML.Append("</Form>");
            return strXML.ToString();
		}

        /// <summary>
        /// Restores a module from `ExportModule` output, or from the older flat format when no
        /// `FormInfo` element exists. The form keeps the current portal, module and, if present,
        /// existing `FormID`, and is added or updated. Settings are saved and their cache entry
        /// removed. Field rules, pages and mappings are deleted and re-added from the content, so
        /// the import fully replaces them.
        /// </summary>
        public void ImportModule(int ModuleID, string Content, string Version, int UserId)
        {
            FormController oldFormCtl = new FormController(ModuleID);
            FormInfo tmpForm = null;
            FormFieldRulesController ffrCtl = new FormFieldRulesController();
            HttpContext context = HttpContext.Current;
            if (Globals.GetContent(Content, "//Form/FormInfo") != null)
            {
                tmpForm = Utility.XmlDeserialize<FormInfo>(Globals.GetContent(Content, "//Form/FormInfo").OuterXml); 
                tmpForm.ConnectionString = Utility.DecryptString(tmpForm.ConnectionString);
            }
            else
            {
                tmpForm = GetLegacyFormInfo(ModuleID, UserId, Content);
            }
            // Update Form
			tmpForm.PortalID = PortalSettings.Current.PortalId; // we are on the same portal we were on previously.  this value is not exported.
			tmpForm.ModuleID = ModuleID;	// Current ModuleID
            // An existing form's `FormID` is kept so the rules, pages and mappings below attach to
            // it.
            tmpForm.FormID = oldFormCtl.FormInfo != null ? oldFormCtl.FormInfo.FormID : tmpForm.FormID;	// Existing Module Settings
            tmpForm.LastModifiedByID = UserId;
            if (oldFormCtl.FormInfo == null)
            {
                tmpForm.FormID = oldFormCtl.Add(tmpForm);
            }
            else
            {
                oldFormCtl.Update(tmpForm);
            }
            // Update Settings
            if (Globals.GetContent(Content, "//Form/FormSettings") != null)
            {
                // Use XmlSerializer to import instead of Manually Setting
                DeserializeSettings(Content);
            }
            else
            {
                GetLegacySettings(Content);
            }
            Utility.SaveFormSettings(ModuleID, objFormSettings);
            // Remove Cache
			string cacheKey = "PELNEREL_FormSettings_" + ModuleID.ToString();
			// Removing the cached settings makes the next read load what was just saved.
			context.Cache.Remove(cacheKey);
			// Add FieldRules
            FormFieldRulesInfo oFFR = null;
            XmlDocument objXmlDoc = new XmlDocument();
            // A null resolver keeps `LoadXml` from fetching external resources named in the
            // content.
            objXmlDoc.XmlResolver = null;
            objXmlDoc.LoadXml(Content);

            ffrCtl.DeleteFormFieldRulesByForm(tmpForm.FormID);
            XmlNodeList ffrList = objXmlDoc.SelectNodes("//Form/FieldRules/Rule");
            if (ffrList.Count > 0)
            {
                for (int i = 0; i <= ffrList.Count - 1; i++)
                {
                    oFFR = new FormFieldRulesInfo();
                    oFFR.FormID = tmpForm.FormID;
                    oFFR.SourceField = ffrList[i].SelectSingleNode("SourceField").InnerText;
                    oFFR.SourceFieldName = ffrList[i].SelectSingleNode("SourceFieldName").InnerText;
                    oFFR.ContainsValue = ffrList[i].SelectSingleNode("ContainsValue").InnerText;
                    // `FieldType` must parse as a byte, or the import stops at that rule.
                    oFFR.FieldType = byte.Parse(ffrList[i].SelectSingleNode("FieldType").InnerText);
                    oFFR.FormFields = ffrList[i].SelectSingleNode("FormFields").InnerText;
                    ffrCtl.Add(oFFR);
                }
            }
            // Add FormPages
            FormPageInfo oFP = null;
			FormPageController fpCtl = new FormPageController();
			fpCtl.DeleteFormPageByFormID(tmpForm.FormID);
			XDocument xDoc = XDocument.Parse(Content);
            // Every `FormPage` element anywhere in the content becomes a page of this form.
            var elements = xDoc.Descendants("FormPage").Select(c => c);
            foreach (XElement element in elements) {
                oFP = Utility.XmlDeserialize<FormPageInfo>(element.ToString());
                oFP.FormID = tmpForm.FormID;
				fpCtl.AddFormPage(oFP);
            }
			// Add Form Mappings
			FormMappingController mapCtl = new FormMappingController();
			mapCtl.Delete(tmpForm.FormID);
			FormMappingInfo oMapping = null;
			List<FormMappingInfo> alMappings = null;
			// Page Num is part of Import/Export
			XmlNodeList xmlMappings = objXmlDoc.SelectNodes("//Form/FormMappigs/Mapping");
			if (xmlMappings.Count > 0) {
				alMappings = new List<FormMappingInfo>();
				for (int i = 0; i <= xmlMappings.Count - 1; i++) {
					oMapping = new FormMappingInfo();
					oMapping.FormID = tmpForm.FormID;
					oMapping.FormField = xmlMappings[i].SelectSingleNode("FormField").InnerText;
					oMapping.FormFieldLabel = xmlMappings[i].SelectSingleNode("FormFieldLabel").InnerText;
					oMapping.TableField = xmlMappings[i].SelectSingleNode("TableField").InnerText;
					oMapping.DataType = xmlMappings[i].SelectSingleNode("DataType").InnerText;
					oMapping.Length = Convert.ToInt32(xmlMappings[i].SelectSingleNode("Length").InnerText);
					oMapping.Prec = Convert.ToByte(xmlMappings[i].SelectSingleNode("Prec").InnerText);
					oMapping.Scale = Convert.ToByte(xmlMappings[i].SelectSingleNode("Scale").InnerText);
					oMapping.Nullable = Convert.ToBoolean(xmlMappings[i].SelectSingleNode("Nullable").InnerText);
					oMapping.Value = xmlMappings[i].SelectSingleNode("Value").InnerText;
					// Exports without `PageNum` assign each mapping to page 1.
					if (xmlMappings[i].SelectSingleNode("PageNum") != null) {
						oMapping.PageNum = Convert.ToInt32(xmlMappings[i].SelectSingleNode("PageNum").InnerText);
					}
					else {
						oMapping.PageNum = 1;
					}

					alMappings.Add(oMapping);
				}
				mapCtl.Add(alMappings, -1);
			}
		}

        #region Backwards Compatability

        // Reads the form values from the legacy export format
        private FormInfo GetLegacyFormInfo(int ModuleID, int UserID, string Content)
        {
            FormInfo objFormInfo = null;
            FormController formCtl = new FormController(ModuleID);          
            XmlNode node = null;

            objFormInfo = formCtl.FormInfo;
            if (objFormInfo == null)
            {
                objFormInfo = new FormInfo();
            }

            node = Globals.GetContent(Content, "//Form/BccAddress");
            if (node != null)
            {
                objFormInfo.BccAddress = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/EmailSendAction");
            if (node != null)
            {
                objFormInfo.EmailSendAction = byte.Parse(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/EmailSendTo");
            if (node != null)
            {
                objFormInfo.EmailSendTo = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/EmailSendToControl");
            if (node != null) {
                objFormInfo.EmailSendToControl = node.InnerText;
            }            
            node = Globals.GetContent(Content, "//Form/FormName");
            if (node != null) {
                objFormInfo.FormName = node.InnerText;
            }

            node = Globals.GetContent(Content, "//Form/FromAddress");
            if (node != null) {
                objFormInfo.FromAddress = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/ReplyToAction");
            if (node != null) {
                objFormInfo.ReplyToAction = byte.Parse(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/ReplyTo");
            if (node != null) {
                objFormInfo.ReplyTo = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/ReplyToControl");
            if (node != null) {
                objFormInfo.ReplyToControl = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/LabelPosition");
            if (node != null) {
                objFormInfo.LabelPosition = byte.Parse(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/SaveData");
            if (node != null) {
                objFormInfo.SaveData = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/TableClass");
            if (node != null) {
                objFormInfo.TableClass = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/TableColumns");
            if (node != null) {
                objFormInfo.TableColumns = byte.Parse(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/TableRows");
            if (node != null) {
                objFormInfo.TableRows = byte.Parse(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/FormDefinition");
            if (node != null) {
                // Compatability Replacements
                objFormInfo.FormDefinition = Utility.FixLegacyLabels(node.InnerXml);
            }
            node = Globals.GetContent(Content, "//Form/ShowCCMe");
            if (node != null) {
                objFormInfo.ShowCcMe = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/EmailCcMeControl");
            if (node != null) {
                objFormInfo.EmailCcMeControl = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/UseCaptcha");
            if (node != null) {
                objFormInfo.UseCaptcha = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/CaptchaCharacters");
            if (node != null) {
                objFormInfo.CaptchaCharacters = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/ConnectionString");
            if (node != null) {
                objFormInfo.ConnectionString = Utility.DecryptString(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/FormQuery");
            if (node != null) {
                objFormInfo.FormQuery = node.InnerText;
            }
            int intExportedModuleId = Null.NullInteger;
            node = Globals.GetContent(Content, "//Form/ExportedModuleID");
            if (node != null) {
                intExportedModuleId = int.Parse(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/UseExtTable");
            if (node != null) {
                objFormInfo.UseExtTable = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/ExtTableConnStr");
            if (node != null) {
                objFormInfo.ExtTableConnStr = Utility.DecryptString(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/ExtTableName");
            if (node != null) {
                objFormInfo.ExtTableName = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/ExtIdentityColumn");
            if (node != null) {
                objFormInfo.ExtIdentityColumn = node.InnerText;
            }
            return objFormInfo;
        }

        /// <summary>
        /// Replaces `objFormSettings` entirely with the deserialized settings, so fields missing
        /// from the export take the serializer's defaults.
        /// </summary>
        private void DeserializeSettings(string Content) {
            XmlNode node = null;

            node = Globals.GetContent(Content, "//Form/FormSettings"); ;
            if (node != null) {
                objFormSettings = Utility.XmlDeserialize<FormSettings>(node.OuterXml);
            }
        }

        /// <summary>
        /// Copies each flat settings element that exists onto `objFormSettings`. Alignment names
        /// outside NotSet, Left, Center and Right leave the value unchanged. An unknown template
        /// type becomes Text and an unknown encoding becomes Default. Validation summary enums are
        /// stored as integers and converted with `ToEnum`.
        /// </summary>
        private void GetLegacySettings(string Content) {
            XmlNode node = null;

            node = Globals.GetContent(Content, "//Form/AllowAnonUploads");
            if (node != null) {
                objFormSettings.AllowAnonUploads = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/AuthFileDownloads");
            if (node != null) {
                objFormSettings.AuthFileDownloads = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/HidePostedBy");
            if (node != null) { 
                objFormSettings.HidePostedBy = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/InSurveyMode");
            if (node != null) {
                objFormSettings.InSurveyMode = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/TableAlignment");
            if (node != null)
            {
                switch (node.InnerText)
                {
                    case "NotSet":
                        objFormSettings.TableAlignment = HorizontalAlign.NotSet;
                        break;
                    case "Left":
                        objFormSettings.TableAlignment = HorizontalAlign.Left;
                        break;
                    case "Center":
                        objFormSettings.TableAlignment = HorizontalAlign.Center;
                        break;
                    case "Right":
                        objFormSettings.TableAlignment = HorizontalAlign.Right;
                        break;
                }
            }
            node = Globals.GetContent(Content, "//Form/FormTableAlignment");
            if (node != null) {
                switch (node.InnerText) {
                    case "NotSet":
                        objFormSettings.FormTableAlignment = HorizontalAlign.NotSet;
                        break;
                    case "Left":
                        objFormSettings.FormTableAlignment = HorizontalAlign.Left;
                        break;
                    case "Center":
                        objFormSettings.FormTableAlignment = HorizontalAlign.Center;
                        break;
                    case "Right":
                        objFormSettings.FormTableAlignment = HorizontalAlign.Right;
                        break;
                }
            }
            node = Globals.GetContent(Content, "//Form/SendAutoResponder");
            if (node != null) {
                objFormSettings.SendAutoResponder = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/AutoRespSubject");
            if (node != null) {
                objFormSettings.AutoRespSubject = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/AutoRespToField");
            if (node != null) {
                objFormSettings.AutoRespToField = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/AutoRespFromEmail");
            if (node != null) {
                objFormSettings.AutoRespFromEmail = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/RequiredFieldSymbol");
            if (node != null) {
                objFormSettings.RequiredFieldSymbol = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/UseFieldForSubject");
            if (node != null) {
                objFormSettings.UseFieldForSubject = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/SubjectFieldValue");
            if (node != null) {
                objFormSettings.SubjectFieldValue = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/SubjectFieldValue2");
            if (node != null) {
                objFormSettings.SubjectFieldValue2 = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/SendHtmlEmail");
            if (node != null) {
                objFormSettings.SendHtmlEmail = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/TableClass");
            if (node != null) {
                objFormSettings.TableClass = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/TableWidth");
            if (node != null) {
                objFormSettings.TableWidth = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/TemplateType");
            if (node != null) {
                switch (node.InnerText) {
                    case "Xsl":
                        objFormSettings.TemplateType = TemplateType.XSL;
                        break;
                    case "Text":
                        objFormSettings.TemplateType = TemplateType.Text;
                        break;
                    case "Custom":
                        objFormSettings.TemplateType = TemplateType.Custom;
                        break;
                    default:
                        objFormSettings.TemplateType = TemplateType.Text;
                        break;
                }
            }
            node = Globals.GetContent(Content, "//Form/Encoding");
            if (node != null) {
                string nodeValue = node.InnerText;
                switch (nodeValue) {
                    case "ASCII":
                        objFormSettings.Encoding = EmailEncoding.ASCII;
                        break;
                    case "BigEndianUnicode":
                        objFormSettings.Encoding = EmailEncoding.BigEndianUnicode;
                        break;
                    case "Default":
                        objFormSettings.Encoding = EmailEncoding.Default;
                        break;
                    case "Unicode":
                        objFormSettings.Encoding = EmailEncoding.Unicode;
                        break;
                    case "UTF32":
                        objFormSettings.Encoding = EmailEncoding.UTF32;
                        break;
                    case "UTF7":
                        objFormSettings.Encoding = EmailEncoding.UTF7;
                        break;
                    case "UTF8":
                        objFormSettings.Encoding = EmailEncoding.UTF8;
                        break;
                    default:
                        objFormSettings.Encoding = EmailEncoding.Default;
                        break;
                }
            }
            // The element is read under the spelling `SupressReqFldText` but sets
            // `SuppressReqFldText`.
            node = Globals.GetContent(Content, "//Form/SupressReqFldText");
            if (node != null) {
                objFormSettings.SuppressReqFldText = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/TextTemplate");
            if (node != null) {
                objFormSettings.TextTemplate = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/LastReportDate");
            if (node != null) {
                objFormSettings.LastReportDate = DateTime.Parse(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/RedirectType");
            if (node != null) {
                objFormSettings.RedirectType = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/RedirectUrl");
            if (node != null) {
                objFormSettings.RedirectUrl = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/UseCustomXslt");
            if (node != null) {
                objFormSettings.UseCustomXslt = Convert.ToBoolean(node.InnerText);
            }

            // Add For Validation Settings ***

            node = Globals.GetContent(Content, "//Form/UseValidationSummary");
            if (node != null) {
                objFormSettings.UseValidationSummary = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/ValidationSummaryCssClass");
            if (node != null) {
                objFormSettings.ValidationSummaryCssClass = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/ValidationSummaryHeading");
            if (node != null) {
                objFormSettings.ValidationSummaryHeading = node.InnerText;
            }
            node = Globals.GetContent(Content, "//Form/ValidationSummaryHorzAlign");
            if (node != null) {
                objFormSettings.ValidationSummaryHorzAlign = int.Parse(node.InnerText).ToEnum<HorizontalAlign>();
            }
            node = Globals.GetContent(Content, "//Form/ValidationSummaryInsertAtRow");
            if (node != null) {
                objFormSettings.ValidationSummaryInsertAtRow = Int32.Parse(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/ValidationSummaryMode");
            if (node != null) {
                objFormSettings.ValidationSummaryMode = int.Parse(node.InnerText).ToEnum<ValidationSummaryDisplayMode>();
            }
            node = Globals.GetContent(Content, "//Form/ShowValidationSummary");
            if (node != null) {
                objFormSettings.ShowValidationSummary = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/ShowValidationSummaryMessageBox");
            if (node != null) {
                objFormSettings.ShowValidationSummaryMessageBox = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/SupressFieldValidationMessages");
            if (node != null) {
                objFormSettings.SupressFieldValidationMessages = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/SuppressedFieldCharacter");
            if (node != null) {
                objFormSettings.SuppressedFieldCharacter = node.InnerText;
            }
            // User registration settings
            node = Globals.GetContent(Content, "//Form/RegisterUser");
            if (node != null) {
                objFormSettings.RegisterUser = Convert.ToBoolean(node.InnerText);
            }
            node = Globals.GetContent(Content, "//Form/FirstNameField");
            if (node != null) {
                objFormSettings.FirstNameField = node.InnerText;      // FormControlID
            }
            node = Globals.GetContent(Content, "//Form/LastNameField");
            if (node != null) {
                objFormSettings.LastNameField = node.InnerText;       // FormControlID
            }
            node = Globals.GetContent(Content, "//Form/EmailField");
            if (node != null) {
                objFormSettings.EmailField = node.InnerText;          // FormControlID
            }
            node = Globals.GetContent(Content, "//Form/UserNameField");
            if (node != null) {
                objFormSettings.UserNameField = node.InnerText;       // FormControlID
            }
            node = Globals.GetContent(Content, "//Form/PasswordField");
            if (node != null) {
                objFormSettings.PasswordField = node.InnerText;       // FormControlID
            }
            node = Globals.GetContent(Content, "//Form/UserRoles");
            if (node != null) {
                objFormSettings.UserRoles = node.InnerText;           // List of Roles Names by semi-colon delimited value
            }
			node = Globals.GetContent(Content, "//Form/FormTableWidth");
			if (node != null) {
				objFormSettings.FormTableWidth = node.InnerText;
			}			
			node = Globals.GetContent(Content, "//Form/FormTableWidth");
			if (node != null) {
				objFormSettings.FormTableWidth = node.InnerText;
			}
        }
        #endregion
		#endregion



	} // End Class
} // End NameSpace
