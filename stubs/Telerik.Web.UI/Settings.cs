// Stand-in for Telerik.Web.UI: the grid's settings objects (export, sorting tool tips, status bar).

using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;
using Telerik.Web.Apoc.Render.Pdf;

namespace Telerik.Web.UI
{
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class GridExportSettings
    {
        private readonly GridExcelSettings _excel = new GridExcelSettings();
        private readonly GridCsvSettings _csv = new GridCsvSettings();
        private readonly GridPdfSettings _pdf = new GridPdfSettings();
        private string _fileName = "RadGridExport";

        public bool ExportOnlyData { get; set; }
        public bool IgnorePaging { get; set; }
        public bool OpenInNewWindow { get; set; }

        public string FileName
        {
            get { return _fileName; }
            set { _fileName = value; }
        }

        [PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public GridExcelSettings Excel { get { return _excel; } }

        [PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public GridCsvSettings Csv { get { return _csv; } }

        [PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public GridPdfSettings Pdf { get { return _pdf; } }
    }

    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class GridExcelSettings
    {
        private string _fileExtension = "xls";

        public GridExcelExportFormat Format { get; set; }

        public string FileExtension
        {
            get { return _fileExtension; }
            set { _fileExtension = value; }
        }
    }

    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class GridCsvSettings
    {
        private string _fileExtension = "csv";
        private GridCsvDelimiter _columnDelimiter = GridCsvDelimiter.Comma;
        private GridCsvDelimiter _rowDelimiter = GridCsvDelimiter.NewLine;

        public string FileExtension
        {
            get { return _fileExtension; }
            set { _fileExtension = value; }
        }

        public GridCsvDelimiter ColumnDelimiter
        {
            get { return _columnDelimiter; }
            set { _columnDelimiter = value; }
        }

        public GridCsvDelimiter RowDelimiter
        {
            get { return _rowDelimiter; }
            set { _rowDelimiter = value; }
        }
    }

    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class GridPdfSettings
    {
        // Letter portrait (8.5in x 11in at 96 pixels an inch) and half-inch margins unless set.
        private Unit _pageWidth = Unit.Pixel(816);
        private Unit _pageHeight = Unit.Pixel(1056);
        private Unit _pageTopMargin = Unit.Pixel(48);
        private Unit _pageBottomMargin = Unit.Pixel(48);
        private Unit _pageLeftMargin = Unit.Pixel(48);
        private Unit _pageRightMargin = Unit.Pixel(48);

        public Unit PageWidth { get { return _pageWidth; } set { _pageWidth = value; } }
        public Unit PageHeight { get { return _pageHeight; } set { _pageHeight = value; } }
        public Unit PageTopMargin { get { return _pageTopMargin; } set { _pageTopMargin = value; } }
        public Unit PageBottomMargin { get { return _pageBottomMargin; } set { _pageBottomMargin = value; } }
        public Unit PageLeftMargin { get { return _pageLeftMargin; } set { _pageLeftMargin = value; } }
        public Unit PageRightMargin { get { return _pageRightMargin; } set { _pageRightMargin = value; } }

        public string Title { get; set; }
        public string PageTitle { get; set; }
        public string Author { get; set; }
        public string Creator { get; set; }
        public string Producer { get; set; }

        // set by the module (all allowed), not read: the export locks nothing
        public bool AllowAdd { get; set; }
        public bool AllowCopy { get; set; }
        public bool AllowModify { get; set; }
        public bool AllowPrinting { get; set; }

        /// <summary>
        /// Never read by PdfExport, which always builds its fonts with the same Unicode options. In
        /// Telerik this setting chooses how fonts are put into the PDF.
        /// </summary>
        public FontType FontType { get; set; }
    }

    // Kept in the grid's view state so that texts set once (e.g. on the first load) last.
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class GridSortingSettings
    {
        private readonly StateBag _state;

        internal GridSortingSettings(StateBag state)
        {
            _state = state;
        }

        public string SortToolTip
        {
            get { return (string)_state["SortToolTip"] ?? "Click here to sort"; }
            set { _state["SortToolTip"] = value; }
        }

        public string SortedAscToolTip
        {
            get { return (string)_state["SortedAscToolTip"] ?? "Sorted asc"; }
            set { _state["SortedAscToolTip"] = value; }
        }

        public string SortedDescToolTip
        {
            get { return (string)_state["SortedDescToolTip"] ?? "Sorted desc"; }
            set { _state["SortedDescToolTip"] = value; }
        }
    }

    // The status bar is off (as ShowStatusBar defaults to false): its texts are only kept.
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class GridStatusBarSettings
    {
        private readonly StateBag _state;

        internal GridStatusBarSettings(StateBag state)
        {
            _state = state;
        }

        public string LoadingText
        {
            get { return (string)_state["LoadingText"] ?? "Loading..."; }
            set { _state["LoadingText"] = value; }
        }

        public string ReadyText
        {
            get { return (string)_state["ReadyText"] ?? "Ready"; }
            set { _state["ReadyText"] = value; }
        }
    }
}
