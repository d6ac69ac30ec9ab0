using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.Utilities;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
    /// <summary>
    /// What a grid command works on: the elements of the selected rows (one category) and the
    /// parameter of the selected column; and the copy of the host's mark into a parameter.
    /// </summary>
    public static class CopyHostElementMarkCommand
    {
        public static bool CopyHostElementMarkGetDataFromDataGridREFACTORED(out bool chooseParameter, ref Category category, ref string parameterName,
            ref List<Element> elements, ref DataGridView dataGridView, Document document, StorageType storageType = StorageType.None)
        {
            return GetDataFromDataGrid(out chooseParameter, ref category, ref parameterName, ref elements, dataGridView,
                p => storageType == StorageType.None || p.StorageType == storageType);
        }

        public static bool CopyHostElementMarkGetDataFromDataGridREFACTORED(out bool chooseParameter, ref Category category, ref string parameterName,
            ref List<Element> elements, ref DataGridView dataGridView, Document document, bool writableOnly)
        {
            return GetDataFromDataGrid(out chooseParameter, ref category, ref parameterName, ref elements, dataGridView,
                p => !writableOnly || !p.IsReadOnly);
        }

        public static bool CopyHostElementMarkGetDataFromDataGridREFACTORED(out bool chooseParameter, ref Category category, ref string parameterName,
            ref List<Element> elements, ref DataGridView dataGridView, Document document, ParameterType parameterType, bool writableOnly, bool instanceOrType = true)
        {
            return GetDataFromDataGrid(out chooseParameter, ref category, ref parameterName, ref elements, dataGridView,
                p => p.Definition.ParameterType == parameterType && (!writableOnly || !p.IsReadOnly), instanceOrType);
        }

        /// <summary>
        /// False when no row is selected, or the rows' elements are of several categories (or none).
        /// Else category and elements are those of the rows; when exactly one column is selected and
        /// the first element has a parameter of that name that suits, parameterName is its name,
        /// otherwise chooseParameter tells the caller to let the user choose one.
        /// </summary>
        private static bool GetDataFromDataGrid(out bool chooseParameter, ref Category category, ref string parameterName, ref List<Element> elements,
            DataGridView dataGridView, System.Predicate<Parameter> suits, bool instanceOrType = true)
        {
            chooseParameter = true;
            elements = new List<Element>();
            foreach (DataGridViewRow row in DgvUtils.GetSelectedRows(dataGridView))
            {
                object value = dataGridView.Columns.Contains(Controls.GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid)
                    ? row.Cells[Controls.GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value : null;
                Element element = value is ElementInfoCS ? ((ElementInfoCS)value).Element : value as Element;
                if (element != null && !elements.Any(e => e.Id.Equals(element.Id) && e.Document.Equals(element.Document)))
                    elements.Add(element);
            }
            List<int> categories = elements.Select(e => e.Category == null ? 0 : e.Category.Id.IntegerValue).Distinct().ToList();
            if (elements.Count == 0 || categories.Count != 1 || categories[0] == 0)
                return false;
            category = elements[0].Category;
            List<DataGridViewColumn> columns = DgvUtils.GetSelectedColumns(dataGridView);
            if (columns.Count == 1)
            {
                Parameter parameter = instanceOrType
                    ? ParameterUtils.GetParameter_InstanceOrType(elements[0], columns[0].DataPropertyName)
                    : elements[0].GetParameter(columns[0].DataPropertyName);
                if (parameter != null && suits(parameter))
                {
                    parameterName = parameter.Definition.Name;
                    chooseParameter = false;
                }
            }
            return true;
        }

        /// <summary>Writes the mark of each element's host into its text parameter; true when one was written.</summary>
        public static bool CopyHostElementMark(string parameterName, List<Element> elements)
        {
            bool written = false;
            foreach (Element element in elements)
            {
                Element host = ElementInfoCS.GetHostElement(element);
                Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(element, parameterName);
                if (host == null || parameter == null || parameter.StorageType != StorageType.String)
                    continue;
                written |= parameter.Set(ParameterUtils.GetParameterValueString(host, BuiltInParameter.ALL_MODEL_MARK) ?? "");
            }
            return written;
        }
    }
}
