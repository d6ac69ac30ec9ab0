/*
 * Pairs one model curve with a list of ElementData records.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Config
{
    public class SortCurvesData
    {
        public ModelCurve Curve;
        public List<ElementData> Elements;
    }
}
