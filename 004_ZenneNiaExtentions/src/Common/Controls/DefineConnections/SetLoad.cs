using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Common.Controls.DefineConnections
{
    /// <summary>
    /// Writes the loads chosen for the connections into the structural framing elements: the load
    /// kind into "Connection Loads" and the good cooperation flag (1 or 0) into "Good Cooperation".
    /// Elements of other categories, and parameters the element lacks, are left as they are.
    /// </summary>
    public class SetLoad
    {
        public const string ParameterName_ConnectionLoads = "Connection Loads";
        public const string ParameterName_GoodCooperation = "Good Cooperation";

        /// <summary>The loads a connection can be designed for.</summary>
        public static readonly string[] Loads = { "Shear force", "Shear force and moment", "Axial force, shear force and moment" };

        private readonly UIApplication _uiApp;

        public SetLoad(UIApplication uiApp)
        {
            _uiApp = uiApp;
        }

        /// <summary>Returns the elements written; the caller holds the transaction.</summary>
        public List<Element> SetLoads(IEnumerable<ElementInfoCS> infos, string accordingTo, bool goodCooperation)
        {
            List<Element> written = new List<Element>();
            foreach (ElementInfoCS info in infos)
            {
                Element element = info.Element;
                if (element == null || element.Category == null || element.Category.Id.IntegerValue != (int)BuiltInCategory.OST_StructuralFraming)
                    continue;
                bool loads = ParameterUtils.SetParameterValue(element, ParameterName_ConnectionLoads, accordingTo);
                bool cooperation = ParameterUtils.SetParameterValue(element, ParameterName_GoodCooperation, goodCooperation ? 1 : 0);
                if (loads || cooperation)
                    written.Add(element);
            }
            return written;
        }
    }
}
