// Stand-in for Telerik.Web.UI: grid columns. Bound columns show a data field; the button and edit
// columns put a link in each row that raises the grid's command (CommandName Delete, Edit, ...).

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public abstract class GridColumn
    {
        private bool _visible = true;
        private string _uniqueName;

        public string UniqueName
        {
            get { return string.IsNullOrEmpty(_uniqueName) ? DefaultUniqueName : _uniqueName; }
            set { _uniqueName = value; }
        }

        public string HeaderText { get; set; }

        public bool Visible
        {
            get { return _visible; }
            set { _visible = value; }
        }

        internal virtual string DefaultUniqueName
        {
            get { return GetType().Name; }
        }

        // The expression the header's sort link sends; empty when the column cannot be sorted.
        internal virtual string SortField
        {
            get { return null; }
        }

        internal virtual bool IsDataColumn
        {
            get { return false; }
        }

        // Fills the cell of a row: bound columns set the text, button columns add their link.
        internal abstract void InitializeCell(TableCell cell, object dataItem, bool dataBinding);
    }

    public class GridBoundColumn : GridColumn
    {
        public string DataField { get; set; }

        // The data column's type (numbers go to ExcelML as numbers); string when not known.
        internal Type DataType { get; set; }

        internal override string DefaultUniqueName
        {
            get { return DataField; }
        }

        internal override string SortField
        {
            get { return DataField; }
        }

        internal override bool IsDataColumn
        {
            get { return true; }
        }

        internal override void InitializeCell(TableCell cell, object dataItem, bool dataBinding)
        {
            if (!dataBinding) return;
            string text = FormatValue(DataItemAccess.GetValue(dataItem, DataField));
            cell.Text = text.Length == 0 ? "&nbsp;" : text;
        }

        internal string FormatValue(object value)
        {
            if (value == null || value == DBNull.Value) return string.Empty;
            return Convert.ToString(value, CultureInfo.CurrentCulture);
        }
    }

    public class GridButtonColumn : GridColumn
    {
        public string Text { get; set; }
        public string CommandName { get; set; }

        internal override string DefaultUniqueName
        {
            get { return CommandName; }
        }

        internal override void InitializeCell(TableCell cell, object dataItem, bool dataBinding)
        {
            LinkButton link = new LinkButton();
            link.ID = "btn";
            link.CausesValidation = false;
            cell.Controls.Add(link);
            if (dataBinding)
            {
                link.Text = Text ?? CommandName;
                link.CommandName = CommandName;
            }
        }
    }

    public class GridEditCommandColumn : GridColumn
    {
        internal override string DefaultUniqueName
        {
            get { return "EditCommandColumn"; }
        }

        internal override void InitializeCell(TableCell cell, object dataItem, bool dataBinding)
        {
            LinkButton link = new LinkButton();
            link.ID = "edit";
            link.CausesValidation = false;
            cell.Controls.Add(link);
            if (dataBinding)
            {
                link.Text = "Edit";
                link.CommandName = "Edit";
            }
        }
    }

    public class GridColumnCollection : List<GridColumn>
    {
    }
}
