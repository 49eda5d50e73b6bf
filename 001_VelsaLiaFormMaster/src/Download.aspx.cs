/*
 * Streams a module's submitted form data to the browser as an Excel-style HTML table, a
 * tab-separated text file or a CSV file, chosen by the type query value. Page_Load reads the
 * module, tab and portal ids and the date range from the request, and decides whether the
 * signed-in user may download. Render then either writes the export in place of the page markup or
 * shows the access-denied panel. The two text converters write straight to the Response, row by
 * row, from the first table of the returned DataSet.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using VelsaLia.FormMaster.Business;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Security.Roles;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Modules;
using System.Globalization;
using DotNetNuke.Services.Localization;

namespace VelsaLia.FormMaster {
    public class Download : System.Web.UI.Page {
              

        #region "Members"
        protected DataGrid dgExcel;
        protected HyperLink hlClose;
        protected Panel pnlNotAuth;
        protected Label lblNotAuthorized;
        protected HtmlForm Form1;
        private object designerPlaceholderDeclaration;

        /// <summary>
        /// Set from the type query value and stays "csv" when that value is missing or empty; a
        /// value that matches no case in Render produces an empty response.
        /// </summary>
        private string downloadType = "csv";
        /// <summary>
        /// Each id stays -1 when its request value is not numeric.
        /// </summary>
        private int _portalID = -1;
        private int _moduleID = -1;
        private int _tabId = -1;

        //default to no access
        private bool _bIsAdmin = false;
        /// <summary>
        /// Set only in Page_Load; Render reads it to choose between the export and the
        /// access-denied panel.
        /// </summary>
        private bool bAuthorized = false;

        /// <summary>
        /// dtStart keeps MinValue and dtEnd keeps default(DateTime), which is also MinValue, until
        /// Page_Load parses them; both are passed through to the data lookup in Render.
        /// </summary>
        private DateTime dtStart = DateTime.MinValue, dtEnd;
        #endregion
        #region "Page Events"
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent() {
        }

        protected void Page_Init(object sender, EventArgs e) {
            // CODEGEN: This method call is required by the Web Form Designer
            // Do not modify it using the code editor.
            InitializeComponent();
        }

        void Page_Load(object sender, EventArgs e) {

            //get the module
            if (Microsoft.VisualBasic.Information.IsNumeric(Request.Params["mid"])) {
                _moduleID = Convert.ToInt32(Request.Params["mid"]);
            }
            if (Microsoft.VisualBasic.Information.IsNumeric(Request.Params["tabid"])) {
                _tabId = Convert.ToInt32(Request.Params["tabid"]);
            }
            if (Microsoft.VisualBasic.Information.IsNumeric(Request.Params["portid"])) {
                _portalID = Convert.ToInt32(Request.Params["portid"]);
            }

            if (!string.IsNullOrEmpty(Request.QueryString["type"])) {
                downloadType = Request.QueryString["type"];
            }


            pnlNotAuth.Visible = false;

            DotNetNuke.Entities.Users.UserInfo Cuser = null;

            // Anonymous requests skip everything below, so bAuthorized stays false and the dates
            // are never read.
            if (Context.User.Identity.IsAuthenticated) {
                
                DotNetNuke.Entities.Modules.ModuleController mc = new ModuleController();
                DotNetNuke.Entities.Modules.ModuleInfo cmoduleInfo = mc.GetModule(_moduleID, _tabId);
                Cuser = DotNetNuke.Entities.Users.UserController.GetUserByName(_portalID, Context.User.Identity.Name);

                // Access is refused when the user or the module can't be found, or when the module
                // belongs to a different portal than the one given by portid.
                if (Cuser == null || cmoduleInfo == null || cmoduleInfo.PortalID != _portalID) {
                    bAuthorized = false;
                }
                else if (Cuser.IsSuperUser || Cuser.IsInRole("Administrators")) {
                    bAuthorized = true;
                }
                else {

                    // Now check to see if they have edit rights to this module    
                    int i = 0;
                    DotNetNuke.Security.Permissions.ModulePermissionCollection mpc;
                    List<string> userRoles = new List<string>();
                    mpc = DotNetNuke.Security.Permissions.ModulePermissionController.GetModulePermissions(_moduleID, _tabId);

                    // Only allowed EDIT permissions count: one granted to this user's id
                    // authorizes at once, while every other one adds its role name for the role
                    // check below.
                    foreach (DotNetNuke.Security.Permissions.ModulePermissionInfo p in mpc) {
                        if (p.AllowAccess) {
                            if (p.PermissionKey == "EDIT") {
                                if (p.UserID == Cuser.UserID) {
                                    bAuthorized = true;
                                    break;
                                }
                                userRoles.Add(p.RoleName);
                            }
                        }
                    }

                    if (!bAuthorized) {
                        DotNetNuke.Security.Roles.RoleController rc = new DotNetNuke.Security.Roles.RoleController();
                        // The user's role names in this portal are compared by name with the
                        // collected EDIT roles, and the first match authorizes; for example, EDIT
                        // granted to a role Editors and a user holding Editors gives access.
                        string[] roles = rc.GetRolesByUser(Cuser.UserID, _portalID);
                        if (roles != null) {
                            i = 0;
                            while (i <= roles.Length - 1) {
                                if (userRoles.Contains(roles[i])) {
                                    bAuthorized = true;
                                    break;
                                }
                                i = i + 1;
                            }
                        }
                    }
                }

                System.Globalization.CultureInfo ci = Utility.GetUserCulture();

                if (dtStart == DateTime.MinValue) {

                    try {

                        // A missing sdate is null rather than empty, so it reaches DateTime.Parse
                        // and throws; because both parses share one try, that also skips edate and
                        // both dates keep their defaults. Text is read in the user's culture, so
                        // the same string can name different days under different cultures.
                        if (Request.QueryString["sdate"] != string.Empty) {
                            dtStart = DateTime.Parse(Request.QueryString["sdate"], ci);
                        }

                        if (Request.QueryString["edate"] != string.Empty) {
                            // Adding one day and taking away one second moves the end from
                            // midnight to 23:59:59 of the given day, so rows from anywhere in that
                            // day fall inside the range.
                            dtEnd = DateTime.Parse(Request.QueryString["edate"], ci).AddDays(1).AddSeconds(-1);
                        }

                    }
                    catch { }

                }

            }

           

        }

        /// <summary>
        /// On the authorized path base.Render is not called, so none of the page's own markup is
        /// written and the response carries only the export.
        /// </summary>
        protected override void Render(HtmlTextWriter writer) {
            VelsaLia.FormMaster.Business.FormDataController objFormDataCtl = new VelsaLia.FormMaster.Business.FormDataController();
            if (bAuthorized) {

                try {

                    Encoding encoding;
                    encoding = Encoding.UTF8;
                    string ofileName = null;

                    DataSet objDS = objFormDataCtl.List(_moduleID, dtStart, dtEnd, 1, int.MaxValue, this.TemplateSourceDirectory +"/", false);
                    VelsaLia.FormMaster.Business.FormController objFormCtl = new VelsaLia.FormMaster.Business.FormController(_moduleID);

                    // Spaces in the form name become hyphens for the download name, e.g. Contact
                    // Us becomes Contact-Us.csv.
                    ofileName = objFormCtl.FormInfo.FormName.Replace(" ", "-");
                    DataTable dt = objDS.Tables[0];

                    switch (downloadType) {

                        // The xl and xl7 cases both render the bound DataGrid's HTML table under
                        // an Excel content type with an inline disposition; xl7 differs only in
                        // leaving Response.ContentEncoding unset.
                        case "xl7":
                            //Export to Excel
                            dgExcel.Visible = true;
                            dgExcel.DataSource = dt;
                            dgExcel.DataBind();
                            ofileName += ".xls";
                            Response.ContentType = "application/ms-excel";
                            Response.Charset = encoding.BodyName;
                            Response.AddHeader("Content-Disposition", "inline;filename=" + ofileName);
                            dgExcel.RenderControl(writer);
                            break;

                        case "xl":

                            //Export to Excel
                            dgExcel.Visible = true;
                            dgExcel.DataSource = dt;
                            dgExcel.DataBind();
                            ofileName += ".xls";

                            Response.ContentType = "application/ms-excel";
                            Response.ContentEncoding = System.Text.Encoding.UTF8;
                            Response.Charset = encoding.BodyName;

                            Response.AddHeader("Content-Disposition", "inline;filename=" + ofileName);
                            dgExcel.RenderControl(writer);
                            break;

                        // Text formats hide the grid and write rows directly, and the attachment
                        // disposition makes the browser save the file rather than show it.
                        case "tab":

                            dgExcel.Visible = false;
                            ofileName += ".txt";
                            Response.ContentType = "text/plain";
                            Response.ContentEncoding = System.Text.Encoding.UTF8;
                            Response.Charset = encoding.BodyName;

                            Response.AddHeader("Content-Disposition", "attachment;filename=" + ofileName);
                            ConvertDtToTDF(dt);
                            break;

                        case "csv":
                            dgExcel.Visible = false;
                            ofileName += ".csv";
                            Response.ContentType = "text/plain";
                            Response.ContentEncoding = System.Text.Encoding.UTF8;
                            Response.Charset = encoding.BodyName;

                            Response.AddHeader("Content-Disposition", "attachment;filename=" + ofileName);
                            ConvertDtToCSV(dt);
                            break;

                        default:
                            break;
                    }
                }
                catch (Exception ex) {
                    // Any failure while building the export writes the exception message as a
                    // short HTML note instead of the file.
                    Response.Write("<p>" + ex.Message + "</p>" + "<p>" + "Please Use your Browser Back button to Return" + "</p>");
                }

            }
            else {
                // Unauthorized requests fall back to the normal page render, with only the
                // localized access-denied panel visible.
                dgExcel.Visible = false;
                pnlNotAuth.Visible = true;
                lblNotAuthorized.Text = DotNetNuke.Services.Localization.Localization.GetString("AccessDenied", objFormDataCtl.SharedResourceFile);
                base.Render(writer);
            }


        }
        #endregion
        #region "Private Methods"

        /// <summary>
        /// Writes a header of column names joined by tabs, then each row's values joined by tabs
        /// with line breaks removed so each record stays on one line. Rows are separated by CRLF
        /// and no CRLF follows the last row, so an empty table yields only the header and one CRLF.
        /// Example: values "a", newline, "b" and 5 become the line ab, tab, 5.
        /// </summary>
        private void ConvertDtToTDF(DataTable dt) {
            DataRow dr = null;
            object[] objArrItems = null;
            int Count = 0;
            int Idx = 0;
            string strTemp = null;
            // write header
            for (Idx = 0; Idx <= dt.Columns.Count - 1; Idx++) {
                Response.Write(dt.Columns[Idx].ToString());
                if (Idx < dt.Columns.Count - 1) {
                    Response.Write("\t");
                }
            }

            Response.Write("\r\n");

            for (int i = 0; i <= dt.Rows.Count - 1; i++) {
                dr = dt.Rows[i];
                objArrItems = dr.ItemArray;
                for (Count = 0; Count <= objArrItems.Length - 1; Count++) {
                    // DBNull values become empty strings through ToString.
                    strTemp = objArrItems[Count].ToString();
                    strTemp = strTemp.Replace("\n", "");
                    strTemp = strTemp.Replace("\r", "");
                    Response.Write(strTemp);
                    if (Count < objArrItems.Length - 1) {
                        Response.Write("\t");
                    }
                }
                if (i < dt.Rows.Count - 1) {
                    Response.Write("\r\n");
                }

            }

        }
        /// <summary>
        /// Same layout as ConvertDtToTDF, but comma separated, with every header and value wrapped
        /// in double quotes.
        /// </summary>
        private void ConvertDtToCSV(DataTable dt) {
            DataRow dr = null;
            object[] objArrItems = null;
            int Count = 0;
            int Idx = 0;
            string strTemp = null;

            // write header
            for (Idx = 0; Idx <= dt.Columns.Count - 1; Idx++) {
                Response.Write("\"" + dt.Columns[Idx].ToString() + "\"");
                if (Idx < dt.Columns.Count - 1) {
                    Response.Write(",");
                }
            }
            Response.Write("\r\n");


            for (int i = 0; i <= dt.Rows.Count - 1; i++) {
                dr = dt.Rows[i];
                objArrItems = dr.ItemArray;
                for (Count = 0; Count <= objArrItems.Length - 1; Count++) {
                    strTemp = objArrItems[Count].ToString();
                    strTemp = strTemp.Replace("\n", "");
                    strTemp = strTemp.Replace("\r", "");
                    // Inner quotes are doubled so the field stays one CSV value: say "hi" is
                    // written as "say ""hi""".
                    strTemp = strTemp.Replace("\"", "\"\"");
                    Response.Write("\"" + strTemp + "\"");
                    if (Count < objArrItems.Length - 1) {
                        Response.Write(",");
                    }
                }
                if (i < dt.Rows.Count - 1) {
                    Response.Write("\r\n");
                }

            }
        }
        #endregion

    }
}
