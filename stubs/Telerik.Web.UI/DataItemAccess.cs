// Stand-in for Telerik.Web.UI: reads the grid's data source (the module binds DataTables) as rows and fields.

using System;
using System.Collections.Generic;
using System.Data;

namespace Telerik.Web.UI
{
    internal static class DataItemAccess
    {
        internal static DataView ToView(object dataSource)
        {
            if (dataSource == null) return new DataTable().DefaultView;
            DataTable dt = dataSource as DataTable;
            if (dt != null) return dt.DefaultView;
            throw new InvalidOperationException("The data source of the grid must be a DataTable.");
        }

        internal static object GetValue(object item, string field)
        {
            DataRowView rv = item as DataRowView;
            if (rv == null || string.IsNullOrEmpty(field) || !rv.Row.Table.Columns.Contains(field)) return null;
            return rv[field];
        }

        // The fields of the data, with their types: the table's columns.
        internal static List<KeyValuePair<string, Type>> GetFields(DataView view)
        {
            List<KeyValuePair<string, Type>> fields = new List<KeyValuePair<string, Type>>();
            foreach (DataColumn c in view.Table.Columns) fields.Add(new KeyValuePair<string, Type>(c.ColumnName, c.DataType));
            return fields;
        }

        // The rows ordered by the sort expressions (the table sorted through a view).
        internal static List<object> Sort(DataView view, GridSortExpressionCollection sort)
        {
            List<string> parts = new List<string>();
            foreach (GridSortExpression e in sort)
            {
                if (e.SortOrder == GridSortOrder.None || !view.Table.Columns.Contains(e.FieldName)) continue;
                parts.Add("[" + e.FieldName.Replace("]", "\\]") + "]" + (e.SortOrder == GridSortOrder.Descending ? " DESC" : " ASC"));
            }
            DataView sorted = parts.Count == 0 ? view : new DataView(view.Table, view.RowFilter, string.Join(",", parts.ToArray()), view.RowStateFilter);
            List<object> rows = new List<object>();
            foreach (object o in sorted) rows.Add(o);
            return rows;
        }
    }
}
