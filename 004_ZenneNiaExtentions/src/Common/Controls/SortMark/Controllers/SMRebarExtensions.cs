using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Controllers
{
    public static class SMRebarExtensions
    {
        /// <summary>The shape element of the rebar; null when it has none.</summary>
        public static RebarShape GetRebarShape(this Rebar rebar)
        {
            return rebar.Document.GetElement(rebar.RebarShapeId) as RebarShape;
        }
    }
}
