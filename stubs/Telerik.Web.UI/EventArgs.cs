// Stand-in for Telerik.Web.UI: the grid's event arguments and handlers.

using System;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public delegate void GridItemEventHandler(object sender, GridItemEventArgs e);
    public delegate void GridCommandEventHandler(object sender, GridCommandEventArgs e);
    public delegate void GridSortCommandEventHandler(object sender, GridSortCommandEventArgs e);
    public delegate void GridPageChangedEventHandler(object sender, GridPageChangedEventArgs e);
    public delegate void GridNeedDataSourceEventHandler(object sender, GridNeedDataSourceEventArgs e);
    public delegate void OnGridExportingEventHandler(object sender, GridExportingArgs e);
    public delegate void GridPdfExportingEventHandler(object sender, GridPdfExportingArgs e);

    public class GridItemEventArgs : EventArgs
    {
        private readonly GridItem _item;

        public GridItemEventArgs(GridItem item)
        {
            _item = item;
        }

        public GridItem Item
        {
            get { return _item; }
        }
    }

    public class GridCommandEventArgs : CommandEventArgs
    {
        private readonly GridItem _item;
        private readonly object _commandSource;

        public GridCommandEventArgs(GridItem item, object commandSource, CommandEventArgs originalArgs)
            : base(originalArgs)
        {
            _item = item;
            _commandSource = commandSource;
        }

        public GridItem Item
        {
            get { return _item; }
        }

        public object CommandSource
        {
            get { return _commandSource; }
        }

        public bool Canceled { get; set; }
    }

    /// <summary>
    /// This stub carries only the sort expression and the new order, while Telerik's sort arguments
    /// also give the column's previous order (OldSortOrder).
    /// </summary>
    public class GridSortCommandEventArgs : GridCommandEventArgs
    {
        private readonly string _sortExpression;
        private readonly GridSortOrder _newSortOrder;

        public GridSortCommandEventArgs(GridItem item, object commandSource, CommandEventArgs originalArgs,
            string sortExpression, GridSortOrder newSortOrder)
            : base(item, commandSource, originalArgs)
        {
            _sortExpression = sortExpression;
            _newSortOrder = newSortOrder;
        }

        public string SortExpression
        {
            get { return _sortExpression; }
        }

        public GridSortOrder NewSortOrder
        {
            get { return _newSortOrder; }
        }
    }

    public class GridPageChangedEventArgs : GridCommandEventArgs
    {
        private readonly int _newPageIndex;

        public GridPageChangedEventArgs(GridItem item, object commandSource, CommandEventArgs originalArgs, int newPageIndex)
            : base(item, commandSource, originalArgs)
        {
            _newPageIndex = newPageIndex;
        }

        public int NewPageIndex
        {
            get { return _newPageIndex; }
        }
    }

    public class GridNeedDataSourceEventArgs : EventArgs
    {
        private readonly GridRebindReason _rebindReason;

        public GridNeedDataSourceEventArgs(GridRebindReason rebindReason)
        {
            _rebindReason = rebindReason;
        }

        public GridRebindReason RebindReason
        {
            get { return _rebindReason; }
        }
    }

    // Raised before a text export (Excel, ExcelML, Word, CSV) is written: the handler may change the output.
    public class GridExportingArgs : EventArgs
    {
        private readonly ExportType _exportType;

        public GridExportingArgs(ExportType exportType, string exportOutput)
        {
            _exportType = exportType;
            ExportOutput = exportOutput;
        }

        public ExportType ExportType
        {
            get { return _exportType; }
        }

        public string ExportOutput { get; set; }
    }

    // Raised before the PDF is drawn.
    public class GridPdfExportingArgs : EventArgs
    {
    }
}
