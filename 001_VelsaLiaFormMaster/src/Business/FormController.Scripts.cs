/*
 * Turns form configuration into SQL results and browser script for the form controller.
 * GetQueryData checks a query's prefix, substitutes user, profile, URL, session and cascade
 * tokens, and then returns one of three things: the query rows, an empty table when a cascade
 * value has not been posted, or a one-column Results table holding a message. The script builders
 * (cascade, captcha, wizard and field rules) append text into the shared _pageScripts dictionary
 * under Declarations, Functions, DocReady, PageLoad and PageLoadEnd. GeneratePageScripts then
 * joins those buckets in a fixed order and registers one block per form, so every builder must run
 * before it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.IO;
using System.Xml.XPath;
using System.Linq.Expressions;
using Telerik.Web.UI;
using VelsaLia.FormMaster.Data;
using DotNetNuke;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Users.Membership;
using DotNetNuke.Entities.Profile;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Common;
using DotNetNuke.UI;
using DotNetNuke.UI.WebControls;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.UI.Containers;
using DotNetNuke.UI.Modules;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Services.Mail;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using DotNetNuke.Framework.Providers;
using DotNetNuke.Services.FileSystem;
using FormInfo = VelsaLia.FormMaster.Business.FormInfo;
using DotNetNuke.Services.Social.Notifications;
using DotNetNuke.Entities.Tabs;


namespace VelsaLia.FormMaster.Business
{
	public partial class FormController
	{
		/// <summary>
		/// Runs a token-substituted query against connString. Only text beginning with Select, Exec
		/// or &lt;LDAP (any case) is accepted; anything else throws here, outside the try block, so
		/// the caller sees the exception. Tokens are replaced in this order: user fields, profile
		/// properties, #URL:name#, #SESSION:name#, then #CASCADE:name#, and only then is the query
		/// executed.
		/// </summary>
		public DataTable GetQueryData(string connString, string strQuery)
		{
			DataTable dtResults = null;

			if (!strQuery.StartsWith("Select", StringComparison.OrdinalIgnoreCase) && !strQuery.StartsWith("Exec", StringComparison.OrdinalIgnoreCase) && !strQuery.StartsWith("<LDAP", StringComparison.OrdinalIgnoreCase)) {
				throw new InvalidOperationException(Localization.GetString("InvalidQuery", Utility.GetSharedResourceFile()));
			}

			// LDAP queries are not SQL, so single quotes are doubled only for Select and Exec
			// text; with this false, EscapeQueryValue returns every value unchanged.
			bool escapeQuotes = !strQuery.StartsWith("<LDAP", StringComparison.OrdinalIgnoreCase);

			//if user is logged in, let's do replacements
			//need to do this here if we are going to display 
			//any client msgs or alerts in the success message
			ProfilePropertyDefinitionCollection properties;
			// User and profile tokens are substituted only for authenticated requests; for
			// anonymous requests #UserID# and similar tokens stay in the text as written.
			if (HttpContext.Current.Request.IsAuthenticated) {
				properties = GetProfileProperties();
				// The user name comes from decrypting the forms authentication cookie, and that
				// name is then looked up within the form's portal.
				HttpCookie authCookie = HttpContext.Current.Request.Cookies[FormsAuthentication.FormsCookieName];
				FormsAuthenticationTicket authTicket = FormsAuthentication.Decrypt(authCookie.Value);
				var user = UserController.GetUserByName(_formInfo.PortalID, authTicket.Name);

				//do replacements if we have a valid user
				if (user != null) {
					//Replace the basic user properties
					strQuery = strQuery.Replace("#UserID#", user.UserID.ToString());
					strQuery = strQuery.Replace("#UserName#", EscapeQueryValue(user.Username, escapeQuotes));
					strQuery = strQuery.Replace("#FullName#", EscapeQueryValue(String.Format("{0} {1}", user.FirstName, user.LastName), escapeQuotes));
					strQuery = strQuery.Replace("#DisplayName#", EscapeQueryValue(user.DisplayName, escapeQuotes));

					// Each portal profile property is a token named after it, so #City# is
					// replaced with the user's City value.
					foreach (ProfilePropertyDefinition prop in properties) {
						strQuery = strQuery.Replace("#" + prop.PropertyName + "#", EscapeQueryValue(user.Profile.GetPropertyValue(prop.PropertyName), escapeQuotes));
					}
				}
			}

			try {
				//Check for URL replacements
				//--URL string should be a  query string parameter name enclosed in hashes, i.e:#URL:ItemId#
				var rx = new Regex("#URL:\\w+#");
				string urlParam = null;
				string paramValue = null;

				// The matches come from the query text as it stood before the loop, and
				// string.Replace swaps every copy of a token at once, so a token that appears
				// twice is filled on the first pass and finds nothing left on the second.
				foreach (Match match in rx.Matches(strQuery)) {
					urlParam = match.Value;
					urlParam = urlParam.Replace("#URL:", "");
					urlParam = urlParam.Replace("#", "");

					// A referenced query-string parameter that is absent throws; the catch below
					// turns this into a one-row Results table carrying the MissingUrlParam
					// message.
					if (HttpContext.Current.Request.QueryString[urlParam] != null) {
						// Values are cleaned with Utility.CleanInputAll before their quotes are
						// doubled.
						paramValue = EscapeQueryValue(Utility.CleanInputAll(HttpContext.Current.Request.QueryString[urlParam]), escapeQuotes);
						strQuery = strQuery.Replace(match.Value, paramValue);
					} else {
						throw new Exception(string.Format(Localization.GetString("MissingUrlParam", Utility.GetSharedResourceFile()), urlParam));
					}
				}

				//Check for Session replacements
				//--Session value should be a session parameter name enclosed in hashes, i.e:#Session:Package#
				rx = new Regex("(?i:#SESSION:)\\w+#");

				foreach (Match match in rx.Matches(strQuery)) {
					urlParam = match.Value;
					urlParam = Regex.Replace(urlParam, "#SESSION:", "", RegexOptions.IgnoreCase);
					urlParam = urlParam.Replace("#", "");

					// A missing session value throws, in the same way as a missing URL parameter.
					if (HttpContext.Current.Session[urlParam] != null) {
						paramValue = EscapeQueryValue(Utility.CleanInputAll(HttpContext.Current.Session[urlParam].ToString()), escapeQuotes);
						strQuery = strQuery.Replace(match.Value, paramValue);
					} else {
						throw new Exception(string.Format(Localization.GetString("MissingSessionParam", Utility.GetSharedResourceFile()), urlParam));
					}
				}

				//Check for Cascade replacements
				//--Cascade value should be a valid form control with DataSource of "Data" and CascadeQuery in Attributes
				//--and cascade query enclosed in hashes, i.e:#Cascade:WidgetName#
				rx = new Regex("(?i:#CASCADE:)\\w+#");

				foreach (Match match in rx.Matches(strQuery)) {
					urlParam = match.Value;
					// The special name DO_NOT_EDIT is turned into the posted field category before
					// the prefix is stripped. For example, #Cascade:DO_NOT_EDIT# reads
					// Request.Form["category"], while #Cascade:Country# reads
					// Request.Form["Country"].
					urlParam = Regex.Replace(urlParam, "#CASCADE:DO_NOT_EDIT#", "category", RegexOptions.IgnoreCase);
					urlParam = Regex.Replace(urlParam, "#CASCADE:", "", RegexOptions.IgnoreCase).Replace("#", "");

					// Cascade values come from the posted form, not from the query string.
					if (HttpContext.Current.Request.Form[urlParam] != null) {
						paramValue = EscapeQueryValue(Utility.CleanInputAll(HttpContext.Current.Request.Form[urlParam]), escapeQuotes);
						strQuery = strQuery.Replace(match.Value, paramValue);
					} else {
						// When the parent value has not been posted, as on a first render, an
						// empty table with no columns is returned at once. This skips both the
						// query and the no-rows message below.
						dtResults = new DataTable();
						return dtResults;
					}
				}

				dtResults = DataProvider.Instance().ExecuteSQL(connString, strQuery);
			} catch (Exception ex) {
				dtResults = new DataTable();
				dtResults.Columns.Add("Results");
				DataRow drNew = dtResults.NewRow();
				drNew["Results"] = ex.Message;
				dtResults.Rows.Add(drNew);
			}

			// A query that returns no rows has its columns replaced by a single Results column
			// holding the InvalidQuery text. The catch path never reaches this because it has
			// already added one row.
			if (dtResults.Rows.Count == 0) {
				dtResults.Columns.Clear();
				dtResults.Columns.Add("Results");
				DataRow drNew = dtResults.NewRow();
				drNew["Results"] = Localization.GetString("InvalidQuery", Utility.GetSharedResourceFile());
				dtResults.Rows.Add(drNew);
			}

			return dtResults;
		}

		/// <summary>
		/// Doubles single quotes for SQL string literals, so it's becomes it''s. A null value is
		/// returned as null, and when escapeQuotes is false the value is returned unchanged.
		/// </summary>
		private static string EscapeQueryValue(string value, bool escapeQuotes)
		{
			if (value == null || !escapeQuotes) {
				return value;
			}
			return value.Replace("'", "''");
		}

		/// <summary>
		/// Passes the query straight to the data provider, with no prefix check and no token
		/// substitution, unlike GetQueryData.
		/// </summary>
		public DataSet ExecuteDataSet(string connectionString, string query)
		{
			return DataProvider.Instance().ExecuteDataSet(connectionString, query);
		}

		/// <summary>
		/// Renumbers Pages to a sequence 1..n with no gaps and saves only the pages whose number
		/// changes. Sorting by PageNum first makes index x the page's rank, so x + 1 becomes its
		/// new number.
		/// </summary>
		public void VerifyPageNumbers()
		{
			FormPageController frmPageCtrl = new FormPageController();
			Pages.Sort(delegate (FormPageInfo p1, FormPageInfo p2) { return p1.PageNum.CompareTo(p2.PageNum); });

			for (int x = 0; x <= Pages.Count - 1; x++) {
				if (Pages[x].PageNum != x + 1) {
					// A page still carrying the default localized name for its old number is
					// renamed to the default for its new number; custom names are kept. For
					// example, if page 2 is removed, a page named with the default for 3 takes the
					// default name for 2.
					if (Pages[x].ShortName == string.Format(Localization.GetString("FormPage", Utility.GetSharedResourceFile()), Pages[x].PageNum)) {
						Pages[x].ShortName = string.Format(Localization.GetString("FormPage", Utility.GetSharedResourceFile()), x + 1);
					}

					Pages[x].PageNum = x + 1;
					frmPageCtrl.UpdateFormPage(Pages[x]);
				}
			}
		}

		/// <summary>
		/// Builds client script for _fieldRules from the common rules file and four templates
		/// (header, body1, body2 and footer). Rules are grouped by source field: each source field
		/// gets one fn&lt;SourceField&gt; function holding one body2 block per rule, plus one body1
		/// registration added to PageLoad. If a template file is missing, the method returns at
		/// that point, and anything already queued stays in _pageScripts.
		/// </summary>
		private void GetFieldRuleScripts(Control phForm, HtmlInputHidden disabledVals)
		{
			string[] fieldArray = null;
			WebControl ctl = null;
			string jsArrayTargets = string.Empty;
			string jsArrayLabels = null;
			string jsArrayValidators = null;
            
			string ruleFunction = string.Empty;
			string jsCommon = string.Empty;
			string jsHeader = string.Empty;
			string jsBody1 = string.Empty;
			string jsBody2 = string.Empty;
			string jsFooter = string.Empty;
			string jsCasc = string.Empty;
			string jsNeedCasc = string.Empty;

			string jsObjects = string.Empty;
			string functionName = string.Empty;
			string jsRule = string.Empty;
			string ruleName = string.Empty;

			//Build Common Functions
			if (_fieldRules.Count > 0) {
				string strfile = null;
				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/RulesCommon.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srCommon = File.OpenText(strfile)) {
						jsCommon = srCommon.ReadToEnd();
					}
				} else {
					return;
				}

				// At the application root, ApplicationPath is "/" and the placeholder becomes
				// empty; under a virtual directory such as /site, that path is inserted as it is.
				if (HttpContext.Current.Request.ApplicationPath == "/") {
					jsCommon = jsCommon.Replace("[APPPATH]", string.Empty);
				} else {
					jsCommon = jsCommon.Replace("[APPPATH]", HttpContext.Current.Request.ApplicationPath);
				}
				// The client id of the hidden field listing disabled validators is written into
				// the common template, so the browser script can find that field.
				jsCommon = jsCommon.Replace("[DISABLED__VALIDATORS_ID]", disabledVals.ClientID);

				_pageScripts["Functions"].Add(jsCommon);
				// Queued on PageLoad, which GeneratePageScripts writes out only when AJAX is
				// enabled.
				_pageScripts["PageLoad"].Add(Environment.NewLine + "C5SLLC_RunPageRules();" + Environment.NewLine);
			}

			//Get Field Rule Script templates
			if (_fieldRules.Count > 0) {

				string strfile = null;
				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/RuleHeaderT.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srHeader = File.OpenText(strfile)) {
						jsHeader = srHeader.ReadToEnd();
					}
				} else {
					return;
				}

				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/RuleBody1.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srBody1 = File.OpenText(strfile)) {
						jsBody1 = srBody1.ReadToEnd();
					}
				} else {
					return;
				}

				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/RuleBody2.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srBody2 = File.OpenText(strfile)) {
						jsBody2 = srBody2.ReadToEnd();
					}
				} else {
					return;
				}

				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/RuleFooterT.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srFooter = File.OpenText(strfile)) {
						jsFooter = srFooter.ReadToEnd();
					}
				} else {
					return;
				}
			}

			List<FieldRulesScriptInfo> ruleFields = null;
			List<string> ruleList = new List<string>();

			// ruleList records the source fields already handled. A later rule for the same source
			// field therefore leaves ruleFunction empty and adds nothing, because the first rule
			// for each source field emits its whole group.
			foreach (FieldRulesScriptInfo rule in _fieldRules) {
				ruleFunction = string.Empty;
				if (!ruleList.Contains(rule.SourceField.SourceField)) {
					var ruleToFind = rule.SourceField.SourceField;

					ruleFunction = jsHeader.Replace("[FUNCTIONNAME]", "fn" + rule.SourceField.SourceField);
					// The ControlType member name, not its number, is written into the template.
					jsObjects += jsBody1.Replace("[SOURCECONTROLID]", rule.SourceField.SourceField).Replace("[CONTROLTYPE]", ((ControlType)rule.SourceField.FieldType).ToString());

					// Collects every rule sharing this source field, so that they all share one
					// function.
					ruleFields = (from fld in _fieldRules where fld.SourceField.SourceField == ruleToFind select fld).ToList();

					foreach (FieldRulesScriptInfo ruleField in ruleFields) {
						if (!ruleList.Contains(ruleField.SourceField.SourceField)) {
							ruleList.Add(ruleField.SourceField.SourceField);
						}

						jsArrayTargets = string.Empty;
						// FormFields is a comma-separated list of target keys. Each key is looked
						// up in TargetControls, and its ClientID is quoted into a JavaScript array
						// literal, such as 'a','b'.
						fieldArray = ruleField.SourceField.FormFields.Split(',');
						for (int x = 0; x <= fieldArray.Length - 1; x++) {
							ctl = ruleField.TargetControls[fieldArray[x]];
							jsArrayTargets += "'" + ctl.ClientID + "'";
							if (x < fieldArray.Length - 1) {
								jsArrayTargets += ",";
							}
						}

						jsArrayLabels = string.Empty;
						for (int x = 0; x <= ruleField.TargetLabels.Count - 1; x++) {
							jsArrayLabels += "'" + ruleField.TargetLabels[x].ClientID + "'";
							if (x < ruleField.TargetLabels.Count - 1) {
								jsArrayLabels += ",";
							}
						}

						jsArrayValidators = string.Empty;
						for (int x = 0; x <= ruleField.TargetValidators.Count - 1; x++) {
							jsArrayValidators += "'" + ruleField.TargetValidators[x].ClientID + "'";
							if (x < ruleField.TargetValidators.Count - 1) {
								jsArrayValidators += ",";
							}
						}

						// Rule names join the rule's index within its group to the source field,
						// as in rul0Country and rul1Country, so names differ within each source
						// field.
						ruleName = "rul" + ruleFields.IndexOf(ruleField) + ruleField.SourceField.SourceField;
						jsRule = jsBody2;
						jsRule = jsRule.Replace("[RULENAME]", ruleName);
						jsRule = jsRule.Replace("[CONTAINS]", ruleField.SourceField.ContainsValue);
						jsRule = jsRule.Replace("[CONTROLSARRAY]", jsArrayTargets);
						jsRule = jsRule.Replace("[LABELSARRAY]", jsArrayLabels);
						jsRule = jsRule.Replace("[VALIDATORSARRAY]", jsArrayValidators);

						jsRule = jsRule.Replace("[RULEVARNAME]", ruleName);
						ruleFunction += jsRule + Environment.NewLine;
					}

					ruleFields.Clear();
				}

				if (!string.IsNullOrEmpty(ruleFunction)) {
					// The footer's [RULENAME] receives the name of the last rule in the group.
					ruleFunction += jsFooter.Replace("[RULENAME]", ruleName);
					_pageScripts["Functions"].Add(ruleFunction);
				}
			}

			// All body1 registrations build up in jsObjects and go into PageLoad as one item,
			// which is added even when it is empty.
			_pageScripts["PageLoad"].Add(jsObjects);

		}

		/// <summary>
		/// Uses the caller's dictionary as the shared _pageScripts before assembling the script.
		/// That dictionary must contain the Declarations, Functions, DocReady, PageLoad and
		/// PageLoadEnd keys, because each is read through the indexer.
		/// </summary>
		public void GeneratePageScripts(Control phForm, Dictionary<string, List<string>> pageScripts, bool isEditMode = false, bool ajaxEnabled = false)
		{
			_pageScripts = pageScripts;
			GeneratePageScripts(phForm, isEditMode, ajaxEnabled);
		}

		/// <summary>
		/// Adds the cascade and edit-mode templates, then joins the buckets into a single script.
		/// The order is Declarations, then Functions, then DocReady inside a jQuery ready wrapper,
		/// then PageLoad followed by PageLoadEnd inside pageLoad(). A missing template file returns
		/// before anything is registered.
		/// </summary>
		public void GeneratePageScripts(Control phForm, bool isEditMode = false, bool ajaxEnabled = false)
		{
			string jsCasc = string.Empty;
			StringBuilder jsBlock = new StringBuilder();
			string strfile = null;

			// _hasCascadingDropdowns is set by GetCascadedControlScript, so cascade scripts must
			// already be built when this runs.
			if (_hasCascadingDropdowns) {
				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/CascadeDeclaration.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srCasc = File.OpenText(strfile)) {
						jsCasc = srCasc.ReadToEnd();
					}
				} else {
					return;
				}
				jsCasc = jsCasc.Replace("[WAITMSG]", Localization.GetString("WaitMsg", Utility.GetSharedResourceFile()));
				jsCasc = jsCasc.Replace("[NOTFOUNDMSG]", Localization.GetString("NotFoundMsg", Utility.GetSharedResourceFile()));
				if (HttpContext.Current.Request.ApplicationPath == "/") {
					jsCasc = jsCasc.Replace("[APPPATH]", string.Empty);
				} else {
					jsCasc = jsCasc.Replace("[APPPATH]", HttpContext.Current.Request.ApplicationPath);
				}
				// Cascade declarations are added after any per-control declarations that are
				// already queued.
				_pageScripts["Declarations"].Add(jsCasc);

				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/CascadeFunctions.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srCasc = File.OpenText(strfile)) {
						jsCasc = srCasc.ReadToEnd();
					}
				} else {
					return;
				}
				jsCasc = jsCasc.Replace("[MODULEID]", this.FormInfo.ModuleID.ToString());
				_pageScripts["Functions"].Add(jsCasc);
			}

			//Create Edit Scripts
			if (isEditMode) {
				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/FormEditDeclaration.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srCasc = File.OpenText(strfile)) {
						jsCasc = srCasc.ReadToEnd();
					}
				} else {
					return;
				}

				// Edit-mode labels come from the shared resource file and fill the placeholders in
				// the declaration template.
				jsCasc = jsCasc.Replace("[PIN]", Localization.GetString("Pin", Utility.GetSharedResourceFile()));
				jsCasc = jsCasc.Replace("[UNPIN]", Localization.GetString("UnPin", Utility.GetSharedResourceFile()));
				jsCasc = jsCasc.Replace("[ROWMANAGER]", Localization.GetString("RowMgmtHeader", Utility.GetSharedResourceFile()));
				jsCasc = jsCasc.Replace("[COLMANAGER]", Localization.GetString("ColMgmtHeader", Utility.GetSharedResourceFile()));
				jsCasc = jsCasc.Replace("[MOVECTL]", Localization.GetString("MoveCtlHeader", Utility.GetSharedResourceFile()));
				jsCasc = jsCasc.Replace("[COPYCTL]", Localization.GetString("CopyCtlHeader", Utility.GetSharedResourceFile()));
				_pageScripts["Declarations"].Add(jsCasc);

				// DNN databases below major version 6 use FormEditReady.txt; version 6 and later
				// use FormEditReady6.txt.
				if (DotNetNuke.Common.Globals.DataBaseVersion.Major < 6) {
					strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/FormEditReady.txt");
				} else {
					strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/FormEditReady6.txt");
				}
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srCasc = File.OpenText(strfile)) {
						jsCasc = srCasc.ReadToEnd();
					}
				} else {
					return;
				}
				_pageScripts["DocReady"].Add(jsCasc);

				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/FormEditPageLoad.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srCasc = File.OpenText(strfile)) {
						jsCasc = srCasc.ReadToEnd();
					}
				} else {
					return;
				}
				// The edit page-load template is queued on PageLoad, so it is emitted only when
				// AJAX is enabled.
				_pageScripts["PageLoad"].Add(jsCasc);
			}

			//Always add Declarations first
			foreach (string strItem in _pageScripts["Declarations"]) {
				jsBlock.Append(strItem);
			}

			//Check to see if any functions or page load scripts are needed first
			if (_pageScripts["Functions"].Count() > 0 || _pageScripts["PageLoad"].Count() > 0) {
				strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/CommonFunctions.txt");
				strfile = HttpContext.Current.Server.MapPath(strfile);

				if (File.Exists(strfile)) {
					using (StreamReader srCommon = File.OpenText(strfile)) {
						_pageScripts["Functions"].Add(srCommon.ReadToEnd());
					}
				} else {
					return;
				}

			}

			//Then add function blocks
			foreach (string strItem in _pageScripts["Functions"]) {
				jsBlock.Append(strItem);
			}

			if (_pageScripts["DocReady"].Count() > 0) {
				jsBlock.Append(Environment.NewLine + "jQuery(document).ready(function () {" + Environment.NewLine);
				foreach (string strItem in _pageScripts["DocReady"]) {
					jsBlock.Append(strItem);
				}
				jsBlock.Append("});" + Environment.NewLine);
			}

			// Without AJAX, the PageLoad and PageLoadEnd items are collected but not written into
			// the block.
			if (_pageScripts["PageLoad"].Count() > 0 && ajaxEnabled == true) {
				jsBlock.Append(Environment.NewLine + Environment.NewLine + "function pageLoad() {" + Environment.NewLine);
				foreach (string strItem in _pageScripts["PageLoad"]) {
					jsBlock.Append(strItem);
				}
				foreach (string strItem in _pageScripts["PageLoadEnd"]) {
					jsBlock.Append(strItem);
				}
				jsBlock.Append(Environment.NewLine + "}" + Environment.NewLine);
			}

			// The key includes FormID, so each form registers its block once per page, and a
			// repeated call for the same form is ignored.
			if (!phForm.Page.ClientScript.IsClientScriptBlockRegistered(String.Format("C5SLLC_ScriptBlock_{0}", _formInfo.FormID))) {
				phForm.Page.ClientScript.RegisterClientScriptBlock(phForm.Page.GetType(), String.Format("C5SLLC_ScriptBlock_{0}", _formInfo.FormID), jsBlock.ToString(), true);
			}


		}

		/// <summary>
		/// Writes cascade script for one dropdown. It uses a jQuery variable named by table
		/// position and page, so row 2, column 3 on page 1 gives $cascade_R2C3P1. The variable is
		/// declared in Declarations, bound in PageLoad to the select whose id ends with the control
		/// ID, and tagged with data for self, child, grandChild, parent and prompt.
		/// </summary>
		private void GetCascadedControlScript(int page, FormControlInfo ctl)
		{
			FormControlInfo ctlCasc = null;
			string strScript = null;
			bool hasGrandChild = false;

			//First load (only 1 on page) build JS init reloads
			//which works for child/parent even with dynamic 
			//entries, but need grandchild/dynchild loads
			if (string.IsNullOrEmpty(ctl.ParentControlID)) {
				strScript = string.Format("loadItemsRecursive('{0}');{1}", ctl.ID, Environment.NewLine);
				_pageScripts["PageLoadEnd"].Add(strScript);
			}

			//Declaration script
			strScript = string.Format("var $cascade_R{0}C{1}P{2};{3}", ctl.TableRow, ctl.TableCol, page, Environment.NewLine);
			_pageScripts["Declarations"].Add(strScript);

			//PageLoad Script - base JQuery Setup
			strScript = string.Format("$cascade_R{0}C{1}P{2} = jQuery(\"select[id$='{3}']\");{4}", ctl.TableRow, ctl.TableCol, page, ctl.ID, Environment.NewLine);
			_pageScripts["PageLoad"].Add(strScript);

			strScript = string.Format("$cascade_R{0}C{1}P{2}.data(\"self\", \"{3}\");{4}", ctl.TableRow, ctl.TableCol, page, ctl.ID, Environment.NewLine);
			_pageScripts["PageLoad"].Add(strScript);

			if (ctl.IsParentList) {
				// The child record is looked up so that a grandchild can be recorded when the
				// child is itself a parent. If the child record is missing, neither child nor
				// grandchild data is written.
				ctlCasc = GetFormControlInfo(ctl.ChildControlID);
				if (ctlCasc != null) {
					//Get Child (for parent) and GrandChild (child for parent) data
					strScript = string.Format("$cascade_R{0}C{1}P{2}.data(\"child\", \"{3}\");{4}", ctl.TableRow, ctl.TableCol, page, ctl.ChildControlID, Environment.NewLine);
					_pageScripts["PageLoad"].Add(strScript);

					if (ctlCasc.IsParentList) {
						strScript = string.Format("$cascade_R{0}C{1}P{2}.data(\"grandChild\", \"{3}\");{4}", ctl.TableRow, ctl.TableCol, page, ctlCasc.ChildControlID, Environment.NewLine);
						_pageScripts["PageLoad"].Add(strScript);
						hasGrandChild = true;
					}
				}
			}


			//Store parent control id if valid
			if (ctl.IsChildList) {
				strScript = string.Format("$cascade_R{0}C{1}P{2}.data(\"parent\", \"{3}\");{4}", ctl.TableRow, ctl.TableCol, page, ctl.ParentControlID, Environment.NewLine);
				_pageScripts["PageLoad"].Add(strScript);
			}


			//Store prompt string if valid
			if (!string.IsNullOrEmpty(ctl.PromptText)) {
				strScript = string.Format("$cascade_R{0}C{1}P{2}.data(\"prompt\", \"{3}\");{4}", ctl.TableRow, ctl.TableCol, page, ctl.PromptText, Environment.NewLine);
				_pageScripts["PageLoad"].Add(strScript);
			}

			//PageLoad Script 
			if (ctl.IsParentList) {
				//Event handler function creation
				strScript = string.Format("$cascade_R{0}C{1}P{2}.change(function () {3}", ctl.TableRow, ctl.TableCol, page, "{" + Environment.NewLine);
				strScript += string.Format("\tloadItems($cascade_R{0}C{1}P{2}.data(\"child\"), $cascade_R{0}C{1}P{2}.val());{3}", ctl.TableRow, ctl.TableCol, page, Environment.NewLine);

				if (hasGrandChild) {
					strScript += string.Format("\tsetPrompt($cascade_R{0}C{1}P{2}.data(\"grandChild\"));{3}", ctl.TableRow, ctl.TableCol, page, Environment.NewLine);
				}

				strScript += "});" + Environment.NewLine;

				_pageScripts["PageLoad"].Add(strScript);
			}

			// This flag tells GeneratePageScripts to add the cascade declaration and function
			// templates.
			_hasCascadingDropdowns = true;

		}

		/// <summary>
		/// Queues the captcha template on PageLoad; if the file is missing, nothing is added.
		/// </summary>
		private void GetCaptchaControlScript(Control phForm)
		{
			string strfile = null;
			strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/CaptchaScript.txt");
			strfile = HttpContext.Current.Server.MapPath(strfile);

			if (File.Exists(strfile)) {
				using (StreamReader srCasc = File.OpenText(strfile)) {
					_pageScripts["PageLoad"].Add(srCasc.ReadToEnd());
				}
			} else {
				return;
			}

		}
		/// <summary>
		/// Registers the Google reCAPTCHA API loader and a callback that renders every
		/// div.g-recaptcha. Both keys are scoped by page type, so the first form on a page to
		/// register sets the site key used by the callback.
		/// </summary>
		private void GetReCaptchaControlScript(Control phForm)
		{
			if (!phForm.Page.ClientScript.IsClientScriptBlockRegistered(phForm.Page.GetType(), "C5SLLC_ReCaptchaApi")) {
				// This is already a complete script tag, so it is registered with addScriptTags
				// false; the API calls c5sllcCaptchaCallBack on load and uses explicit rendering.
				string strRegister = "<script id=\"c5sllc_recaptcha\" src=\"https://www.google.com/recaptcha/api.js?onload=c5sllcCaptchaCallBack&render=explicit\" async defer></script>";
				phForm.Page.ClientScript.RegisterClientScriptBlock(phForm.Page.GetType(), "C5SLLC_ReCaptchaApi", strRegister, false);
			}

			if (!phForm.Page.ClientScript.IsClientScriptBlockRegistered(phForm.Page.GetType(), "C5SLLC_ReCaptchaCallBack")) {
				string strRegister = " \r\nfunction c5sllcCaptchaCallBack() { \r\n\tcaptchaRendered = true;\r\n\t$('div.g-recaptcha').each(function () {\r\n\t\tgrecaptcha.render(this, {\r\n\t\t\t'sitekey': '[SITEKEY]'\r\n\t\t});\r\n\t});\r\n}\r\n";
				// The site key from _formSettings is inserted, and the callback is registered with
				// addScriptTags true.
				strRegister = strRegister.Replace("[SITEKEY]", _formSettings.SiteKey);

				phForm.Page.ClientScript.RegisterClientScriptBlock(phForm.Page.GetType(), "C5SLLC_ReCaptchaCallBack", strRegister, true);
			}

		}

		/// <summary>
		/// Fills the wizard template with selectors for this form, step and button text, and image
		/// paths, then registers it once per FormID. The function name
		/// C5SLLC_FormWizard_&lt;FormID&gt; must match the one that SetWizardCallScripts calls.
		/// </summary>
		private void GetWizardScripts(Control phForm)
		{

			string wizScript;
			string wizName = String.Format("C5SLLC_FormWizard_{0}", _formInfo.FormID);

			string strfile = null;
			strfile = System.IO.Path.Combine(Utility.GetRuntimePath(), "assets/js/WizardFunctions.txt");
			strfile = HttpContext.Current.Server.MapPath(strfile);

			if (File.Exists(strfile)) {
				using (StreamReader sr = File.OpenText(strfile)) {
					wizScript = sr.ReadToEnd();

					wizScript = wizScript.Replace("[WIZARDSCRIPTFUNCTION]", wizName);
					wizScript = wizScript.Replace("[FORMIDSELECTOR]", String.Format(".C5SLLC_wizard_{0}", _formInfo.FormID));
					wizScript = wizScript.Replace("[CMDSUBMITSELECTOR]", String.Format(".DRAMETEC_cmdSubmit_{0}", _formInfo.FormID));
					wizScript = wizScript.Replace("[STARTSTEPSELECTOR]", String.Format(".DRAMETEC_wzrdstart_{0}", _formInfo.FormID));

					wizScript = wizScript.Replace("[STEPNAME]", _formSettings.WizardStepText);
					wizScript = wizScript.Replace("[STEPCLASS]", _formSettings.WizardStepClass);
					wizScript = wizScript.Replace("[TABLEWIDTH]", _formSettings.TableWidth);
					wizScript = wizScript.Replace("[BTNTYPE]", _formSettings.WizardButtonType.ToString());
					wizScript = wizScript.Replace("[STARTTEXT]", _formSettings.WizardStartText);
					wizScript = wizScript.Replace("[NEXTTEXT]", _formSettings.WizardNextText);
					wizScript = wizScript.Replace("[PREVTEXT]", _formSettings.WizardPrevText);
					wizScript = wizScript.Replace("[VALGROUP]", _formInfo.ValidationGroup);

					PortalSettings ps = new PortalSettings(_formInfo.PortalID);
					Int32 fileId;
					// Image settings are file ids. Text that cannot be parsed gives 0, and when no
					// file is found, that image placeholder is left in the script unchanged.
					Int32.TryParse(_formSettings.WizardStartNextImage, out fileId);
					var wizImg = FileManager.Instance.GetFile(fileId) as DotNetNuke.Services.FileSystem.FileInfo;
					if (wizImg != null) {
						// Image paths are the portal home directory followed by the file's folder
						// and name.
						wizScript = wizScript.Replace("[STARTIMG]", ps.HomeDirectory + wizImg.Folder + wizImg.FileName);
					}
					Int32.TryParse(_formSettings.WizardNextImage, out fileId);
					wizImg = FileManager.Instance.GetFile(fileId) as DotNetNuke.Services.FileSystem.FileInfo;
					if (wizImg != null) {
						wizScript = wizScript.Replace("[NEXTIMG]", ps.HomeDirectory + wizImg.Folder + wizImg.FileName);
					}
					Int32.TryParse(_formSettings.WizardPrevImage, out fileId);
					wizImg = FileManager.Instance.GetFile(fileId) as DotNetNuke.Services.FileSystem.FileInfo;
					if (wizImg != null) {
						wizScript = wizScript.Replace("[PREVIMG]", ps.HomeDirectory + wizImg.Folder + wizImg.FileName);
					}

					// The step alignment becomes a CSS class: hidden steps use C5SLLC_hidden, and
					// NotSet or Justify give an empty class.
					if (_formSettings.WizardShowSteps) {
						switch (_formSettings.WizardStepsAlign) {
							case HorizontalAlign.Left:
								wizScript = wizScript.Replace("[STEPSCLASS]", "C5SLLC_left");
								break;
							case HorizontalAlign.Center:
								wizScript = wizScript.Replace("[STEPSCLASS]", "C5SLLC_center");
								break;
							case HorizontalAlign.Right:
								wizScript = wizScript.Replace("[STEPSCLASS]", "C5SLLC_right");
								break;
							default:
								wizScript = wizScript.Replace("[STEPSCLASS]", "");
								break;
						}
					} else {
						wizScript = wizScript.Replace("[STEPSCLASS]", "C5SLLC_hidden");
					}


					if (!phForm.Page.ClientScript.IsClientScriptBlockRegistered(String.Format("C5SLLC_WizardBlock_{0}", _formInfo.FormID))) {
						phForm.Page.ClientScript.RegisterClientScriptBlock(phForm.Page.GetType(),
							String.Format("C5SLLC_WizardBlock_{0}", _formInfo.FormID), wizScript, true);
					}
				}
			}

		}

		/// <summary>
		/// Emits a script that calls this form's wizard function on every Sys.Application load, so
		/// it runs again after partial postbacks. It does nothing when dynScripts is null.
		/// </summary>
		public void SetWizardCallScripts(Control dynScripts)
		{
			string wizName = String.Format("C5SLLC_FormWizard_{0}", _formInfo.FormID);
			StringBuilder wzrJs = new StringBuilder();
			wzrJs.Append("<script type=\"text/javascript\">" + Environment.NewLine);
			wzrJs.Append("\tSys.Application.add_load(function() {" + Environment.NewLine);
			wzrJs.Append(string.Format("\t{0}();{1}", wizName, Environment.NewLine));
			wzrJs.Append("});" + Environment.NewLine);
			wzrJs.Append("</script>" + Environment.NewLine);
			LiteralControl wzrCtl = new LiteralControl();
			wzrCtl.Text = wzrJs.ToString();

			if (dynScripts != null) dynScripts.Controls.Add(wzrCtl);

		}
	}
}
