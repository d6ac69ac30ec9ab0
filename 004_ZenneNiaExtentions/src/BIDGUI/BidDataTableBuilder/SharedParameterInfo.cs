using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.BIDGUI.BidDataTableBuilder
{
    /// <summary>The shared parameters a project has.</summary>
    public static class SharedParameterInfo
    {
        /// <summary>The names of the shared parameters bound in the project, in the project's order or sorted.</summary>
        public static List<string> GetExistingSharedParameters(Document document, bool sorted)
        {
            IEnumerable<string> names = new FilteredElementCollector(document).OfClass(typeof(SharedParameterElement)).ToElements().Select(e => e.Name).Distinct();
            return (sorted ? names.OrderBy(n => n) : names).ToList();
        }
    }
}
