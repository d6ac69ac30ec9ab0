using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;

namespace TelveTor.Utils
{
    /// <summary>Spaces and zones of a model.</summary>
    public static class SpaceUtils
    {
        /// <summary>The spaces among the elements, in their order.</summary>
        public static List<Space> ConvertToSpaces(this List<Element> elements)
        {
            if (elements == null) return new List<Space>();
            return elements.OfType<Space>().ToList();
        }

        /// <summary>The zones of the document.</summary>
        public static List<Zone> GetZones(this Document document)
        {
            return new FilteredElementCollector(document).OfClass(typeof(Zone)).Cast<Zone>().ToList();
        }
    }
}
