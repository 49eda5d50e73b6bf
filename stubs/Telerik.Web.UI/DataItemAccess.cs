// Stand-in for Telerik.Web.UI: reads the grid's data source (DataTable, DataView, DataSet, lists)
// as rows and fields.

using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;

namespace Telerik.Web.UI
{
    internal static class DataItemAccess
    {
        internal static IEnumerable ToEnumerable(object dataSource)
        {
            if (dataSource == null) return new object[0];
            DataSet ds = dataSource as DataSet;
            if (ds != null) return ds.Tables.Count > 0 ? (IEnumerable)ds.Tables[0].DefaultView : new object[0];
            DataTable dt = dataSource as DataTable;
            if (dt != null) return dt.DefaultView;
            IListSource ls = dataSource as IListSource;
            if (ls != null) return ls.GetList();
            IEnumerable en = dataSource as IEnumerable;
            if (en != null) return en;
            throw new InvalidOperationException("The data source of the grid must be a DataTable, DataView, DataSet or a list.");
        }

        internal static object GetValue(object item, string field)
        {
            if (item == null || string.IsNullOrEmpty(field)) return null;
            DataRowView rv = item as DataRowView;
            if (rv != null) return rv.Row.Table.Columns.Contains(field) ? rv[field] : null;
            DataRow row = item as DataRow;
            if (row != null) return row.Table.Columns.Contains(field) ? row[field] : null;
            PropertyDescriptor pd = TypeDescriptor.GetProperties(item).Find(field, true);
            return pd == null ? null : pd.GetValue(item);
        }

        // The fields of the data, with their types: the columns of a table, else the first item's properties.
        internal static List<KeyValuePair<string, Type>> GetFields(IEnumerable data)
        {
            List<KeyValuePair<string, Type>> fields = new List<KeyValuePair<string, Type>>();
            DataView view = data as DataView;
            if (view != null)
            {
                foreach (DataColumn c in view.Table.Columns) fields.Add(new KeyValuePair<string, Type>(c.ColumnName, c.DataType));
                return fields;
            }
            foreach (object item in data)
            {
                foreach (PropertyDescriptor pd in TypeDescriptor.GetProperties(item))
                    fields.Add(new KeyValuePair<string, Type>(pd.Name, pd.PropertyType));
                break;
            }
            return fields;
        }

        // The rows ordered by the sort expressions; a table is sorted by its view, a list by the values.
        internal static List<object> Sort(IEnumerable data, GridSortExpressionCollection sort)
        {
            List<object> rows = new List<object>();
            DataView view = data as DataView;
            if (view != null && sort.Count > 0)
            {
                List<string> parts = new List<string>();
                foreach (GridSortExpression e in sort)
                {
                    if (e.SortOrder == GridSortOrder.None || !view.Table.Columns.Contains(e.FieldName)) continue;
                    parts.Add("[" + e.FieldName.Replace("]", "\\]") + "]" + (e.SortOrder == GridSortOrder.Descending ? " DESC" : " ASC"));
                }
                DataView sorted = new DataView(view.Table, view.RowFilter, string.Join(",", parts.ToArray()), view.RowStateFilter);
                foreach (object o in sorted) rows.Add(o);
                return rows;
            }
            foreach (object o in data) rows.Add(o);
            if (sort.Count == 0 || view != null) return rows;
            List<GridSortExpression> keys = new List<GridSortExpression>(sort);
            // A stable sort: List.Sort is not, so ties keep their order by index.
            List<KeyValuePair<int, object>> indexed = new List<KeyValuePair<int, object>>();
            for (int i = 0; i < rows.Count; i++) indexed.Add(new KeyValuePair<int, object>(i, rows[i]));
            indexed.Sort(delegate (KeyValuePair<int, object> a, KeyValuePair<int, object> b)
            {
                foreach (GridSortExpression e in keys)
                {
                    if (e.SortOrder == GridSortOrder.None) continue;
                    int c = Comparer.Default.Compare(Normalize(GetValue(a.Value, e.FieldName)), Normalize(GetValue(b.Value, e.FieldName)));
                    if (c != 0) return e.SortOrder == GridSortOrder.Descending ? -c : c;
                }
                return a.Key.CompareTo(b.Key);
            });
            rows.Clear();
            foreach (KeyValuePair<int, object> p in indexed) rows.Add(p.Value);
            return rows;
        }

        private static object Normalize(object value)
        {
            return value == DBNull.Value ? null : value;
        }
    }
}
