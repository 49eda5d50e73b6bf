// Stand-in for the CMS host's API: the host's link picker. UrlType "N" is no link, "U" a typed URL, "F" one of the
// portal's files (Url reads "FileID=N"; it may be set as "FileID=N" or as the file's "Folder/FileName").
// Used as a user control (the host serves ~/controls/URLControl.ascx, which inherits this class).
using System;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Services.FileSystem;

namespace DotNetNuke.UI.UserControls
{
    public class UrlControl : UserControl
    {
        private readonly RadioButtonList _type = new RadioButtonList { ID = "optType", RepeatDirection = RepeatDirection.Horizontal, AutoPostBack = true };
        private readonly TextBox _url = new TextBox { ID = "txtUrl" };
        private readonly DropDownList _files = new DropDownList { ID = "cboFiles" };

        /// <summary>Comma-separated file extensions the file list offers (all when empty).</summary>
        public string FileFilter
        {
            get { return (string)ViewState["FileFilter"] ?? ""; }
            set { ViewState["FileFilter"] = value; }
        }

        public string UrlType
        {
            get
            {
                EnsureChildControls();
                return _type.SelectedValue == "" ? "N" : _type.SelectedValue;
            }
            set
            {
                EnsureChildControls();
                // Any type other than U or F gives N here, including the host control's page type
                // T, which this stub does not offer.
                _type.SelectedValue = value == "U" || value == "F" ? value : "N";
            }
        }

        public string Url
        {
            get
            {
                EnsureChildControls();
                switch (UrlType)
                {
                    case "U":
                        return _url.Text;
                    case "F":
                        return _files.Items.Count > 0 ? _files.SelectedValue : (string)ViewState["FileUrl"] ?? "";
                    default:
                        return "";
                }
            }
            set
            {
                EnsureChildControls();
                value = value ?? "";
                if (UrlType == "F")
                    ViewState["FileUrl"] = value;
                else
                    _url.Text = value;
            }
        }

        protected override void OnInit(EventArgs e)
        {
            EnsureChildControls();
            base.OnInit(e);
        }

        protected override void CreateChildControls()
        {
            if (Controls.Contains(_type)) return;
            _type.Items.Add(new ListItem("None", "N"));
            _type.Items.Add(new ListItem("URL", "U"));
            _type.Items.Add(new ListItem("File", "F"));
            _type.SelectedValue = "N";
            Controls.Add(_type);
            Controls.Add(_url);
            Controls.Add(_files);
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            string type = UrlType;
            _url.Visible = type == "U";
            _files.Visible = type == "F";
            if (type == "F")
            {
                string wanted = ViewState["FileUrl"] as string;
                if (wanted == null && _files.Items.Count > 0) wanted = _files.SelectedValue;
                _files.Items.Clear();
                foreach (FileInfo file in FileManager.GetFiles(FileFilter))
                {
                    var item = new ListItem(file.Folder + file.FileName, "FileID=" + file.FileId);
                    item.Selected = wanted != null && (item.Value == wanted || item.Text == wanted);
                    _files.Items.Add(item);
                }
                if (_files.Items.Count > 0 && !_files.Items.Cast<ListItem>().Any(i => i.Selected)) _files.SelectedIndex = 0;
                ViewState["FileUrl"] = null;
            }
        }
    }
}
