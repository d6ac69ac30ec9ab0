/*
 * Collects the solids of an element's geometry by walking its geometry tree. It descends into
 * family instances and nested geometry elements, appending each solid that has faces and volume to
 * one list shared by every level of the walk.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils.GeometryUtils
{
    public static class SolidExtensionUtils
    {
        /// <summary>
        /// Adds the element's solids with volume to solids, in model coordinates; family instances give
        /// their placed geometry when instanceGeometry is true, else their symbol's geometry.
        /// </summary>
        public static void GetSolids(Element element, ref List<Solid> solids, bool instanceGeometry)
        {
            // The ref parameter lets a caller pass null and get a new list back; an existing list
            // is added to, not cleared.
            if (solids == null) solids = new List<Solid>();
            if (element == null) return;
            // ComputeReferences is set so that faces taken from these solids carry references.
            GeometryElement geometry = element.get_Geometry(new Options { ComputeReferences = true });
            AddSolids(geometry, solids, instanceGeometry);
        }

        private static void AddSolids(GeometryElement geometry, List<Solid> solids, bool instanceGeometry)
        {
            if (geometry == null) return;
            foreach (GeometryObject item in geometry)
            {
                Solid solid = item as Solid;
                // Solids with no faces or zero volume are left out.
                if (solid != null && solid.Faces.Size > 0 && solid.Volume > 0)
                {
                    solids.Add(solid);
                    continue;
                }
                GeometryInstance instance = item as GeometryInstance;
                if (instance != null)
                    AddSolids(instanceGeometry ? instance.GetInstanceGeometry() : instance.GetSymbolGeometry(), solids, instanceGeometry);
                GeometryElement nested = item as GeometryElement;
                if (nested != null) AddSolids(nested, solids, instanceGeometry);
            }
        }
    }
}
