/*
 * Lists the files stored for the current module in a pageable, sortable grid, with a file-name
 * search, per-row download links and delete buttons. Sort field, sort direction and the search
 * filter live in ViewState. Page_Load restores them into fields before any grid or button event
 * runs. The search, clear, sort, page and delete handlers each end by calling BindGrid, which
 * reloads the module's file table, filters and sorts it through a DataView and rebinds the grid.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{

	public class FormMasterFiles : PortalModuleBase
	{

        #region Controls

        protected LinkButton cmdClear;
        protected LinkButton cmdSearch;
        protected TextBox txtFileName;
        protected DataGrid dgFiles;
        protected Label lblDeleteMsg;
        protected UserControl lblFileName;
        protected UserControl Label1;
        private object designerPlaceholderDeclaration;

        #endregion

        #region Privates

        private PortalModuleBase _loaderCtl = null;
        /// <summary>
        /// These are the defaults until a column is sorted. The direction keeps its leading space
        /// because BindGrid appends it straight to the field name, giving "OrigFileName Asc".
        /// </summary>
        private string strSortField = "OrigFileName";
        private string strSortDir = " Asc";
        /// <summary>
        /// This is a DataView RowFilter expression; empty means no filtering.
        /// </summary>
        private string strFindBy = "";
        private FormFileDataController objFormFileCtl = null;
        private string strOperationSuccess;

        #endregion

        #region Events

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // It is created on every request because the delete handler and BindGrid both use
                // it, and fields don't survive postbacks.
                objFormFileCtl = new FormFileDataController();
                // Sort and filter are restored first, since postback events such as sorting or
                // paging run after Page_Load and rebind with these values.
                if (this.ViewState["SortField"] != null)
                {
                    strSortField = (string)this.ViewState["SortField"];
                    strSortDir = (string)this.ViewState["SortDirection"];
                }
                if (this.ViewState["FindBy"] != null)
                    strFindBy = (string)this.ViewState["FindBy"];

                // On postbacks the grid keeps its rows from ViewState, and the handlers rebind
                // when they change something.
                if (!Page.IsPostBack)
                    BindGrid();
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected void dgFiles_ItemCommand(object source, DataGridCommandEventArgs e)
        {
            String strCommandName = null;
            try
            {
                // The cast assumes every grid command comes from a link button; any other source
                // ends in the general catch.
                strCommandName = ((LinkButton)e.CommandSource).CommandName;

                switch (strCommandName)
                {
                    case "Delete":
                        // The row's label carries the file's id. The grid is rebound afterwards so
                        // the deleted row disappears.
                        Label lblFileDataId = (Label)e.Item.FindControl("lblFileDataId");
                        if (lblFileDataId != null)
                            objFormFileCtl.DeleteFile(int.Parse(lblFileDataId.Text));

                        BindGrid();
                        break;

                }

            }
            catch (IOException ex)
            {
                // File and database failures from the delete are shown as a red message on the
                // module instead of going through module load error handling.
                Skin.AddModuleMessage(this, ex.Message, ModuleMessage.ModuleMessageType.RedError);
            }
            catch (SqlException ex)
            {
                Skin.AddModuleMessage(this, ex.Message, ModuleMessage.ModuleMessageType.RedError);
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }

        }

        protected void dgFiles_PageIndexChanged(object source, DataGridPageChangedEventArgs e)
        {
            // The new page keeps the current sort and filter, because BindGrid reads the restored
            // fields.
            dgFiles.CurrentPageIndex = e.NewPageIndex;
            BindGrid();
        }

        protected void dgFiles_SortCommand(object source, DataGridSortCommandEventArgs e)
        {
            // Clicking the column that is already sorted flips the direction, and any other column
            // starts ascending. For example, with OrigFileName Asc, clicking OrigFileName gives
            // OrigFileName Desc.
            if ((strSortField == e.SortExpression))
            {
                if ((strSortDir == " Asc"))
                {
                    strSortDir = " Desc";
                }
                else if ((strSortDir == " Desc"))
                {
                    strSortDir = " Asc";
                }
            }
            else
            {
                strSortDir = " Asc";
            }
            strSortField = e.SortExpression;
            // These are saved so the next postback's Page_Load restores this sort.
            this.ViewState.Add("SortField", strSortField);
            this.ViewState.Add("SortDirection", strSortDir);

            BindGrid();
        }

        protected void dgFiles_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            Label lblFormDataId = null;
            lblFormDataId = (Label)e.Item.FindControl("lblFormDataId");

            if (lblFormDataId != null)
            {
                LinkButton cmdDelete = null;
                // The first control in the fifth cell is taken as the delete button, so the column
                // order in the markup must keep it there.
                cmdDelete = (LinkButton)e.Item.Cells[4].Controls[0];
                // Only rows whose form-data id is "0" or empty keep a delete button, and it asks
                // for confirmation. Rows with any other id have the button hidden.
                if (lblFormDataId.Text == "0" || lblFormDataId.Text == string.Empty)
                {
                    cmdDelete.CausesValidation = false;
                    // Returning the confirm result from onclick cancels the postback when the user
                    // declines.
                    cmdDelete.Attributes.Add("onclick", "javascript:return confirm('" + Localization.GetString("DeleteDataMessage", this.LocalResourceFile) + "');");
                }
                else
                {
                    cmdDelete.Visible = false;
                }
            }

            Label lblDownloadLink = (Label)e.Item.FindControl("lblDownloadLink");

            if (lblDownloadLink != null)
            {
                DataRowView drv = e.Item.DataItem as DataRowView;

                // Column 0 of the bound row is read as the file id and column 8 as the original
                // file name, so the table from GetFilesByModuleID must keep that column order.
                lblDownloadLink.Text = GetDownloadLink(int.Parse(drv.Row[0].ToString()), drv.Row[8].ToString());
            }
        }

        protected void cmdSearch_Click(System.Object sender, System.EventArgs e)
        {
            strFindBy = "";
            // The typed text is matched anywhere in the name. For example, "rep" gives
            // OrigFileName Like '%rep%'.
            if ((txtFileName.Text != string.Empty))
            {
                strFindBy = "OrigFileName Like '%" + EscapeFilterValue(txtFileName.Text) + "%' ";
            }

            // The filter is stored so that later paging and sorting keep it.
            this.ViewState.Add("FindBy", strFindBy);
            BindGrid();
        }

        protected void cmdClear_Click(System.Object sender, System.EventArgs e)
        {
            strFindBy = "";
            txtFileName.Text = "";
            // Removing the key leaves strFindBy empty in later Page_Loads.
            this.ViewState.Remove("FindBy");
            BindGrid();
        }

        #endregion

        #region Methods

        /// <summary>
        /// All files of the module are loaded on each call, and the DataView filters and sorts them
        /// in memory before binding.
        /// </summary>
        private void BindGrid()
        {
            DataTable oDt = null;
            oDt = objFormFileCtl.GetFilesByModuleID(this.ModuleId);
            DataView oDataView;
            oDataView = oDt.DefaultView;
            oDataView.RowFilter = strFindBy;
            oDataView.Sort = strSortField + strSortDir;
            dgFiles.DataSource = oDataView;
            // Mono's DataGrid shows an empty page where .NET's throws "Invalid CurrentPageIndex" (handled below)
            if (dgFiles.CurrentPageIndex * dgFiles.PageSize >= oDataView.Count)
                dgFiles.CurrentPageIndex = 0;
            // By here the index has already gone back to 0 when the filter leaves too few rows.
            // For example, page index 2 of size 10 with 15 matches gives 20 >= 15. The catch
            // covers a bind that still rejects the page index.
            try
            {
                dgFiles.DataBind();
            }
            catch (Exception exc)
            {
                // Only the page-index error is retried once from the first page; any other error
                // goes on to the caller's handler.
                if (exc.Message.IndexOf("Invalid CurrentPageIndex") > -1)
                {
                    if ((dgFiles.CurrentPageIndex > 0))
                    {
                        dgFiles.CurrentPageIndex = 0;
                        dgFiles.DataBind();
                    }
                }
                else
                {
                    throw exc;
                }
            }
        }

        /// <summary>
        /// This escapes text for a LIKE literal in a DataView filter. Brackets and wildcards are
        /// wrapped in brackets so they match literally, and single quotes are doubled so the text
        /// stays inside the quoted literal. For example, 50%'s becomes 50[%]''s.
        /// </summary>
        private static string EscapeFilterValue(string value)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char c in value)
            {
                if (c == '[' || c == ']' || c == '*' || c == '%')
                    sb.Append('[').Append(c).Append(']');
                else if (c == '\'')
                    sb.Append("''");
                else
                    sb.Append(c);
            }
            return sb.ToString();
        }

        /// <summary>
        /// The link points to Render.aspx in this control's folder and passes the id in the query
        /// string. The file name is HTML-encoded so names containing markup show as text.
        /// </summary>
        public string GetDownloadLink(int fileDataId, string origFileName)
        {
            string link = null;
            link = "<a href=\"" + this.ControlPath + "Render.aspx";
            link += "?FileDataId=" + fileDataId.ToString() + "\">" + HttpUtility.HtmlEncode(origFileName) + "</a>";
            return link;
        }

        #endregion

        #region Properties

        /// <summary>
        /// This falls back to the control itself when nothing has been assigned.
        /// </summary>
        public PortalModuleBase LoaderCtl
        {
            get
            {
                if (_loaderCtl == null)
                    _loaderCtl = this;

                return _loaderCtl;
            }
            set
            {
                _loaderCtl = value;
            }
        }

        #endregion

    }

}
