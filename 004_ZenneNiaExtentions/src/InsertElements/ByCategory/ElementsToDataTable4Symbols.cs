using System.Collections.Generic;
using System.Data;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.InsertElements.ByCategory
{
    /// <summary>
    /// The table of the family-type browser: the element table of the types with the text columns
    /// of their host type and insert rule, which the browser fills per row.
    /// </summary>
    public class ElementsToDataTable4Symbols : ElementsToDataTable
    {
        public ElementsToDataTable4Symbols(bool allReadOnly)
            : base(allReadOnly)
        {
        }

        public override DataTable BuildTable(List<ElementInfoCS> elements, HashSet<string> hiddenColumns,
            ref Dictionary<string, ParameterInfo> allParameters, ref Dictionary<string, ParameterInfo> commonParameters,
            List<Document> documents, bool includeTypeParameters, bool includeGroupingFields,
            ref Dictionary<string, ParameterInfo> groupingParameters)
        {
            DataTable table = base.BuildTable(elements, hiddenColumns, ref allParameters, ref commonParameters, documents,
                includeTypeParameters, includeGroupingFields, ref groupingParameters);
            if (table == null)
                return null;
            foreach (string name in new[] { FamilySymbolController.InsertRule_ParameterName, FamilySymbolController.HostType_ParameterName })
            {
                if (!table.Columns.Contains(name))
                    table.Columns.Add(name, typeof(string));
            }
            return table;
        }
    }
}
