using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Controls.SortMark;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
    /// <summary>What the area command of a grid works on.</summary>
    public static class CalculateAreas
    {
        /// <summary>
        /// The selected rows' elements (one category) and the area parameter to write: that of the
        /// selected column, else the one the user picks. False when there are no such rows or no
        /// parameter is chosen.
        /// </summary>
        public static bool CalculateAreasGetDataFromDataGrid(ref Category category, ref string parameterName, ref List<Element> elements,
            ref DataGridView dataGridView, Document document)
        {
            bool chooseParameter;
            if (!CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out chooseParameter, ref category, ref parameterName, ref elements,
                ref dataGridView, document, ParameterType.Area, true))
                return false;
            if (chooseParameter)
                parameterName = InstaceTextParametersGetter.GetParameter(document, category, "", ParameterType.Area);
            return !string.IsNullOrWhiteSpace(parameterName);
        }
    }
}
