using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using TelveTor.ElementExtentions.StorageClasses;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// Helpers for data tables, views and their row filter expressions.
    /// </summary>
    public static class DataSetUtilities
    {
        /// <summary>
        /// Makes a value safe inside a quoted row filter literal: a single quote is doubled.
        /// </summary>
        public static string SqlEncode(object value)
        {
            if (value == null || value is DBNull)
                return "";
            return value.ToString().Replace("'", "''");
        }

        /// <summary>
        /// "[field]='value'", the value encoded.
        /// </summary>
        public static string GetString4RowFilter(string fieldName, string value)
        {
            return "[" + fieldName + "]='" + SqlEncode(value) + "'";
        }

        /// <summary>
        /// The current rows whose column equals the value.
        /// </summary>
        public static DataView GetDataView(DataTable table, string fieldName, string value)
        {
            return new DataView(table, GetString4RowFilter(fieldName, value), "", DataViewRowState.CurrentRows);
        }

        /// <summary>
        /// The first row whose column equals the value, or null.
        /// </summary>
        public static DataRow GetDataRow(DataTable table, string fieldName, string value)
        {
            DataView view = GetDataView(table, fieldName, value);
            return view.Count > 0 ? view[0].Row : null;
        }

        /// <summary>
        /// Moves the row's values into the target table and deletes the row from its own table; the row
        /// then refers to the new row.
        /// </summary>
        public static void MoveDataRow(ref DataRow row, ref DataTable target)
        {
            DataRow newRow = target.Rows.Add(row.ItemArray);
            row.Table.Rows.Remove(row);
            row = newRow;
        }

        /// <summary>
        /// A null or DBNull value, or one that gives empty text, returns the default text.
        /// </summary>
        public static string GetStringValue(object value, string defaultValue)
        {
            if (value == null || value is DBNull)
                return defaultValue;
            string text = value.ToString();
            return string.IsNullOrEmpty(text) ? defaultValue : text;
        }

        /// <summary>
        /// A missing column or DBNull counts as false.
        /// </summary>
        public static bool GetValueBool(DataRow row, string columnName)
        {
            if (row == null || !row.Table.Columns.Contains(columnName) || row[columnName] is DBNull)
                return false;
            return Convert.ToBoolean(row[columnName]);
        }

        /// <summary>
        /// The sort expression of a view sorted by the columns in their order.
        /// </summary>
        public static string GetSortString(List<string> columnNames)
        {
            return string.Join(", ", columnNames.Select(c => "[" + c + "]"));
        }

        /// <summary>
        /// A relation without constraints, so child rows without a parent row are allowed.
        /// </summary>
        public static void AddRelation(DataSet dataSet, string relationName, string parentTable, string parentColumn,
            string childTable, string childColumn)
        {
            if (dataSet.Relations.Contains(relationName))
                dataSet.Relations.Remove(relationName);
            dataSet.Relations.Add(relationName,
                dataSet.Tables[parentTable].Columns[parentColumn],
                dataSet.Tables[childTable].Columns[childColumn], false);
        }

        /// <summary>
        /// The table of column name and value pairs that a filter by selected cells is built from.
        /// </summary>
        public static DataTable createFilterTable()
        {
            DataTable table = new DataTable("Filter");
            table.Columns.Add("Name", typeof(string));
            table.Columns.Add("Value", typeof(string));
            return table;
        }

        /// <summary>
        /// The field name and value of each tree node tag, in the order given; an empty value (null or
        /// DBNull) stays null.
        /// </summary>
        public static List<KeyValue> GetKeyValueList4RowFilter(List<BidBrowserTreeViewTag> tags)
        {
            return tags.Select(t => GetKeyValue(t.FieldName, t.FieldValue)).ToList();
        }

        public static List<KeyValue> GetKeyValueList4RowFilter(List<Common.Controls.Modify3.Classes.TreeViewTag> tags)
        {
            return tags.Select(t => GetKeyValue(t.FieldName, t.FieldValue)).ToList();
        }

        private static KeyValue GetKeyValue(string fieldName, object fieldValue)
        {
            return new KeyValue(fieldName, fieldValue == null || fieldValue is DBNull ? null : fieldValue.ToString());
        }
    }
}
