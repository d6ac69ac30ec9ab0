using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;
using TelveTor.Utilities;
using ZenneNia.Extentions.Common.Controls.SortMark;

namespace ZenneNia.Extentions.BIDGUI.Utils
{
    /// <summary>
    /// The parameter a BID data grid command works on: the one of the first selected column, read
    /// from the selected rows' elements.
    /// </summary>
    public static class ParameterSelectionUtils
    {
        /// <summary>
        /// The first selected column's name, the selected rows' elements, the category of the first of
        /// them and its parameter of that name (instance first, then type; null when it has none).
        /// False when no cell or no element is selected.
        /// </summary>
        public static bool GetParameterNameFrom(DataGridView dataGridView, Document document, out string parameterName, out Parameter parameter,
            out List<Element> elements, out Category category)
        {
            parameterName = null;
            parameter = null;
            category = null;
            elements = BidDataUtils.GetSelectedElements(dataGridView);
            List<DataGridViewColumn> columns = DgvUtils.GetSelectedColumns(dataGridView);
            if (columns == null || columns.Count == 0 || elements.Count == 0)
                return false;
            parameterName = columns[0].Name;
            category = elements[0].Category;
            parameter = BidDataUtils.GetParameterByName(elements[0], parameterName);
            return true;
        }

        /// <summary>
        /// The parameter of that name of the first element that has it; isInstance tells whether it is
        /// the element's own. For a type parameter the elements are replaced by their types, each once.
        /// </summary>
        public static Parameter GetParameter(DataGridView dataGridView, string parameterName, ref List<Element> elements, out bool isInstance)
        {
            isInstance = true;
            foreach (Element element in elements)
            {
                Parameter parameter = BidDataUtils.GetParameterByName(element, parameterName);
                if (parameter == null)
                    continue;
                isInstance = parameter.Element.Id == element.Id;
                if (!isInstance)
                {
                    elements = elements.Select(e => e.Document.GetElement(e.GetTypeId())).Where(t => t != null)
                        .GroupBy(t => t.Id.IntegerValue).Select(g => g.First()).ToList();
                }
                return parameter;
            }
            return null;
        }

        /// <summary>
        /// The text parameter sort marks are written to: the selected column when it is a writable text
        /// parameter of the first element, else the one the user picks among the category's text
        /// parameters (Mark preselected). False when none is chosen.
        /// </summary>
        public static bool GetParameterForSortMark(DataGridView dataGridView, Document document, ref string requiredParameter, ref Parameter parameter,
            List<Element> elements)
        {
            if (elements == null || elements.Count == 0)
                return false;
            List<DataGridViewColumn> columns = DgvUtils.GetSelectedColumns(dataGridView);
            if (columns != null && columns.Count > 0)
            {
                Parameter columnParameter = elements[0].GetParameter(columns[0].Name);
                if (columnParameter != null && !columnParameter.IsReadOnly && columnParameter.StorageType == StorageType.String)
                {
                    requiredParameter = columns[0].Name;
                    parameter = columnParameter;
                    return true;
                }
            }
            string name = InstaceTextParametersGetter.GetParameter(document, elements[0].Category, TelveTor.Global.GlobalConstants.ParameterName_Mark,
                ParameterType.Text, "", 0, 0, false, true);
            if (string.IsNullOrWhiteSpace(name))
                return false;
            requiredParameter = name;
            parameter = elements[0].GetParameter(name);
            return true;
        }
    }
}
