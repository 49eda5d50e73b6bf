/*
 * Serves one uploaded file, chosen by the numeric FileDataId query value, as a download. Its bytes
 * come from the database record when the file is stored there, and otherwise from its file on
 * disk. A missing record or a missing file ends in a 404.
 */
using System;
using System.IO;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Localization;
using VelsaLia.FormMaster.Business;
using VelsaLia.FormMaster.Data;

namespace VelsaLia.FormMaster {
    // Sends an uploaded file (Render.aspx?FileDataId=N, the link of FormFileDataInfo.GetDownloadUrl and of the
    // uploaded files screen) from the database or from disk; to signed-in users only when the module's
    // AuthFileDownloads setting is on.
    public class Render : System.Web.UI.Page {

        #region "Members"
        protected Panel pnlNotAuth;
        protected Label lblNotAuthorized;
        #endregion

        #region "Page Events"
        void Page_Load(object sender, EventArgs e) {
            FormFileDataInfo objFile = null;
            int fileDataId;
            // A missing or non-numeric FileDataId leaves objFile null, so the request falls
            // through to the 404 below.
            if (int.TryParse(Request.QueryString["FileDataId"], out fileDataId)) {
                objFile = CBO.FillObject<FormFileDataInfo>(DataProvider.Instance().GetFormFileData(fileDataId));
            }
            if (objFile == null || (!objFile.InDB && !File.Exists(Server.MapPath(objFile.FullFilePath)))) {
                Response.StatusCode = 404;
                return;
            }

            // No cache time is passed, so the module settings are read afresh on each download.
            if (Utility.GetFormSettings(objFile.ModuleId).AuthFileDownloads && !Context.User.Identity.IsAuthenticated) {
                pnlNotAuth.Visible = true;
                lblNotAuthorized.Text = Localization.GetString("AccessDenied", Utility.GetSharedResourceFile());
                return;
            }

            Response.Clear();
            Response.ContentType = string.IsNullOrEmpty(objFile.ContentType) ? "application/octet-stream" : objFile.ContentType;
            // Double quotes are stripped so the name cannot close the quoted filename early; a
            // file named a"b.pdf is sent as ab.pdf.
            Response.AddHeader("Content-Disposition", "attachment;filename=\"" + objFile.OrigFileName.Replace("\"", "") + "\"");
            if (objFile.InDB) {
                Response.BinaryWrite(objFile.FileData);
            }
            else {
                Response.WriteFile(Server.MapPath(objFile.FullFilePath));
            }
            // Ends the response so the page's own markup is not written after the file.
            Response.End();
        }
        #endregion
    }
}
