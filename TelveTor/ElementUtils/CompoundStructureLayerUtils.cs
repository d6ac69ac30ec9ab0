using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class CompoundStructureLayerUtils
    {
        /// <summary>The layers of the type's structure, exterior first; empty when it has none.</summary>
        public static List<CompoundStructureLayer> GetCompoundStructureLayers(HostObjAttributes type)
        {
            CompoundStructure structure = type == null ? null : type.GetCompoundStructure();
            return structure == null ? new List<CompoundStructureLayer>() : structure.GetLayers().ToList();
        }

        public static double GetThicknessFromLayers(Floor floor)
        {
            return GetCompoundStructureLayers(floor.FloorType).Sum(l => l.Width);
        }
    }

    /// <summary>One layer of a wall's or floor's structure with the line through its middle.</summary>
    public class CompoundStructureLayerInfo
    {
        public CompoundStructureLayer Layer { get; private set; }
        public Curve CenterCurve { get; private set; }
        public bool IsInCoreBoundary { get; private set; }

        /// <param name="hostWidth">The whole wall width or floor thickness (not kept).</param>
        /// <param name="offset">The width of the layers before this one (not kept).</param>
        /// <param name="isExterior">Whether the layer is outside the core on the exterior side (not kept).</param>
        public CompoundStructureLayerInfo(CompoundStructureLayer layer, Curve centerCurve, double hostWidth, double offset, bool isInCoreBoundary, bool isExterior)
        {
            Layer = layer;
            CenterCurve = centerCurve;
            IsInCoreBoundary = isInCoreBoundary;
        }
    }
}
