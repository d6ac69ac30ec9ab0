/*
 * Looks up a rebar's host element by its host id in the rebar's own document.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;

namespace TelveTor.ElementUtils
{
    public static class RebarUtils
    {
        public static Element GetHost(Rebar rebar)
        {
            return rebar.Document.GetElement(rebar.GetHostId());
        }
    }
}
