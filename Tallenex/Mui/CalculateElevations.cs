using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Gui.Forms;

namespace Tallenex.Mui
{
    public static class CalculateElevations
    {
        /// <summary>
        /// Writes each element's elevation into its parameter of the given name (a length, or a text in the
        /// document's length units). The code is the system letter and the position letter: system
        /// P = project (internal origin), L = the element's level, S or none = shared (survey point);
        /// position B = bottom, T = top, C = centre of the element's bounding box; e.g. "PB", "LT", "T".
        /// Elements without a bounding box, such a parameter or (for L) a level are left as they are.
        /// </summary>
        public static void CalculateElevationss(string code, List<Element> elements, string parameterName, UIApplication uiApp, bool showProgress)
        {
            if (string.IsNullOrEmpty(code) || elements == null || string.IsNullOrWhiteSpace(parameterName))
                return;
            char system = code.Length > 1 ? char.ToUpperInvariant(code[0]) : 'S';
            char position = char.ToUpperInvariant(code[code.Length - 1]);
            Units units = uiApp.ActiveUIDocument.Document.GetUnits();

            if (showProgress)
            {
                Progress.Show(Localization.GetString("menuItemCalculateElevations"), true);
                Progress.ProgressInit(elements.Count);
            }
            try
            {
                foreach (Element element in elements)
                {
                    if (showProgress)
                        Progress.ProgressNext();
                    Parameter parameter = element?.get_Parameter(parameterName);
                    if (parameter == null || parameter.IsReadOnly)
                        continue;
                    double? elevation = GetElevation(element, system, position);
                    if (elevation == null)
                        continue;
                    if (parameter.StorageType == StorageType.Double)
                        parameter.Set(elevation.Value);
                    else if (parameter.StorageType == StorageType.String)
                        parameter.Set(UnitFormatUtils.Format(units, UnitType.UT_Length, elevation.Value, false, false));
                }
            }
            finally
            {
                if (showProgress)
                    Progress.Hide();
            }
        }

        private static double? GetElevation(Element element, char system, char position)
        {
            BoundingBoxXYZ box = element.get_BoundingBox(null);
            if (box == null)
                return null;
            double z = position == 'T' ? box.Max.Z : position == 'C' ? (box.Min.Z + box.Max.Z) / 2 : box.Min.Z;
            switch (system)
            {
                case 'P':
                    return z;
                case 'L':
                    Level level = element.Document.GetElement(element.LevelId) as Level;
                    return level == null ? (double?)null : z - level.ProjectElevation;
                default:
                    return z + element.Document.ActiveProjectLocation.GetProjectPosition(XYZ.Zero).Elevation;
            }
        }
    }
}
