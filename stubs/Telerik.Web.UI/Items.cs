// Stand-in for Telerik.Web.UI: the grid's rows. Cells[0] and Cells[1] are the (hidden) expand and
// row-indicator cells, as in the real grid, so the columns start at Cells[2].

using System;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public class GridItem : TableRow, INamingContainer
    {
        private readonly GridTableView _owner;
        private readonly GridItemType _itemType;
        private readonly int _itemIndex;

        public GridItem(GridTableView ownerTableView, int itemIndex, GridItemType itemType)
        {
            _owner = ownerTableView;
            _itemIndex = itemIndex;
            _itemType = itemType;
        }

        public GridTableView OwnerTableView
        {
            get { return _owner; }
        }

        public GridItemType ItemType
        {
            get { return _itemType; }
        }

        public int ItemIndex
        {
            get { return _itemIndex; }
        }

        public string ItemIndexHierarchical
        {
            get { return _itemIndex.ToString(System.Globalization.CultureInfo.InvariantCulture); }
        }

        public virtual object DataItem { get; set; }

        // A command from a link or button inside the row goes up to the grid with this row attached.
        protected override bool OnBubbleEvent(object source, EventArgs args)
        {
            CommandEventArgs ce = args as CommandEventArgs;
            if (ce != null && !(ce is GridCommandEventArgs))
            {
                RaiseBubbleEvent(this, new GridCommandEventArgs(this, source, ce));
                return true;
            }
            return false;
        }
    }

    public class GridEditableItem : GridItem
    {
        public GridEditableItem(GridTableView ownerTableView, int itemIndex, GridItemType itemType)
            : base(ownerTableView, itemIndex, itemType)
        {
        }
    }

    public class GridDataItem : GridEditableItem
    {
        public GridDataItem(GridTableView ownerTableView, int itemIndex, GridItemType itemType)
            : base(ownerTableView, itemIndex, itemType)
        {
        }
    }

    public class GridHeaderItem : GridItem
    {
        public GridHeaderItem(GridTableView ownerTableView)
            : base(ownerTableView, -1, GridItemType.Header)
        {
        }
    }

    public class GridPagerItem : GridItem
    {
        public GridPagerItem(GridTableView ownerTableView)
            : base(ownerTableView, -1, GridItemType.Pager)
        {
        }
    }
}
