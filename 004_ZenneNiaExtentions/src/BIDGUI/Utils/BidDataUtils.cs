using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.BIDGUI.Utils
{
    /// <summary>
    /// Reads the BID data grid: the elements of its rows (held in the hidden column
    /// GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid as an ElementInfoCS or an Element) and
    /// the parameters of its columns.
    /// </summary>
    public static class BidDataUtils
    {
        /// <summary>The element a table row stands for, or null.</summary>
        public static Element GetElement(DataRow row)
        {
            if (row == null || row.RowState == DataRowState.Deleted || row.RowState == DataRowState.Detached
                || !row.Table.Columns.Contains(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid))
                return null;
            return ToElement(row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid]);
        }

        /// <summary>The element a grid row stands for, or null.</summary>
        public static Element GetElement(DataGridViewRow row)
        {
            if (row == null || row.Index < 0 || !row.DataGridView.Columns.Contains(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid))
                return null;
            return ToElement(row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value);
        }

        private static Element ToElement(object value)
        {
            ElementInfoCS info = value as ElementInfoCS;
            Element element = info != null ? info.Element : value as Element;
            return IsValid(element) ? element : null;
        }

        /// <summary>Whether the element is still in its document (not deleted).</summary>
        public static bool IsValid(Element element)
        {
            return element != null && element.Document.GetElement(element.Id) != null;
        }

        public static ElementInfoCS GetElementInfoFromDataGridRow(this DataRow row)
        {
            if (row == null || !row.Table.Columns.Contains(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid))
                return null;
            return row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
        }

        /// <summary>
        /// The element info in the grid row's cell of columnName (by default the hidden element column);
        /// with validOnly, null when its element is no longer in its document.
        /// </summary>
        public static ElementInfoCS GetElementInfoFromDataGridRow(this DataGridViewRow row, string columnName = null, bool validOnly = true)
        {
            columnName = columnName ?? GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid;
            if (row == null || row.Index < 0 || !row.DataGridView.Columns.Contains(columnName))
                return null;
            ElementInfoCS info = row.Cells[columnName].Value as ElementInfoCS;
            return info == null || !validOnly || info.Element == null || IsValid(info.Element) ? info : null;
        }

        /// <summary>The rows of the selected cells, each once, top to bottom.</summary>
        public static List<DataGridViewRow> GetSelectedRows(DataGridView dataGridView)
        {
            return dataGridView.SelectedCells.Cast<DataGridViewCell>().Select(c => c.OwningRow)
                .Concat(dataGridView.SelectedRows.Cast<DataGridViewRow>())
                .Where(r => r.Index >= 0).Distinct().OrderBy(r => r.Index).ToList();
        }

        /// <summary>The elements of the selected rows, each once.</summary>
        public static List<Element> GetSelectedElements(DataGridView dataGridView)
        {
            return Distinct(GetSelectedRows(dataGridView).Select(GetElement));
        }

        /// <summary>The elements of every row the grid shows.</summary>
        public static List<Element> GetGridViewRowsElements(DataGridView dataGridView)
        {
            return Distinct(dataGridView.Rows.Cast<DataGridViewRow>().Where(r => r.Visible).Select(GetElement));
        }

        public static List<Element> GetDataTableRowsElements(DataTable table)
        {
            return Distinct(table.Rows.Cast<DataRow>().Select(GetElement));
        }

        public static List<Element> GetSelectedElementsOfCategory(DataGridView dataGridView, int categoryId)
        {
            return GetSelectedElements(dataGridView).Where(e => e.Category != null && e.Category.Id.IntegerValue == categoryId).ToList();
        }

        public static List<Element> GetSelectedCurtainWallsElements(DataGridView dataGridView)
        {
            return GetSelectedElements(dataGridView).Where(e => e is Wall && ((Wall)e).WallType != null && ((Wall)e).WallType.Kind == WallKind.Curtain).ToList();
        }

        private static List<Element> Distinct(IEnumerable<Element> elements)
        {
            List<Element> result = new List<Element>();
            foreach (Element element in elements)
            {
                if (element != null && !result.Any(e => e.Id == element.Id && e.Document.Equals(element.Document)))
                    result.Add(element);
            }
            return result;
        }

        /// <summary>The element's parameter of that name, instance first, then type; null when it has none.</summary>
        public static Parameter GetParameterByName(Element element, string name)
        {
            return element == null || string.IsNullOrEmpty(name) ? null : ParameterUtils.GetParameter_InstanceOrType(element, name);
        }

        /// <summary>The row's element with the parameters it has of the grid's visible column names.</summary>
        public static ElementAndParameterInfoList GetElementAndReadParameters(DataGridViewRow row)
        {
            Element element = GetElement(row);
            if (element == null)
                return null;
            ElementAndParameterInfoList result = new ElementAndParameterInfoList { Element = element };
            foreach (DataGridViewColumn column in row.DataGridView.Columns)
            {
                if (!column.Visible)
                    continue;
                Parameter parameter = GetParameterByName(element, column.Name);
                if (parameter != null)
                    result.ParameterInfoList.Add(new ParameterInfo(parameter, parameter.Element.Id == element.Id));
            }
            return result;
        }

        public static List<ElementAndParameterInfoList> GetSelectedElementsAndReadParameters(DataGridView dataGridView)
        {
            return GetSelectedRows(dataGridView).Select(GetElementAndReadParameters).Where(r => r != null).ToList();
        }

        /// <summary>The ids ("Id") and the elements ("ElementObject") of the selected rows.</summary>
        public static DataTable GetSelectionIds(DataGridView dataGridView)
        {
            DataTable table = new DataTable("Selection");
            table.Columns.Add("Id", typeof(int));
            table.Columns.Add("ElementObject", typeof(object));
            foreach (Element element in GetSelectedElements(dataGridView))
                table.Rows.Add(element.Id.IntegerValue, element);
            return table.Rows.Count > 0 ? table : null;
        }

        /// <summary>The document's materials by name ("Name") with their ids ("CategoryId"), for the material pick list.</summary>
        public static DataTable PrepareDataTAbleForChangeMaterial(Document document)
        {
            DataTable table = new DataTable("Materials");
            table.Columns.Add("Name", typeof(string));
            table.Columns.Add("CategoryId", typeof(ElementId));
            foreach (Element material in new FilteredElementCollector(document).OfClass(typeof(Material)).ToElements().OrderBy(m => m.Name))
                table.Rows.Add(material.Name, material.Id);
            return table.Rows.Count > 0 ? table : null;
        }

        /// <summary>The parameters by column name (GlobalConstantsBid.ColumnName_Parameter_Name) with the parameter (ColumnName_Parameter).</summary>
        public static DataTable PrepareDataTable(List<KeyValuePair<string, Parameter>> parameters)
        {
            DataTable table = new DataTable("Parameters");
            table.Columns.Add(GlobalConstantsBid.ColumnName_Parameter_Name, typeof(string));
            table.Columns.Add(GlobalConstantsBid.ColumnName_Parameter, typeof(object));
            foreach (KeyValuePair<string, Parameter> pair in parameters)
                table.Rows.Add(pair.Key, pair.Value);
            return table.Rows.Count > 0 ? table : null;
        }

        /// <summary>Removes the rows of the elements with those ids from the table the grid shows.</summary>
        public static void RemoveDataRowsFromGrid(DataGridView dataGridView, List<int> elementIds)
        {
            DataTable table = dataGridView.DataSource as DataTable ?? (dataGridView.DataSource is DataView ? ((DataView)dataGridView.DataSource).Table : null);
            if (table == null || elementIds == null || !table.Columns.Contains("Id"))
                return;
            foreach (DataRow row in table.Rows.Cast<DataRow>().Where(r => r.RowState != DataRowState.Deleted && r["Id"] is int && elementIds.Contains((int)r["Id"])).ToList())
                table.Rows.Remove(row);
        }
    }
}
